Namespace sydalin
Partial Public Class ConfigForm

    ''' <summary>
    ''' Item event handler for the settings form. The add-on's filter lets et_CLICK, et_KEY_DOWN,
    ''' et_FORM_RESIZE and et_FORM_UNLOAD through for SmadSet, so the buttons act on et_CLICK.
    ''' </summary>
    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent
        Dim sFuncName As String = ""

        Try
            ' The handler receives item events from every open form, so anything not on the form
            ' with UID "SmadSet" returns at once.
            If FormUID <> "SmadSet" Then Exit Sub

            ' The password box shows only asterisks; the typed characters are kept in sPassTmp.
            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_KEY_DOWN And (pVal.ItemUID = "pass") And (pVal.Before_Action) Then
                ' Enter matches an empty case and falls through to BubbleEvent = False, so it is
                ' swallowed without changing the box. Tab exits before that line, so it keeps its
                ' default behaviour and focus moves on. Backspace clears the whole entry, not just
                ' one character. For example, typing "ab" shows "**" with sPassTmp = "ab", and one
                ' Backspace then empties both.
                Select Case pVal.CharPressed
                    Case Keys.Enter
                    Case Keys.Tab
                        Exit Sub
                    Case Keys.Back
                        oPass.String = ""
                        sPassTmp = ""
                    Case Else
                        oPass.String = oPass.String & "*"
                        sPassTmp = sPassTmp & Chr(pVal.CharPressed)
                End Select
                ' Cancelling the event stops the real character from reaching the box, which is
                ' why the box holds only the asterisks added above.
                BubbleEvent = False
                Exit Sub
            End If

            ' Everything below reacts only after the client has handled the event.
            If pVal.Before_Action Then Exit Sub

            Select Case pVal.EventType

                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    ResizeForm()

                Case SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD
                    KillObject(oForm)

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' The clicked item is recorded so that the Catch log names which button
                    ' failed; for non-click events it stays empty.
                    sFuncName = "ConfigForm et_CLICK " & pVal.ItemUID
                    Select Case pVal.ItemUID
                        ' The share folder and the two Y/N flags are copied into oConfigTable
                        ' first. After that, the settings grid and then the hide-buttons grid are
                        ' flushed.
                        Case "1"
                            Dim oEdit As SAPbouiCOM.EditText = oForm.Items.Item("share").Specific
                            oConfigTable.ShareFolder = oEdit.String
                            Dim oCheckBox As SAPbouiCOM.CheckBox = oForm.Items.Item("adddesc").Specific
                            oConfigTable.AddDesc = IIf(oCheckBox.Checked, "Y", "N")
                            oCheckBox = oForm.Items.Item("usenum").Specific
                            oConfigTable.UseNum = IIf(oCheckBox.Checked, "Y", "N")
                            FlushToDataSource()
                            FlushFormHideButtons()

                        Case "Cancel"
                            oForm.Close()

                        Case "add"
                            ' As the import adds a user: a new row, then the grid is saved and
                            ' read again so the new row shows.
                            oConfigTable.AddSetting("", "", "", True)
                            FlushToDataSource()
                            GetDataFromDataSource()

                        Case "add2"
                            AddFormHideButtonsRow()

                        Case "delete2"
                            DeleteFormHideButtons()

                        Case "import"
                            ImportUsersFromFile()

                        Case "Export"
                            ExportUsersToFile()

                        Case "upid"
                            UpdateItemAndClientCards()

                        Case "db"
                            ReadDBInformation()

                        Case "browse"
                            ' An empty result from GetShareFolder leaves the current share path
                            ' unchanged.
                            Dim sFolder As String = GetShareFolder()
                            If sFolder <> "" Then
                                Dim oEdit As SAPbouiCOM.EditText = oForm.Items.Item("share").Specific
                                oEdit.String = sFolder
                            End If

                        ' Both the masked text and sPassTmp are cleared together, so the asterisk
                        ' count always matches the stored characters.
                        Case "pass"
                            oPass.String = ""
                            sPassTmp = ""

                        Case "login"
                            ' A right password unlocks what the form enables when no password is set.
                            If CheckLogin(sPassTmp) Then
                                ' Items are enabled in array order, and the Catch below logs any
                                ' failure. If one ID is not on the form, Item throws, and only the
                                ' items before it stay enabled.
                                For Each sItem As String In New String() {"Matrix1", "add", "delete", "import", "Export", "add2", "delete2", "db", "adddesc", "usenum", "deldupl", "verify", "upid"}
                                    oForm.Items.Item(sItem).Enabled = True
                                Next
                            End If

                        Case "ch_pass"
                            Dim oPassForm As New PassForm(oAppSBO, oLng)
                            ' ChangePass is passed as the callback that PassForm invokes.
                            oPassForm.DoModal(AddressOf ChangePass, "", "")
                    End Select

            End Select

        Catch ex As Exception
            ' Any exception in the handler is shown on the status bar and logged, and it is not
            ' rethrown.
            oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LogInfo("Error in sub ConfigForm::App_ItemEvent: " & sFuncName & " : " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
