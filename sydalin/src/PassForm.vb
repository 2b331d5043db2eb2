' Builds an SAP Business One UI dialog with old, new and confirm password fields and reports the
' result through a callback. The constructor creates the form, and DoModal then stores the
' callback and shows it. While the form is open, App_ItemEvent swallows keystrokes in the three
' fields, echoing "*" on screen while keeping the real characters in private strings. It also
' keeps other forms and menus from reacting. Clicking OK runs CheckValid, and on FORM_CLOSE the
' callback receives the old text and the first new text only if OK passed.
Option Explicit On

Namespace sydalin
Public Class PassForm
    ''' <summary>
    ''' WithEvents lets App_ItemEvent and App_MenuEvent receive every item and menu event of the
    ''' application, not just this form's.
    ''' </summary>
    Dim WithEvents oAppSBO As SAPbouiCOM.Application
    Dim oPassInput As SAPbouiCOM.Form = Nothing
    Dim bModalInputBox As Boolean

    ''' <summary>
    ''' Receives the typed old password and the typed new password, in that order.
    ''' </summary>
    Public Delegate Sub CompleteAddNewDelegate(ByVal szOld As String, ByVal szNew As String)
    Dim fnCompleteAddNewDelegate As CompleteAddNewDelegate

    Dim szOldPass, szNewPass As String
    Dim oLng As TransTable = Nothing
    ''' <summary>
    ''' Stays True unless OK passed validation, and FORM_CLOSE invokes the callback only when it is
    ''' False.
    ''' </summary>
    Dim bCancel As Boolean = True
    ''' <summary>
    ''' These hold the real typed text, because the edit fields themselves only ever contain
    ''' asterisks.
    ''' </summary>
    Dim sOldTmp As String = ""
    Dim sNew1Tmp As String = ""
    Dim sNew2Tmp As String = ""
    Dim oOldPass, oNew1Pass, oNew2Pass As SAPbouiCOM.EditText

    ''' <summary>
    ''' If building the form fails, the error is shown and oPassInput is left Nothing. Both DoModal
    ''' and App_ItemEvent then do nothing, so the callback is never called.
    ''' </summary>
    Sub New(ByRef app As SAPbouiCOM.Application, ByRef oLng_ As TransTable)
        oAppSBO = app
        oLng = oLng_
        Try
            CreatePassInput()
        Catch ex As Exception
            oAppSBO.MessageBox(ex.Message)
            If Not oPassInput Is Nothing Then
                oPassInput.Close()
            End If
            oPassInput = Nothing
        End Try
    End Sub

    Sub CreatePassInput()
        Dim oCreationPackage As SAPbouiCOM.FormCreationParams
        oCreationPackage = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
        oCreationPackage.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Dialog
        oCreationPackage.UniqueID = "passinp"
        oCreationPackage.FormType = "passinp"
        ' Forms.Item throws when no form with this ID exists, and only then is a new form added.
        Try
            oPassInput = oAppSBO.Forms.Item("passinp")
        Catch
            oPassInput = oAppSBO.Forms.AddEx(oCreationPackage)
        End Try
        Globals.KillObject(oCreationPackage)
        Dim oItem As SAPbouiCOM.Item
        Dim iLineHeight, iTop As Long
        Const iLeft As Integer = 15
        iLineHeight = 29
        iTop = 15
        Dim oStaticText As SAPbouiCOM.StaticText
        Dim oButton As SAPbouiCOM.Button

        With oPassInput
            .Title = oLng("ch_pass", "Change Password")
            ' Five rows of 29 below a top margin of 15 give a height of 160.
            .Height = iTop + 5 * iLineHeight
            .Width = 300

            oItem = .Items.Add("old_lbl", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            ' Labels sit on the right at 300 - 15 - 130 = 155, and edits on the left span 15 to
            ' 145, leaving a 10-pixel gap. Rows are at tops 15, 44 and 73.
            oItem.Left = .Width - iLeft - 130
            oItem.Width = 130
            oItem.Top = iTop
            oItem.Height = 20
            oStaticText = oItem.Specific
            oStaticText.Caption = oLng(oItem.UniqueID, "Old Password ")

            oItem = .Items.Add("old", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Left = iLeft
            oItem.Width = 130
            oItem.Top = iTop
            oItem.Height = 20
            oOldPass = oItem.Specific
            oOldPass.String = ""

            oItem = .Items.Add("new1_lbl", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Left = .Width - iLeft - 130
            oItem.Width = 130
            oItem.Top = iTop + iLineHeight
            oItem.Height = 20
            oStaticText = oItem.Specific
            oStaticText.Caption = oLng(oItem.UniqueID, "New Password")

            oItem = .Items.Add("new1", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Left = iLeft
            oItem.Width = 130
            oItem.Top = iTop + iLineHeight
            oItem.Height = 20
            oNew1Pass = oItem.Specific
            oNew1Pass.String = ""


            oItem = .Items.Add("new2_lbl", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Left = .Width - iLeft - 130
            oItem.Width = 130
            oItem.Top = iTop + 2 * iLineHeight
            oItem.Height = 20
            oStaticText = oItem.Specific
            oStaticText.Caption = oLng(oItem.UniqueID, "Confirm New Password")

            oItem = .Items.Add("new2", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Left = iLeft
            oItem.Width = 130
            oItem.Top = iTop + 2 * iLineHeight
            oItem.Height = 20
            oNew2Pass = oItem.Specific
            oNew2Pass.String = ""

            oItem = .Items.Add("pass", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            ' OK at 300 - 15 - 65 - 10 - 65 = 145 and Cancel at 220 leave 10 pixels between the
            ' buttons, with Cancel ending 15 from the right edge at row top 102.
            oItem.Left = .Width - iLeft - 65 - 10 - 65
            oItem.Width = 65
            oItem.Top = iTop + 3 * iLineHeight
            oItem.Height = 20
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "OK")
            ' Item "2" gets no action in the click handler below, so bCancel stays True and any
            ' close that follows skips the callback.
            oItem = .Items.Add("2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Left = .Width - iLeft - 65
            oItem.Width = 65
            oItem.Top = iTop + 3 * iLineHeight
            oItem.Height = 20
            oItem.LinkTo = "1"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Cancel")
        End With
        ' While True, events from other forms and all menu events are cancelled.
        bModalInputBox = True
    End Sub

    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent
        If oPassInput Is Nothing Then Exit Sub

        ' An event from any other form while the dialog is open re-selects this dialog and is
        ' cancelled, which keeps the user on it.
        If bModalInputBox And FormUID <> oPassInput.UniqueID Then
            If Not oPassInput Is Nothing Then
                oPassInput.Select()
            End If
            BubbleEvent = False
        End If
        ' Key-downs in the three fields are handled entirely here before the platform acts.
        ' Setting BubbleEvent to False stops the key from reaching the field, so typing "ab"
        ' leaves "**" on screen and "ab" in the buffer.
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_KEY_DOWN And (pVal.ItemUID = "old" Or pVal.ItemUID = "new1" Or pVal.ItemUID = "new2") Then
            If pVal.Before_Action Then
                Select Case pVal.CharPressed
                    ' Tab leaves before BubbleEvent is cleared, so focus still moves to the next
                    ' field.
                    Case Keys.Tab
                        Exit Sub
                    Case Keys.Enter
                    ' Backspace clears the whole field and its buffer, because one character
                    ' cannot be removed from both in step.
                    Case Keys.Back '/ backspace delete
                        If pVal.ItemUID = "old" Then
                            oOldPass.String = ""
                            sOldTmp = ""
                        ElseIf pVal.ItemUID = "new1" Then
                            oNew1Pass.String = ""
                            sNew1Tmp = ""
                        ElseIf pVal.ItemUID = "new2" Then
                            oNew2Pass.String = ""
                            sNew2Tmp = ""
                        End If
                    Case Else
                        Try
                            If pVal.ItemUID = "old" Then
                                oOldPass.String = oOldPass.String & "*"
                                sOldTmp = sOldTmp + ChrW(pVal.CharPressed)
                            ElseIf pVal.ItemUID = "new1" Then
                                oNew1Pass.String = oNew1Pass.String & "*"
                                sNew1Tmp = sNew1Tmp + ChrW(pVal.CharPressed)
                            ElseIf pVal.ItemUID = "new2" Then
                                oNew2Pass.String = oNew2Pass.String & "*"
                                sNew2Tmp = sNew2Tmp + ChrW(pVal.CharPressed)
                            End If
                        Catch ex As Exception
                            oAppSBO.MessageBox(ex.Message)
                        End Try
                End Select
                BubbleEvent = False
            End If
            ' After-action key-downs in these fields need no further work.
            Exit Sub
        End If

        ' All remaining handling runs only after the platform has processed the event.
        If pVal.Before_Action Then
            Exit Sub
        End If

        If FormUID = oPassInput.UniqueID Then
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    Select Case pVal.ItemUID
                        ' A click may move the caret inside the asterisks, so the field and its
                        ' buffer are reset together and entry restarts from empty.
                        Case "old"
                            oOldPass.String = ""
                            sOldTmp = ""
                        Case "new1"
                            oNew1Pass.String = ""
                            sNew1Tmp = ""
                        Case "new2"
                            oNew2Pass.String = ""
                            sNew2Tmp = ""
                        Case "pass"
                            If CheckValid() Then
                                bCancel = False
                                oPassInput.Close()
                            End If
                        Case "2"
                            '/ cancel do nothing
                    End Select
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Clearing the flag lets other forms and menus work again.
                    If bModalInputBox Then
                        bModalInputBox = False
                    End If
                    If Not bCancel And Not fnCompleteAddNewDelegate Is Nothing Then
                        fnCompleteAddNewDelegate(sOldTmp, sNew1Tmp)
                    End If
                    ' Assigning Nothing to the WithEvents field detaches both handlers, so this
                    ' instance stops receiving application events after the close.
                    oPassInput = Nothing
                    oAppSBO = Nothing
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Only the two new entries are compared, and two empty entries pass. For example, "abc"
    ''' against "abd" fails and shows an error in the status bar.
    ''' </summary>
    Private Function CheckValid() As Boolean
        Dim sNew1, sNew2 As String
        sNew1 = sNew1Tmp
        sNew2 = sNew2Tmp
        If sNew1 <> sNew2 Then
            oAppSBO.SetStatusBarMessage("Confirm Password is different", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Every menu command is cancelled while the dialog is open.
    ''' </summary>
    Private Sub App_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.MenuEvent
        If bModalInputBox Then
            BubbleEvent = False
        End If
    End Sub

    ''' <summary>
    ''' Returns as soon as the form is shown, and the result arrives later through the callback on
    ''' close. If the form was never created, the callback is stored but never invoked.
    ''' </summary>
    Sub DoModal(ByVal AddNewFunc As CompleteAddNewDelegate, ByVal szOld As String, ByVal szNew As String)
        szOldPass = szOld
        szNewPass = szNew
        fnCompleteAddNewDelegate = AddNewFunc
        If oPassInput Is Nothing Then Exit Sub
        oPassInput.Visible = True
        oPassInput.Select()
    End Sub
End Class
End Namespace
