' Adds extra buttons to configured forms of the client UI and handles the item events raised on
' them. App_ItemEvent drops before-action events and keeps form load, close, resize and
' item-pressed events. It routes form loads to LoadForm, resizes to RearangeButtons and button
' presses to the click handlers. LoadForm creates the buttons, sets their captions and decides
' their visibility. It stores the existence-check setting in the shared flag bAllowCheckExist, and
' later events read that flag. ReplaceCardId looks up a DocEntry by item or card code over
' SqlClient or ODBC, chosen by bSQL, and small wrappers read and write INI files through the
' Windows profile-string functions.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.InteropServices
Imports log4net

Namespace sydalin
Partial Public Class SBOHandler

#Region " Declarations "
#End Region

#Region " Private Subs "
    ''' <summary>
    ''' Form2Data returns Nothing for forms without configuration data, so such forms get no buttons
    ''' at all. Any exception goes to the status bar and the log and is not rethrown, so a failure
    ''' leaves the form with whatever buttons were already set up.
    ''' </summary>
    Private Shared Sub LoadForm(ByVal Form As SAPbouiCOM.Form)
        Try
            Dim drFormData As DataRow = Form2Data(Form)
            If drFormData Is Nothing Then Exit Sub
            Dim bDraft As Boolean
            Dim oScanButton As SAPbouiCOM.Button
            Dim oSendButton As SAPbouiCOM.Button
            Dim oDocsButton As SAPbouiCOM.Button
            Dim oIndButton As SAPbouiCOM.Button
            Dim oStopButton As SAPbouiCOM.Button
            Dim oScanButtonItem As SAPbouiCOM.Item
            Dim oSendButtonItem As SAPbouiCOM.Item
            Dim oDocsButtonItem As SAPbouiCOM.Item
            Dim oIndButtonItem As SAPbouiCOM.Item
            Dim oStopButtonItem As SAPbouiCOM.Item

            ' Refreshes the shared hide list on every load, because the visibility expressions
            ' below and the copy-links button read it.
            sFormsHideButtons = oConfigTable.FormsHideButtons()

            ' Each button is looked up first and added only when it is missing. A form that goes
            ' through LoadForm more than once, for example after mode changes, reuses its existing
            ' buttons.
            oScanButtonItem = GetFormItem(oConfig.ScanButtonKey, Form)
            If oScanButtonItem Is Nothing Then
                oScanButtonItem = Form.Items.Add(oConfig.ScanButtonKey, SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            End If

            oSendButtonItem = GetFormItem(oConfig.SendButtonKey, Form)
            If oSendButtonItem Is Nothing Then
                oSendButtonItem = Form.Items.Add(oConfig.SendButtonKey, SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            End If

            oDocsButtonItem = GetFormItem(oConfig.DocsButtonKey, Form)
            If oDocsButtonItem Is Nothing Then
                oDocsButtonItem = Form.Items.Add(oConfig.DocsButtonKey, SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            End If

            ' The indicator and stop buttons use literal IDs rather than configuration keys.
            ' App_ItemEvent matches "stop_btn" by the same literal, so the two places must change
            ' together.
            oIndButtonItem = GetFormItem("ind_btn", Form)
            If oIndButtonItem Is Nothing Then
                oIndButtonItem = Form.Items.Add("ind_btn", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            End If

            oStopButtonItem = GetFormItem("stop_btn", Form)
            If oStopButtonItem Is Nothing Then
                oStopButtonItem = Form.Items.Add("stop_btn", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            End If


            ' Change captions event if form was changed from add to regular update mode

            bDraft = IsDraft(Form)
            ' For types "150" and "134" and for drafts, the title carries the document number so
            ' that it stays correct when the form moves from add mode to update mode.
            If Form.TypeEx = "150" Or Form.TypeEx = "134" Or bDraft = True Then

                Dim oFormData = FindDataByConfig(Form, bDraft)
                Dim sDocEntry As String = oFormData.DocumentNumber
                ' An empty document number, as on a record not yet saved, leaves the title
                ' untouched.
                If sDocEntry <> "" Then
                    Dim oArray As String()
                    Dim sTitle = Form.Title
                    Dim i As Integer
                    ' If the title is "Item=12" and the number is "57", splitting on "=" gives
                    ' ["Item","12"], the numeric part becomes "57", and the title becomes
                    ' "Item=57". Every numeric segment is replaced. A title without "=" gets "
                    ' DocEntry=57" appended, so later loads take this replace path instead of
                    ' appending again.
                    If sTitle.ToString.IndexOf("=") >= 0 Then
                        oArray = Split(sTitle, "=")
                        For i = 0 To oArray.Length - 1
                            If IsNumeric(oArray(i)) Then
                                oArray(i) = oFormData.DocumentNumber
                            End If
                        Next
                        sTitle = Join(oArray, "=")
                        Form.Title = sTitle
                    Else
                        Form.Title = Form.Title & " DocEntry=" & oFormData.DocumentNumber
                    End If
                End If
            End If


            ' Only the exact value "Y" enables the existence check. The flag set here also drives
            ' the draft branch below and the type "229" refresh in App_ItemEvent.
            If oConfigTable.AllowCheckExist() = "Y" Then
                bAllowCheckExist = True
                CheckIndicatorButtonStatus(Form)
            Else
                bAllowCheckExist = False
                oIndButtonItem.Visible = False
            End If

            Dim bEnabled = True
            If Form.DefButton().Length > 0 Then
                bEnabled = Form.Items.Item(Form.DefButton()).Enabled
            End If

            ' The copy-links button exists only on types "133" and "141", and only when
            ' ShowCopyLinkedDocs is "Y". The other forms never get it.
            If (Form.TypeEx = "133" Or Form.TypeEx = "141") And (oConfigTable.ShowCopyLinkedDocs = "Y") Then
                Dim oLinksButtonItem = GetFormItem(oConfig.LinksButtonKey, Form)
                If oLinksButtonItem Is Nothing Then
                    oLinksButtonItem = Form.Items.Add(oConfig.LinksButtonKey, SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                End If
                Dim oLinksButton As SAPbouiCOM.Button = oLinksButtonItem.Specific
                oLinksButton.Caption = oLng(oLinksButtonItem.UniqueID, "Copy Documents")
                ' The button shows only outside add and find mode, and only when the form type is
                ' not in FormsHideButtons. Only a whole entry of that comma list matches, so a list
                ' holding "1500" does not hide type "150".
                oLinksButtonItem.Visible = ((Form.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE OrElse Form.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE) = False) And (("," & sFormsHideButtons & ",").IndexOf("," & Form.TypeEx & ",") < 0)
                oLinksButtonItem.Enabled = oLinksButtonItem.Visible
            End If

            ' Specific returns the button object behind each item, which is needed to set caption,
            ' type and image.
            oScanButton = oScanButtonItem.Specific
            oSendButton = oSendButtonItem.Specific
            oDocsButton = oDocsButtonItem.Specific
            oStopButton = oStopButtonItem.Specific
            oIndButton = oIndButtonItem.Specific


            oScanButton.Caption = oLng(oScanButtonItem.UniqueID, "Scan...")
            oSendButton.Caption = oLng(oSendButtonItem.UniqueID, "Send2ERP...")
            oDocsButton.Caption = oLng(oDocsButtonItem.UniqueID, "Docs...")
            ' The indicator is an image button with no caption, and it starts with an empty image.
            oIndButton.Type = SAPbouiCOM.BoButtonTypes.bt_Image
            oIndButton.Image = ""
            oStopButton.Caption = "X"

            ' Buttons are positioned only after all of them exist and have their captions.
            RearangeButtons(Form)

            ' A failure in RefreshMenu is swallowed so that the visibility rules below still run.
            Try
                RefreshMenu(Form)
            Catch
            End Try


            ' Type "229" gets the five buttons created but hidden, and the method exits before the
            ' draft and mode rules. The copy-links button is not affected, since it is only
            ' created for types "133" and "141".
            If Form.TypeEx = "229" Then
                oScanButtonItem.Visible = False
                oSendButtonItem.Visible = False
                oDocsButtonItem.Visible = False
                oIndButtonItem.Visible = False
                oStopButtonItem.Visible = False
                Exit Sub
            End If


            ' Drafts show and enable all five buttons whatever the mode or hide list, except the
            ' indicator when the existence check is off.
            If IsDraft(Form) = True Then
                oScanButtonItem.Visible = True
                oScanButtonItem.Enabled = oScanButtonItem.Visible
                oSendButtonItem.Visible = True
                oSendButtonItem.Enabled = oSendButtonItem.Visible
                oDocsButtonItem.Visible = True
                oDocsButtonItem.Enabled = oDocsButtonItem.Visible
                oIndButtonItem.Visible = bAllowCheckExist
                oIndButtonItem.Enabled = oIndButtonItem.Visible
                oStopButtonItem.Visible = True
                oStopButtonItem.Enabled = oStopButtonItem.Visible
                CheckIndicatorButtonStatus(Form, True)
            Else
                ' Outside drafts, each button is visible only when the form is in neither add nor
                ' find mode and its type is not a whole entry of the hide list. Enabled always
                ' mirrors Visible. For example, with the list "139,150" the search string
                ' ",139,150," contains ",150,", so a type "150" form hides all five buttons even
                ' in update mode. The indicator additionally needs bAllowCheckExist.
                oScanButtonItem.Visible = ((Form.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE OrElse Form.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE) = False) And (("," & sFormsHideButtons & ",").IndexOf("," & Form.TypeEx & ",") < 0)
                oScanButtonItem.Enabled = oScanButtonItem.Visible
                oSendButtonItem.Visible = ((Form.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE OrElse Form.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE) = False) And (("," & sFormsHideButtons & ",").IndexOf("," & Form.TypeEx & ",") < 0)
                oSendButtonItem.Enabled = oSendButtonItem.Visible
                oDocsButtonItem.Visible = ((Form.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE OrElse Form.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE) = False) And (("," & sFormsHideButtons & ",").IndexOf("," & Form.TypeEx & ",") < 0)
                oDocsButtonItem.Enabled = oDocsButtonItem.Visible
                oIndButtonItem.Visible = ((Form.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE OrElse Form.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE) = False) And (("," & sFormsHideButtons & ",").IndexOf("," & Form.TypeEx & ",") < 0) And bAllowCheckExist
                oIndButtonItem.Enabled = oIndButtonItem.Visible
                oStopButtonItem.Visible = ((Form.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE OrElse Form.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE) = False) And (("," & sFormsHideButtons & ",").IndexOf("," & Form.TypeEx & ",") < 0)
                oStopButtonItem.Enabled = oStopButtonItem.Visible
                CheckIndicatorButtonStatus(Form)

            End If


        Catch ex As System.Exception
            App.SetStatusBarMessage("Error : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LogInfo("Error in sub SBOHandler::LoadForm : " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns sOldID unchanged for types other than "150" and "134". Otherwise it returns the
    ''' DocEntry of the first matching row as text, "" when no row matches, and "" when the column
    ''' is null or the query fails. The match uses LIKE, so "%" or "_" in sOldID act as wildcards
    ''' and the first row returned wins.
    ''' </summary>
    Private Shared Function ReplaceCardId(ByVal sOldID As String, sTabType As String) As String
        Dim sDocEntry As String = ""
        Dim sSystemDB As String = ""
        Dim sSQL As String = ""


        If sTabType <> "150" And sTabType <> "134" Then
            Return sOldID
        End If

        If bSQL Then
            Dim oSQLConnection As SqlConnection = Nothing
            Dim oSQLCommand As SqlCommand = Nothing
            Dim oSQLdatareader As SqlDataReader = Nothing
            Try

                oSQLConnection = New SqlConnection(sSAPConStr)
                oSQLConnection.Open()
                ' Qualifies the table with the company database name in brackets. COLLATE
                ' DATABASE_DEFAULT makes the comparison use the database default collation for the
                ' column.
                sSystemDB = "[" + App.Company.DatabaseName + "].[dbo]"
                ' Type "150" searches OITM by ItemCode, and type "134" searches OCRD by CardCode.
                If sTabType = "150" Then
                    sSQL = "SELECT DocEntry FROM " + sSystemDB + ".[OITM] WHERE ItemCode COLLATE DATABASE_DEFAULT LIKE @OldID"
                Else
                    sSQL = "SELECT DocEntry FROM " + sSystemDB + ".[OCRD] WHERE CardCode COLLATE DATABASE_DEFAULT LIKE @OldID"
                End If
                oSQLCommand = New SqlCommand(sSQL, oSQLConnection)
                oSQLCommand.Parameters.Add("@OldID", SqlDbType.NVarChar).Value = sOldID
                ' With CloseConnection, closing the reader also closes the connection. The early
                ' Return below still passes through Finally, so Cleanup runs on every path.
                oSQLdatareader = oSQLCommand.ExecuteReader(CommandBehavior.CloseConnection)

                If oSQLdatareader.Read() Then
                    If Not DBNull.Value.Equals(oSQLdatareader.Item("DocEntry")) Then
                        sDocEntry = CStr(oSQLdatareader.Item("DocEntry"))
                    End If
                Else
                    Return ""
                End If

                oSQLdatareader.Close()
                oSQLConnection.Close()
                ' ClearPool empties the connection pool for this connection, so the next call
                ' opens a new physical connection.
                SqlConnection.ClearPool(oSQLConnection)
            Catch ex As System.Exception
                App.SetStatusBarMessage("Error : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub SBOHandler::ReplaceCardId: " + ex.Message + vbNewLine + "SQL Query : " + sSQL)
            Finally
                Cleanup(oSQLdatareader, oSQLCommand, oSQLConnection)
            End Try
        Else
            Dim oConnection As Odbc.OdbcConnection = Nothing
            Dim oCommand As Odbc.OdbcCommand = Nothing
            Dim oDatareader As Odbc.OdbcDataReader = Nothing
            Try
                oConnection = New Odbc.OdbcConnection(sSAPConStr)
                oConnection.Open()
                ' The ODBC path quotes the upper-cased database name as the schema. It binds the
                ' value positionally to "?", because ODBC ignores parameter names.
                sSystemDB = App.Company.DatabaseName.ToUpper()
                If sTabType = "150" Then
                    sSQL = "SELECT ""DocEntry"" FROM """ + sSystemDB + """.""OITM"" WHERE ""ItemCode"" LIKE ?"
                Else
                    sSQL = "SELECT ""DocEntry"" FROM """ + sSystemDB + """.""OCRD"" WHERE ""CardCode"" LIKE ?"
                End If
                oCommand = New Odbc.OdbcCommand(sSQL, oConnection)
                oCommand.Parameters.Add("@OldID", Odbc.OdbcType.NVarChar).Value = sOldID
                oDatareader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)

                If oDatareader.Read() Then
                    If Not DBNull.Value.Equals(oDatareader.Item("DocEntry")) Then
                        sDocEntry = CStr(oDatareader.Item("DocEntry"))
                    End If
                Else
                    Return ""
                End If

                oDatareader.Close()
                oConnection.Close()

            Catch ex As System.Exception
                App.SetStatusBarMessage("Error : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub SBOHandler::ReplaceCardId: " + ex.Message + vbNewLine + "SQL Query : " + sSQL)
            Finally
                Cleanup(oDatareader, oCommand, oConnection)
            End Try
        End If


        Return sDocEntry
    End Function

    ''' <summary>
    ''' Before-action events return at once with BubbleEvent set to True, so the client always
    ''' performs its own action first. Everything below reacts to after-action events only.
    ''' sSectionToLogAfter records the last step reached, so the log line in Catch shows where a
    ''' failure happened.
    ''' </summary>
    Private Shared Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles App.ItemEvent
        Dim sSectionToLogAfter = "Start Event"
        Try

            If pVal.Before_Action Then
                BubbleEvent = True
                Exit Sub
            End If


            ' Events with a negative form type are ignored.
            If pVal.FormType < 0 Then Exit Sub
            Dim oForm As SAPbouiCOM.Form
            Dim oFormItem As SAPbouiCOM.Item
            Dim sFormType As String = pVal.FormTypeEx
            sSectionToLogAfter = "Get Form by UID"
            oForm = GetForm(pVal.FormUID, App)

            If oForm Is Nothing Then Exit Sub

            ' On load, type "170" gets a regular click on item "37" before any other handling.
            If pVal.FormTypeEx = "170" And pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD Then
                oFormItem = oForm.Items.Item("37")
                sSectionToLogAfter = "Click on item 37"
                oFormItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            End If


            ' On type "229", any item press refreshes buttons and menu, and also the indicator
            ' when the existence check is on. This runs before the event-type filter below, so it
            ' happens whatever else the press does.
            If pVal.FormTypeEx = "229" And pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                sSectionToLogAfter = "Refresh Buttons"
                RefreshButtons(oForm)
                sSectionToLogAfter = "Refresh Menu"
                RefreshMenu(oForm)

                If bAllowCheckExist Then
                    sSectionToLogAfter = "Check Indicator Button Status"
                    CheckIndicatorButtonStatus(oForm)
                End If
            End If

            ' From here on only form load, close, resize and item-pressed events continue.
            If pVal.EventType <> SAPbouiCOM.BoEventTypes.et_FORM_LOAD And _
            pVal.EventType <> SAPbouiCOM.BoEventTypes.et_FORM_CLOSE And _
            pVal.EventType <> SAPbouiCOM.BoEventTypes.et_FORM_RESIZE And _
            pVal.EventType <> SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                Exit Sub
            End If

            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
            End If

            ' Resizes to the maximized state are ignored, and no rearranging happens.
            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_RESIZE And oForm.State = SAPbouiCOM.BoFormStateEnum.fs_Maximized Then
                Exit Sub
            End If

            ' Invisible forms in print mode are skipped entirely.
            If Not oForm.Visible And oForm.Mode = SAPbouiCOM.BoFormMode.fm_PRINT_MODE Then
                Exit Sub
            End If

            ' Forms still invisible, as during opening, are handled here and never reach Form2Data
            ' below. A load sets up the buttons. A resize rearranges them only when AutoArrange is
            ' not "Y".
            If Not oForm.Visible Then

                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD Then
                    LoadForm(oForm)
                    RefreshMenu(oForm)
                End If

                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_RESIZE And oForm.State <> SAPbouiCOM.BoFormStateEnum.fs_Maximized Then
                    If oConfigTable.AutoArrange() <> "Y" Then
                        RearangeButtons(oForm)
                    End If
                End If

                Exit Sub
            End If

            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST And oForm.Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                Exit Sub
            End If

            sSectionToLogAfter = "Get Data by Form"
            ' Stops for forms without configuration data, so no button handler runs on them.
            Dim drFormData As DataRow = Form2Data(oForm)
            If drFormData Is Nothing Then
                Exit Sub
            End If

            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_RESIZE And oForm.State <> SAPbouiCOM.BoFormStateEnum.fs_Maximized Then
                If oConfigTable.AutoArrange() <> "Y" Then
                    RearangeButtons(oForm)
                End If
                ' After a resize, the item that FormTypeToActiveItm maps for the form type is
                ' clicked. This happens in add mode, or in find mode on types "134" and "150", but
                ' never on types "720" and "721".
                If (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or (oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE And (oForm.TypeEx = "134" Or oForm.TypeEx = "150"))) AndAlso (oForm.TypeEx <> "720" And oForm.TypeEx <> "721") Then
                    oForm.Items.Item(oConfig.FormTypeToActiveItm(oForm.TypeEx)).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                End If
                Exit Sub
            End If

            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD Then
                LoadForm(oForm)
                RefreshMenu(oForm)
                Exit Sub
            End If

            ' Copy Line Items
            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pVal.ItemUID = oConfig.LinksButtonKey Then
                ClickLinks(oForm)
                Exit Sub
            End If

            ' ADD_Mode = scan
            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pVal.ItemUID = oConfig.ScanButtonKey Then
                ' Scan and send share ClickScan, and only the Boolean argument differs: True for
                ' scan and False for send.
                ClickScan(oForm, drFormData, True)
                Exit Sub
            End If

            ' Update mode = send or send2erp (docs, erp2erp)
            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pVal.ItemUID = oConfig.SendButtonKey Then
                ClickScan(oForm, drFormData, False)
                Exit Sub
            End If

            ' If the docs button is missing, the docs, stop and type "804" handlers below are all
            ' skipped.
            oFormItem = GetFormItem(oConfig.DocsButtonKey, oForm)
            If oFormItem Is Nothing Then
                Exit Sub
            End If

            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pVal.ItemUID = oConfig.DocsButtonKey Then
                sSectionToLogAfter = "Click Docs"
                ClickDocs(oForm, oFormItem, drFormData)
                Exit Sub
            End If

            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pVal.ItemUID = "stop_btn" Then
                StopScan()
                Exit Sub
            End If

            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso oForm.TypeEx = "804" Then
                RefreshButtons(oForm)
            End If

            ' Only form-close events and item presses not matched above reach this line.
            BubbleEvent = False
        Catch ex As System.Exception
            LogInfo("Error in sub SBOHandler::ItemEvent after : " & sSectionToLogAfter & " with error : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns every section name in the file as one string. Each name is followed by a null
    ''' character, for example "Main" and "Db" give "Main\0Db\0". The result is "" when the file has
    ''' no sections. FileInfo.Length throws if the file does not exist.
    ''' </summary>
    Private Shared Function INIReadSections(ByVal INIPath As String) As String
        ' Read available Sections from INI file.
        Dim nLength As Int32
        Dim astrReturn As Object
        Dim fiConfigFile As New FileInfo(INIPath)
        Dim lngSize As Long = fiConfigFile.Length
        ' The buffer holds as many characters as the file has bytes. It is large enough because
        ' the section names, each with one separator, are shorter than their bracketed headers in
        ' the file.
        Dim lpString As String = Space(lngSize)

        ' Passing null for both section and key makes the API list section names. nLength counts
        ' the characters copied, not counting the final terminator.
        nLength = GetPrivateProfileString(IntPtr.Zero, IntPtr.Zero, "", lpString, lpString.Length, INIPath)
        If nLength > 0 Then
            ' Scheiben von Return-Information: Sektionen
            astrReturn = lpString.Split(vbNullChar)
            INIReadSections = lpString.Substring(0, nLength)
        Else
            INIReadSections = ""
        End If
    End Function

    ''' <summary>
    ''' Returns the value of KeyName in SectionName. If the key is absent, the API copies
    ''' DefaultValue instead, so an empty default gives "". Values longer than the 1024-character
    ''' buffer come back truncated.
    ''' </summary>
    Private Shared Function INIRead(ByVal INIPath As String, _
    ByVal SectionName As String, _
    ByVal KeyName As String, _
    Optional ByVal DefaultValue As String = "") As String
        ' Read KeyName value from INI file.
        Dim nLength As Int32
        Dim astrReturn As Object
        Dim lpString As String = Space(1024)

        nLength = GetPrivateProfileString(SectionName, KeyName, DefaultValue, lpString, lpString.Length, INIPath)
        If nLength > 0 Then
            ' Scheiben von Return-Information: Sektionen
            astrReturn = lpString.Split(vbNullChar)
            INIRead = lpString.Substring(0, nLength)
        Else
            INIRead = ""
        End If
    End Function

    ''' <summary>
    ''' Writes sValue under the section and key, creating the file, section or key as needed. The
    ''' API's return value is not checked, so the caller gets no result back.
    ''' </summary>
    Private Shared Sub INIWrite(ByVal sINIPath As String, ByVal sSectionName As String, ByVal sKeyName As String, ByVal sValue As String)
        WritePrivateProfileString(sSectionName, sKeyName, sValue, sINIPath)
    End Sub

#End Region

End Class

End Namespace
