' Reacts to menu clicks in the SAP Business One client for the add-on's docs, scan, send, stop,
' links, draft and button-toggle menus, and keeps its extra form buttons in step with the form's
' mode. App_MenuEvent does most of its work before the client acts on a menu: it dispatches on
' substrings of the menu ID to the click handlers, and first stamps the document number into the
' title of form types 150 and 134. After the client has handled certain system menus, it calls
' RefreshButtons and RefreshMenu. RefreshButtons shows or hides the add-on buttons from the form
' mode and the shared sFormsHideButtons list, and FormData carries the table, key and numbers
' found for a form.
Option Explicit On

Imports System.Data.SqlClient


Namespace sydalin
Partial Public Class SBOHandler

    ''' <summary>
    ''' Every handler is given the form that is active at the moment it runs. BubbleEvent is never
    ''' assigned, so the client goes on with the menu in every case, and any exception is logged and
    ''' swallowed.
    ''' </summary>
    Private Shared Sub App_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles App.MenuEvent

        Dim MenuUID As String
        Dim oForm As SAPbouiCOM.Form
        Dim FormData As SBOHandler.FormData
        Dim sDocNum As String
        Dim sCaption As Object
        Dim arr() As String
        Dim k As Integer
        Dim oScanRow As DataRow
        Dim oSendRow As DataRow

        Try
            If pVal.BeforeAction = True Then
                MenuUID = pVal.MenuUID
                ' InStr matches anywhere in the ID, so IDs with a suffix such as the per-form
                ' mnuBtnShow_ entries still match. Each test below is separate, so one ID could
                ' trigger several handlers.
                If InStr(MenuUID, "mnuDocs") <> 0 Then
                    ClickDocs(App.Forms.ActiveForm)
                End If
                ' Without an active form, none of the title or menu handling below runs.
                oForm = App.Forms.ActiveForm
                If oForm Is Nothing Then
                    Exit Sub
                End If
                ' For these two form types the title is rewritten on every add-on menu click
                ' before the action, whatever the menu is.
                If oForm.TypeEx = "150" Or oForm.TypeEx = "134" Then
                    FormData = FindDataByConfig(oForm, False)
                    sDocNum = FormData.DocumentNumber
                    If sDocNum <> "" Then
                        sCaption = oForm.Title
                        ' A title with '=' has each all-numeric piece replaced by the current
                        ' number. For example, 'Order DocEntry=12' splits into 'Order DocEntry'
                        ' and '12', the '12' becomes the new number, and the pieces are joined
                        ' again. A title without '=' gets ' DocEntry=' plus the number appended
                        ' once, so later clicks take this path instead of appending again.
                        If sCaption.ToString.IndexOf("=") >= 0 Then
                            arr = Split(sCaption, "=")
                            For k = 0 To arr.Length - 1
                                If IsNumeric(arr(k)) Then
                                    arr(k) = FormData.DocumentNumber
                                End If
                            Next
                            sCaption = Join(arr, "=")
                            oForm.Title = sCaption
                        Else
                            oForm.Title = oForm.Title & " DocEntry=" & FormData.DocumentNumber
                        End If
                    End If
                End If
                If InStr(MenuUID, "mnuScan") <> 0 Then
                    oScanRow = Form2Data(App.Forms.ActiveForm)
                    ' With no data row for the form the whole event ends here, so the send, stop,
                    ' links, toggle and draft tests are skipped too.
                    If oScanRow Is Nothing Then
                        Exit Sub
                    End If
                    ' Scan and send share the row lookup and ClickScan, and differ only in this
                    ' last argument: True here, False for send.
                    ClickScan(App.Forms.ActiveForm, oScanRow, True)
                End If

                If InStr(MenuUID, "mnuSend") <> 0 Then
                    oSendRow = Form2Data(App.Forms.ActiveForm)
                    If oSendRow Is Nothing Then
                        Exit Sub
                    End If
                    ClickScan(App.Forms.ActiveForm, oSendRow, False)
                End If

                If InStr(MenuUID, "mnuStop") <> 0 Then
                    StopScan()
                End If
                If InStr(MenuUID, "mnuLinks") <> 0 Then
                    ClickLinks(App.Forms.ActiveForm)
                End If

                If InStr(MenuUID, "mnuBtnShow") <> 0 Then
                    Dim oItem As SAPbouiCOM.MenuItem
                    ' The check mark sits on a menu entry keyed by this form's UniqueID, while
                    ' HideButtons is keyed by form type. HideButtons gets True when the mark is
                    ' being cleared, and RefreshButtons then applies the change to this form.
                    oItem = GetFormMenuItem("mnuBtnShow_" & oForm.UniqueID, oForm)
                    If oItem.Checked Then
                        oItem.Checked = False
                        HideButtons(oForm.TypeEx, True)
                        RefreshButtons(oForm)
                    Else
                        oItem.Checked = True
                        HideButtons(oForm.TypeEx, False)
                        RefreshButtons(oForm)
                    End If
                End If
                If InStr(MenuUID, "mnuDraft") <> 0 Then
                    ClickDraft(App.Forms.ActiveForm)
                End If
            Else
                ' RefreshButtons reads Form.Mode, so for these menu IDs it runs only after the
                ' client has acted. The list names 1281 and 1282 twice, which changes nothing.
                If pVal.MenuUID = "1281" Or pVal.MenuUID = "1282" Or pVal.MenuUID = "1288" _
                    Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291" _
                    Or pVal.MenuUID = "1282" Or pVal.MenuUID = "1281" Then
                    oForm = App.Forms.ActiveForm
                    If oForm Is Nothing Then
                        Exit Sub
                    End If
                    RefreshButtons(oForm)
                    RefreshMenu(oForm)
                End If
            End If
        Catch ex As Exception
            LogInfo("Error in sub SBOHandler::MenuEvent : " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Changes nothing unless all five buttons exist on the form, since each missing lookup exits
    ''' early. Forms for which IsFromA1 is true keep their visibility and only get Enabled matched
    ''' to it, while other forms get both set from the mode and the hide list.
    ''' </summary>
    Private Shared Sub RefreshButtons(ByVal Form As SAPbouiCOM.Form)
        Try
            Dim oItem As SAPbouiCOM.Item
            Dim oItem2 As SAPbouiCOM.Item
            Dim oItemStop As SAPbouiCOM.Item
            Dim oInd As SAPbouiCOM.Item
            Dim oDocsItem As SAPbouiCOM.Item

            oItem = GetFormItem(oConfig.ScanButtonKey, Form)
            oItemStop = GetFormItem("stop_btn", Form)
            oItem2 = GetFormItem(oConfig.SendButtonKey, Form)
            oDocsItem = GetFormItem(oConfig.DocsButtonKey, Form)
            oInd = GetFormItem("ind_btn", Form)

            If oItem Is Nothing Then
                Exit Sub
            End If

            If oItemStop Is Nothing Then
                Exit Sub
            End If

            If oItem2 Is Nothing Then
                Exit Sub
            End If

            If oDocsItem Is Nothing Then
                Exit Sub
            End If

            If oInd Is Nothing Then
                Exit Sub
            End If

            If IsFromA1(Form.TypeEx) Then
                oItem.Enabled = oItem.Visible
                oItem2.Enabled = oItem2.Visible
                oDocsItem.Enabled = oDocsItem.Visible
                oInd.Enabled = oInd.Visible
                oItemStop.Enabled = oItemStop.Visible
            Else
                ' The buttons are hidden in add and find mode and for form types in
                ' sFormsHideButtons, a comma list in which only a whole entry matches.
                oItem.Visible = (Form.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE And Form.Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE) And ("," & sFormsHideButtons & ",").IndexOf("," & Form.TypeEx & ",") < 0
                ' For example, with sFormsHideButtons '139,140' and type '14', the text
                ' ',139,140,' does not contain ',14,', so the button shows. Type '139' is found
                ' and hidden, as is any form in add or find mode.
                oItem2.Visible = (Form.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE And Form.Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE) And ("," & sFormsHideButtons & ",").IndexOf("," & Form.TypeEx & ",") < 0
                oDocsItem.Visible = (Form.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE And Form.Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE) And ("," & sFormsHideButtons & ",").IndexOf("," & Form.TypeEx & ",") < 0
                oInd.Visible = (Form.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE And Form.Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE) And ("," & sFormsHideButtons & ",").IndexOf("," & Form.TypeEx & ",") < 0
                oItemStop.Visible = (Form.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE And Form.Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE) And ("," & sFormsHideButtons & ",").IndexOf("," & Form.TypeEx & ",") < 0

                ' Enabled copies Visible, so a hidden button is also disabled.
                oItem.Enabled = oItem.Visible
                oItem2.Enabled = oItem2.Visible
                oDocsItem.Enabled = oDocsItem.Visible
                oInd.Enabled = oInd.Visible
                oItemStop.Enabled = oItemStop.Visible
            End If

            'show copy document link
            If (Form.TypeEx = "133" Or Form.TypeEx = "141") And oConfigTable.ShowCopyLinkedDocs = "Y" Then
                Dim itItem As SAPbouiCOM.Item
                ' Only types 133 and 141 with ShowCopyLinkedDocs 'Y' have the links button
                ' updated, by the same rule as the other buttons. A form lacking the button is
                ' left as it is.
                itItem = GetFormItem(oConfig.LinksButtonKey, Form)
                If itItem Is Nothing Then
                Else
                    itItem.Visible = (Form.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE And Form.Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE) And ("," & sFormsHideButtons & ",").IndexOf("," & Form.TypeEx & ",") < 0
                    itItem.Enabled = itItem.Visible
                End If
            End If

            ' The indicator status check runs only while bAllowCheckExist is set, after the
            ' buttons have been updated.
            If Not bAllowCheckExist Then
                Exit Sub
            End If
            CheckIndicatorButtonStatus(Form, False)
        Catch ex As Exception
            ' Errors go both to the status bar and to the log; the buttons keep whatever state was
            ' reached before the failure.
            App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LogInfo("Error in sub SBOHandler::RefreshButtons : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Result of FindDataByConfig. The title rewrite in App_MenuEvent reads only DocumentNumber,
    ''' treating an empty string as no document.
    ''' </summary>
    Public Class FormData
        Public TableName As String
        Public ControlKey As String
        Public DocumentNumber As String
        Public DocumentEntry As String

        Public ReadOnly Property IsFilled() As Boolean
            Get
                ' Both fields must be set, because VB's And evaluates both Length calls. An empty
                ' table name or key makes the result False.
                Return TableName.Length > 0 And ControlKey.Length > 0
            End Get
        End Property
    End Class

End Class

End Namespace
