' Shows a modal-like SAPbouiCOM password prompt and passes the typed text to a callback when OK is
' pressed. Key presses in the password field are intercepted before the platform applies them: the
' field shows one asterisk per key while the real characters build up in sTmp. The constructor
' builds the form or reuses an open one, and DoModal stores the callback and shows the form. While
' the form is open, item events of other forms and all menu events are cancelled. Closing through
' OK calls the callback with sTmp; Cancel or the close box does not.
Imports sydalin.Globals
Namespace sydalin
Public Class LoginForm
    Private WithEvents oAppSBO As SAPbouiCOM.Application
    Private oInputForm As SAPbouiCOM.Form = Nothing
    Private bModalInputBox As Boolean
    Delegate Sub CompletePassDelegate(ByVal szPass As String)
    Private fnCompletePassDelegate As CompletePassDelegate
    Private sPass As String
    Private oLng As TransTable = Nothing
    Private bCancel As Boolean = True
    ''' <summary>
    ''' Holds the characters actually typed; the edit box itself holds only asterisks or nothing.
    ''' </summary>
    Private sTmp As String = ""
    Private oPass As SAPbouiCOM.EditText

    Public Sub New(ByRef app As SAPbouiCOM.Application, ByRef oLng_ As TransTable)
        Me.oAppSBO = app
        oLng = oLng_
        CreateLoginBox()
    End Sub

    ''' <summary>
    ''' First searches the open forms for UID login by index. If one is found, it is reused: only
    ''' oPass and the modal flag are set, and the layout is skipped. Otherwise the rows are laid out
    ''' at 10, 30 and 59, with each row's Top equal to the previous Top plus its Height plus 10.
    ''' </summary>
    Public Sub CreateLoginBox()
        For i As Integer = 0 To oAppSBO.Forms.Count - 1
            If (oAppSBO.Forms.Item(i).UniqueID = "login") Then
                oInputForm = oAppSBO.Forms.Item(i)
                oPass = oInputForm.Items.Item("pass_box").Specific
                bModalInputBox = True
                Exit Sub
            End If
        Next

        'create a new form
        Dim CreationPackage As SAPbouiCOM.FormCreationParams
        CreationPackage = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
        CreationPackage.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Fixed

        CreationPackage.UniqueID = "login"
        CreationPackage.FormType = "login"

        Try
            oInputForm = oAppSBO.Forms.Item("login")
        Catch 'Exception, form does not exist
            oInputForm = oAppSBO.Forms.AddEx(CreationPackage)
        End Try

        Dim oItem As SAPbouiCOM.Item
        Dim oStat As SAPbouiCOM.StaticText
        Dim oButton As SAPbouiCOM.Button

        ' The creation params are needed only by AddEx, so their COM reference is released right
        ' afterwards.
        Globals.KillObject(CreationPackage)

        oInputForm.Title = oLng(oInputForm.UniqueID, "Enter Password")
        Dim RowOfs As Integer = 10


        oInputForm.Height = 130
        oInputForm.Width = 300


        RowOfs = 10

        oItem = oInputForm.Items.Add("pass_lbl", SAPbouiCOM.BoFormItemTypes.it_STATIC)
        oItem.Left = 10
        oItem.Width = oInputForm.Width - 35
        oItem.Top = RowOfs
        oItem.Height = 10
        oStat = oItem.Specific
        oStat.Caption = oLng(oItem.UniqueID, "Password:")

        RowOfs = RowOfs + oItem.Height + 10

        ' A plain edit field whose text is written only by this class, so it never receives the
        ' real characters.
        oItem = oInputForm.Items.Add("pass_box", SAPbouiCOM.BoFormItemTypes.it_EDIT)
        oItem.Left = 10
        oItem.Width = oInputForm.Width - 35
        oItem.Top = RowOfs
        oItem.Height = 19
        oPass = oItem.Specific
        oPass.String = ""

        RowOfs = RowOfs + oItem.Height + 10

        oItem = oInputForm.Items.Add("OK", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
        oItem.Left = 10
        oItem.Width = 65
        oItem.Top = RowOfs
        oItem.Height = 19
        oButton = oItem.Specific
        oButton.Caption = oLng(oItem.UniqueID, "OK")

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

    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent

        If oInputForm Is Nothing Then Exit Sub

        If bModalInputBox And Not (FormUID = oInputForm.UniqueID) Then
            If Not oInputForm Is Nothing Then
                oInputForm.Select()
            End If
            BubbleEvent = False
        End If

        ' Handles key-down events in the password field before the platform applies them, then
        ' cancels the event so the typed character never reaches the field. For example, typing a,
        ' b and c leaves the field showing *** and sTmp holding abc.
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_KEY_DOWN And (pVal.ItemUID = "pass_box") And (pVal.Before_Action) Then
            Select Case pVal.CharPressed
                ' Enter matches no action but still reaches the cancel below, so the key is
                ' swallowed.
                Case Keys.Enter
                ' Tab leaves without cancelling, so focus moves on as usual.
                Case Keys.Tab
                    Exit Sub
                ' Backspace clears the whole entry rather than one character, keeping the field
                ' and sTmp in step.
                Case Keys.Back
                    oPass.String = ""
                    sTmp = ""
                Case Else
                    Try
                        oPass.String = oPass.String & "*"
                        ' The key's character code is turned back into a character with Chr.
                        sTmp = sTmp & Chr(pVal.CharPressed)
                    Catch ex As Exception
                        oAppSBO.MessageBox(ex.Message)
                    End Try
            End Select
            BubbleEvent = False
            Exit Sub
        End If


        If pVal.Before_Action Then
            Exit Sub
        End If

        If Not FormUID = oInputForm.UniqueID Then Exit Sub

        Select Case pVal.EventType

            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pVal.ItemUID
                    ' bCancel is cleared before Close so that the close handler passes sTmp to the
                    ' callback.
                    Case "OK"
                        bCancel = False
                        oInputForm.Close()
                    Case "2"
                        oInputForm.Close()
                    Case Else
                End Select

            ' Closing with bCancel still True, through Cancel or the close box, skips the
            ' callback.
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                If bModalInputBox Then
                    bModalInputBox = False
                End If
                If (bCancel = False) And (fnCompletePassDelegate IsNot Nothing) Then
                    fnCompletePassDelegate(sTmp)
                End If
                ' oAppSBO is kept here, so the handlers stay attached. The item handler returns at
                ' once because oInputForm is Nothing, and the menu handler stops blocking because
                ' bModalInputBox is False.
                oInputForm = Nothing
            ' Clicking the field clears both the asterisks and the buffer, so entry starts again
            ' from scratch.
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pVal.ItemUID
                    Case "pass_box"
                        oPass.String = ""
                        sTmp = ""
                End Select

        End Select
    End Sub

    Private Sub App_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.MenuEvent
        If bModalInputBox Then
            BubbleEvent = False
        End If
    End Sub

    ''' <summary>
    ''' Returns immediately; the typed text arrives later through PassFunc when OK closes the form.
    ''' </summary>
    Public Sub DoModal(ByVal PassFunc As CompletePassDelegate, ByVal szPass As String)
        sPass = szPass
        fnCompletePassDelegate = PassFunc
        oInputForm.Visible = True
        oInputForm.Select()
    End Sub

End Class
End Namespace
