' Builds and runs a modal-like SAPbouiCOM form that asks for a description and remarks, then hands
' them, together with context from the caller, to a callback. The constructor builds the form or
' reuses an open one. DoModal stores the context and the callback and shows the form. The item
' event handler does the rest: while the box is open it pulls focus back from other forms and
' cancels their events. OK copies the field values and closes the form, and the close event calls
' the callback only if OK was pressed.
Namespace sydalin
Public Class InputBox
    ''' <summary>
    ''' WithEvents binds App_ItemEvent and App_MenuEvent to this application object; setting it to
    ''' Nothing detaches both handlers.
    ''' </summary>
    Private WithEvents oAppSBO As SAPbouiCOM.Application
    Private oInputForm As SAPbouiCOM.Form = Nothing
    ''' <summary>
    ''' True from construction until the form closes. While it is set, item events of other forms
    ''' and all menu events are blocked.
    ''' </summary>
    Private bModalInputBox As Boolean
    Delegate Sub CompleteAddNewDelegate(ByVal szDesc As String, ByVal szRems As String, ByVal szDocNum As String, ByVal szTabName As String, ByVal arrFileNames() As String, ByVal bFolder As Boolean)
    Private fnCompleteAddNewDelegate As CompleteAddNewDelegate
    Private m_bFolder As Boolean
    Private szDocNumber As String
    Private szTableName As String
    Private arrFileNames As String()
    Private oLng As TransTable = Nothing
    Private szDescValue As String
    Private szRemsValue As String
    ''' <summary>
    ''' Starts True, so closing through Cancel or the window's close box skips the callback; only
    ''' the OK button clears it.
    ''' </summary>
    Private bCancel As Boolean = True

    Public Sub New(ByRef app As SAPbouiCOM.Application, ByRef oLng_ As TransTable)
        Me.oAppSBO = app
        oLng = oLng_
        CreateInputBox()
    End Sub

    ''' <summary>
    ''' Lays out items from top to bottom using RowOfs: each row's Top is the previous Top, plus
    ''' that item's Height, plus a 10-pixel gap. With these heights the rows sit at 10, 30, 90, 110
    ''' and 190, and both buttons share the last row.
    ''' </summary>
    Public Sub CreateInputBox()
        'create a new form
        Dim CreationPackage As SAPbouiCOM.FormCreationParams
        CreationPackage = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
        CreationPackage.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Fixed

        CreationPackage.UniqueID = "inputbox"
        CreationPackage.FormType = "inputbox"

        ' If a form with UID inputbox is already open, it is reused rather than added again.
        Try
            oInputForm = oAppSBO.Forms.Item("inputbox")
        Catch 'Exception, form does not exist
            oInputForm = oAppSBO.Forms.AddEx(CreationPackage)
        End Try

        Dim oItem As SAPbouiCOM.Item
        Dim oStat As SAPbouiCOM.StaticText
        Dim oButton As SAPbouiCOM.Button

        ' The creation params are needed only by AddEx, so their COM reference is released right
        ' afterwards.
        Globals.KillObject(CreationPackage)

        oInputForm.Title = oLng(oInputForm.UniqueID, "Enter Description")
        Dim RowOfs As Integer = 10

        oInputForm.Height = 260
        oInputForm.Width = 300

        RowOfs = 10

        oItem = oInputForm.Items.Add("desc_lbl", SAPbouiCOM.BoFormItemTypes.it_STATIC)
        oItem.Left = 10
        oItem.Width = oInputForm.Width - 35
        oItem.Top = RowOfs
        oItem.Height = 10
        oStat = oItem.Specific
        oStat.Caption = oLng(oItem.UniqueID, "Descriptions:")

        RowOfs = RowOfs + oItem.Height + 10

        oItem = oInputForm.Items.Add("desc", SAPbouiCOM.BoFormItemTypes.it_EXTEDIT)
        oItem.Left = 10
        oItem.Width = oInputForm.Width - 35
        oItem.Top = RowOfs
        oItem.Height = 50

        RowOfs = RowOfs + oItem.Height + 10

        oItem = oInputForm.Items.Add("rems_lbl", SAPbouiCOM.BoFormItemTypes.it_STATIC)
        oItem.Left = 10
        oItem.Width = oInputForm.Width - 35
        oItem.Top = RowOfs
        oItem.Height = 10
        oStat = oItem.Specific
        oStat.Caption = oLng(oItem.UniqueID, "Remarks:")

        RowOfs = RowOfs + oItem.Height + 10

        oItem = oInputForm.Items.Add("rems", SAPbouiCOM.BoFormItemTypes.it_EXTEDIT)
        oItem.Left = 10
        oItem.Width = oInputForm.Width - 35
        oItem.Top = RowOfs
        oItem.Height = 70

        RowOfs = RowOfs + oItem.Height + 10

        oItem = oInputForm.Items.Add("adddesc", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
        oItem.Left = 10
        oItem.Width = 65
        oItem.Top = RowOfs
        oItem.Height = 19
        oButton = oItem.Specific
        oButton.Caption = oLng(oItem.UniqueID, "OK")

        ' UID 2 is the platform's standard Cancel button, which closes the form by itself, so the
        ' handler's Case "2" needs no code.
        oItem = oInputForm.Items.Add("2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
        oItem.Left = 85
        oItem.Width = 65
        oItem.Top = RowOfs
        oItem.Height = 19
        oItem.LinkTo = "1"
        oButton = oItem.Specific
        oButton.Caption = oLng(oItem.UniqueID, "Cancel")

        bModalInputBox = True

    End Sub

    ''' <summary>
    ''' Runs for the item events of every form in the application, not only this one.
    ''' </summary>
    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent

        If oInputForm Is Nothing Then Exit Sub

        ' While the box is modal, an event from any other form brings the box to the front.
        ' Setting BubbleEvent only takes effect on before-action events, which are cancelled here.
        If bModalInputBox And Not (FormUID = oInputForm.UniqueID) Then
            If Not oInputForm Is Nothing Then
                oInputForm.Select()
            End If
            BubbleEvent = False
        End If

        ' Everything below handles only after-action events of the input form.
        If pVal.Before_Action Then
            Exit Sub
        End If

        If Not FormUID = oInputForm.UniqueID Then Exit Sub

        Select Case pVal.EventType

            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pVal.ItemUID
                    Case "adddesc"
                        ' bCancel must be cleared before Close, because Close raises
                        ' et_FORM_CLOSE, which checks it to decide whether to call the callback.
                        bCancel = False
                        Dim oEdit As SAPbouiCOM.EditText
                        Dim oEdit2 As SAPbouiCOM.EditText
                        ' Reads the field values while the form still exists.
                        oEdit = oInputForm.Items.Item("desc").Specific
                        oEdit2 = oInputForm.Items.Item("rems").Specific
                        szDescValue = oEdit.Value
                        szRemsValue = oEdit2.Value
                        oInputForm.Close()
                    Case "2"
                    Case Else
                End Select

            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                If bModalInputBox Then
                    bModalInputBox = False
                End If
                If (bCancel = False) And (fnCompleteAddNewDelegate IsNot Nothing) Then
                    ' Uses the field values read when OK was pressed.
                    fnCompleteAddNewDelegate(szDescValue, szRemsValue, szDocNumber, szTableName, arrFileNames, m_bFolder)
                End If
                ' Clearing both references ends the dialog. With oInputForm set to Nothing the
                ' handler returns at once, and with oAppSBO set to Nothing the events are
                ' unhooked, so this instance cannot be shown again.
                oInputForm = Nothing
                oAppSBO = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' While the box is modal, every menu event is cancelled, whatever form it targets.
    ''' </summary>
    Private Sub App_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.MenuEvent
        If bModalInputBox Then
            BubbleEvent = False
        End If
    End Sub

    ''' <summary>
    ''' Call this after the constructor. It returns immediately; the result arrives later through
    ''' AddNewFunc when the form closes after OK, not as a return value.
    ''' </summary>
    Public Sub DoModal(ByVal AddNewFunc As CompleteAddNewDelegate, ByVal szDocNum As String, ByVal szTabName As String, ByVal aFileNames() As String, Optional ByVal bFolder As Boolean = False)
        szDocNumber = szDocNum
        szTableName = szTabName
        arrFileNames = aFileNames
        m_bFolder = bFolder
        fnCompleteAddNewDelegate = AddNewFunc
        oInputForm.Visible = True
        oInputForm.Select()
    End Sub

End Class
End Namespace
