' Routes every SAP Business One UI item event for the document form and for the business forms it
' follows. Events with a negative form type are dropped. Before-action presses on the form's
' buttons swap in a "down" image. After-action events on doc_grid handle sorting, opening, cell
' edits and Enter navigation. After-action events from other accepted forms set oRelatedForm and
' call GetDataFromDataSource, which ties the document list to the business form last activated.
' Button clicks add, delete, preview, print, email or sign files, read each file path from
' oDataTable and restore the "up" image, while sFuncName tracks the current step so the single
' catch can log where a failure happened.
Imports System.Drawing
Imports System.Windows.Forms

Namespace sydalin
Partial Class DocsForm

    ''' <summary>
    ''' Wired to oAppSBO.ItemEvent, so it fires for every item event in the client, once before the
    ''' action (Before_Action True) and once after; setting BubbleEvent to False in the before phase
    ''' cancels the client's default handling.
    ''' </summary>
    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent
        ' sFuncName is a breadcrumb set before each risky call and written to the log by the catch
        ' at the end, e.g. "Error in sub DocsForm::App_ItemEvent: OpenDocument : " followed by the
        ' exception message.
        Dim sFuncName As String = ""
        ' Declared at method scope rather than inside the sign branch, so the catch can stop and
        ' release a progress bar that is still open when signing throws.
        Dim oProgressBar As SAPbouiCOM.ProgressBar = Nothing

        Try
            ' Negative form types are ignored outright and never reach the grid, button or
            ' related-form logic.
            If pVal.FormType < 0 Then Exit Sub

            ' This check runs before the Before_Action split, so it applies in both phases of a
            ' key press on the grid.
            If pVal.ItemUID = "doc_grid" Then
                Select Case pVal.EventType
                    Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
                        sFuncName = "ScanDocs KEY_DOWN"

                        ' Typing in the Path column is cancelled unless AllowFileNameEdit is
                        ' exactly "Y"; any other value makes the column read-only from the
                        ' keyboard.
                        If pVal.ColUID = "Path" And oConfigTable.AllowFileNameEdit <> "Y" Then
                            BubbleEvent = False
                            Exit Sub
                        End If
                End Select
            End If

            ' In the before-action phase only the button image is swapped; the button's real work
            ' runs in the after-action CLICK handling further down, where the matching "up" image
            ' is set.
            If pVal.Before_Action = True Then
                Select Case pVal.ItemUID
                    ' Pressed look for "addFile": the button's Image property takes a file path,
                    ' so the embedded resource is written to the startup folder and the button
                    ' loads it from there.
                    Case "addFile"
                        Dim oItem As SAPbouiCOM.Item
                        Dim oButton As SAPbouiCOM.Button

                        oItem = oForm.Items.Item(pVal.ItemUID)
                        oButton = oItem.Specific
                        Dim imagePath As String = Application.StartupPath & "\downaddfile.png"

                        ' The resource is extracted only when the file is missing, so an existing
                        ' file of the same name in the startup folder is used as it is.
                        If Not System.IO.File.Exists(imagePath) Then
                            My.Resources.downaddfile.Save(imagePath)
                        End If

                        oButton.Image = imagePath
                    ' Same pattern as "addFile", using the folder button's pressed image.
                    Case "folder"
                        Dim oItem As SAPbouiCOM.Item
                        Dim oButton As SAPbouiCOM.Button

                        oItem = oForm.Items.Item(pVal.ItemUID)
                        oButton = oItem.Specific
                        Dim imagePath As String = Application.StartupPath & "\downaddfolder.png"

                        If Not System.IO.File.Exists(imagePath) Then
                            My.Resources.downaddfolder.Save(imagePath)
                        End If

                        oButton.Image = imagePath
                    ' Same pattern as "addFile", using the delete button's pressed image.
                    Case "delete"
                        Dim oItem As SAPbouiCOM.Item
                        Dim oButton As SAPbouiCOM.Button

                        oItem = oForm.Items.Item(pVal.ItemUID)
                        oButton = oItem.Specific
                        Dim imagePath As String = Application.StartupPath & "\downdelete.png"

                        If Not System.IO.File.Exists(imagePath) Then
                            My.Resources.downdelete.Save(imagePath)
                        End If

                        oButton.Image = imagePath
                    ' For "sign" the pressed image file is only prepared here, and any exception
                    ' while preparing it is swallowed; the image is assigned at the start of the
                    ' after-action sign handling.
                    Case "sign"
                        Try
                            Dim oItem As SAPbouiCOM.Item
                            Dim oButton As SAPbouiCOM.Button

                            oItem = oForm.Items.Item(pVal.ItemUID)
                            oButton = oItem.Specific
                            Dim imagePath As String = Application.StartupPath & "\downsign.png"

                            If Not System.IO.File.Exists(imagePath) Then
                                My.Resources.downsign.Save(imagePath)
                            End If
                        Catch ex As Exception

                        End Try
                End Select
            Else
                ' After-action phase. Events from the form whose UID is "ScanDocs" are handled in
                ' this branch; events from every other form go to the Else branch that tracks the
                ' related business form.
                If pVal.FormUID = "ScanDocs" Then
                    ' Grid events are fully handled in this block and the method exits afterwards,
                    ' so they never reach the form-level cases below.
                    If pVal.ItemUID = "doc_grid" Then
                        Select Case pVal.EventType
                            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                                sFuncName = "DOUBLE_CLICK"

                                ' A double-click with Row -1 is not on a data row; the code treats
                                ' it as a column-header action, cancels the default and sorts by
                                ' the clicked column.
                                If pVal.Row = -1 Then
                                    BubbleEvent = False

                                    sFuncName = "SortByColumn"
                                    SortByColumn(pVal.ColUID)
                                End If

                                ' On a data row, only a double-click in the Path column opens the
                                ' file; double-clicks in other columns do nothing.
                                If pVal.Row > -1 Then
                                    sFuncName = "OpenDocument"

                                    If pVal.ColUID = "Path" Then
                                        OpenDocument(pVal.Row)
                                    End If
                                End If
                            Case SAPbouiCOM.BoEventTypes.et_CLICK
                                sFuncName = "CLICK"

                                ' Single clicks with Row -1 are cancelled, and the handler ends.
                                If pVal.Row = -1 Then
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            Case SAPbouiCOM.BoEventTypes.et_GRID_SORT

                            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                                ' When a Description or Remarks cell loses focus,
                                ' FlushToDataSource receives the cell's row and column.
                                If pVal.ColUID = "Description" Or pVal.ColUID = "Remarks" Then
                                    Dim iRow As Integer
                                    Dim sColID As String
                                    Dim sText As String

                                    iRow = pVal.Row
                                    sColID = pVal.ColUID

                                    sText = CType(oGrid.Columns.Item(pVal.ColUID), SAPbouiCOM.EditTextColumn).GetText(iRow)
                                    FlushToDataSource(iRow, sColID)
                                End If
                            Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
                                If pVal.ColUID = "Description" Or pVal.ColUID = "Remarks" Then
                                    ' Enter in Description or Remarks moves the edit down one row
                                    ' by simulating a click on the same column.
                                    If pVal.CharPressed = Keys.Enter Then
                                        Dim iRow As Integer
                                        Dim sColID As String

                                        iRow = pVal.Row
                                        sColID = pVal.ColUID
                                        ' Wraps past the last row. With 5 rows and Enter on row 4,
                                        ' Rows.Count (5) equals 4 + 1, so iRow becomes -1 and the
                                        ' click goes to row 0; Enter on row 2 clicks row 3.
                                        If oGrid.Rows.Count = iRow + 1 Then iRow = -1
                                        oGrid.Columns.Item(pVal.ColUID).Click(iRow + 1, False, 0)
                                    End If
                                End If
                            Case SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK

                            Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED

                        End Select

                        Exit Sub
                    End If
                Else
                    ' Events from other forms: nothing is tracked while the document form is
                    ' missing or hidden.
                    If oForm Is Nothing Then Exit Sub
                    If oForm.Visible = False Then Exit Sub

                    ' Only form types accepted by oConfig.IsFormSyletor are followed.
                    If Not oConfig.IsFormSyletor(pVal.FormType) Then Exit Sub

                    Select Case pVal.EventType
                        Case SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE
                            ' אקטיבציה של טופס לינק המופעל ידנית
                            If oAppSBO.Forms.ActiveForm.Type > 0 Then
                                ' The activated form becomes oRelatedForm, shared state that the
                                ' email handler reads through FindDataByConfig and that FORM_CLOSE
                                ' passes to RefreshIndicator; GetDataFromDataSource is then
                                ' called.
                                oRelatedForm = oAppSBO.Forms.ActiveForm

                                sFuncName = "FORM_ACTIVATE " & oRelatedForm.Title & " - " & oRelatedForm.UniqueID
                                GetDataFromDataSource()
                            End If
                        ' A matrix link press calls GetDataFromDataSource without changing
                        ' oRelatedForm.
                        Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                            sFuncName = "MATRIX_LINK_PRESSED"
                            GetDataFromDataSource()
                    End Select

                    ' Related-form events end here and never reach the form-level cases below.
                    Exit Sub
                End If

                ' Reached only for ScanDocs events whose item is not doc_grid.
                If oForm Is Nothing Then Exit Sub

                Select Case pVal.EventType
                    Case SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD
                        sFuncName = "ScanDocs FORM_UNLOAD"

                        If oForm IsNot Nothing Then
                            Dim rect As Rectangle
                            ' The position is saved before KillObject releases the form, because
                            ' the rectangle is built from oForm's own properties. Left 100, Top
                            ' 50, Width 600 and Height 400 give left 100, top 50, right 700,
                            ' bottom 450.
                            rect = Rectangle.FromLTRB(oForm.Left, oForm.Top, oForm.Left + oForm.Width, oForm.Top + oForm.Height)
                            oConfigTable.ScanDocsFormPos = rect
                        End If

                        sFuncName = "KillObject"
                        KillObject(oForm)
                    Case SAPbouiCOM.BoEventTypes.et_VALIDATE

                    Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS

                    ' On resize the grid's columns are refitted when a grid exists, and the form
                    ' is updated either way.
                    Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                        If oGrid IsNot Nothing Then
                            sFuncName = "oGrid.AutoResizeColumns"
                            oGrid.AutoResizeColumns()
                        End If

                        oForm.Update()
                    Case SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK

                    Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                        ' Closing the form passes the last related form to
                        ' oHandler.RefreshIndicator.
                        oHandler.RefreshIndicator(oRelatedForm)
                    Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                        sFuncName = "oForm ITEM_PRESSED"

                        ' Presses act only after the action and only once the grid exists.
                        If oForm Is Nothing Then Exit Sub
                        If pVal.Before_Action Then Exit Sub
                        If oGrid Is Nothing Then Exit Sub

                        Select Case pVal.ItemUID
                            ' "Show" calls GetDataFromDataSource for the current related form.
                            Case "Show"
                                If Not pVal.Before_Action Then
                                    GetDataFromDataSource()
                                End If
                        End Select
                    Case SAPbouiCOM.BoEventTypes.et_CLICK
                        sFuncName = "oForm CLICK"

                        If oForm Is Nothing Then Exit Sub

                        Select Case pVal.ItemUID
                            ' A click on item "1" passes the event's row and column to
                            ' FlushToDataSource.
                            Case "1"
                                sFuncName = "OK PRESSED"
                                Dim iRow As Integer
                                Dim sColID As String
                                Dim sText As String

                                iRow = pVal.Row
                                sColID = pVal.ColUID

                                sText = CType(oGrid.Columns.Item(pVal.ColUID), SAPbouiCOM.EditTextColumn).GetText(iRow)
                                FlushToDataSource(iRow, sColID)
                            ' AddNew reports success through its Boolean result;
                            ' GetDataFromDataSource runs only on True, so a cancelled or failed
                            ' add leaves the list as it was.
                            Case "add"
                                sFuncName = "Add PRESSED"

                                If AddNew() Then
                                    GetDataFromDataSource()
                                End If
                            ' The released image is restored first, then the same add as the "add"
                            ' item runs.
                            Case "addFile"
                                Dim oItem As SAPbouiCOM.Item
                                Dim oButton As SAPbouiCOM.Button

                                oItem = oForm.Items.Item("addFile")
                                oButton = oItem.Specific
                                Dim imagePath As String = Application.StartupPath & "\upaddfile.png"

                                If Not System.IO.File.Exists(imagePath) Then
                                    My.Resources.upaddfile.Save(imagePath)
                                End If

                                oButton.Image = imagePath

                                sFuncName = "Add PRESSED"

                                ' As with "add", the grid is reloaded only when AddNew returns True.
                                If AddNew() Then
                                    GetDataFromDataSource()
                                End If
                            ' The released image is restored first, then GetDataFromDataSource
                            ' runs only if AddNewFolder returns True.
                            Case "folder"
                                Dim oItem As SAPbouiCOM.Item
                                Dim oButton As SAPbouiCOM.Button

                                oItem = oForm.Items.Item("folder")
                                oButton = oItem.Specific
                                Dim imagePath As String = Application.StartupPath & "\upaddfolder.png"

                                If Not System.IO.File.Exists(imagePath) Then
                                    My.Resources.upaddfolder.Save(imagePath)
                                End If

                                oButton.Image = imagePath

                                sFuncName = "Add folder pressed"

                                If AddNewFolder() Then
                                    GetDataFromDataSource()
                                End If
                            ' GetDataFromDataSource runs only if DeleteSelected returns True.
                            ' sFuncName is set only after that call, so a failure inside
                            ' DeleteSelected is logged under "oForm CLICK".
                            Case "delete"
                                Dim oItem As SAPbouiCOM.Item
                                Dim oButton As SAPbouiCOM.Button

                                oItem = oForm.Items.Item("delete")
                                oButton = oItem.Specific
                                Dim imagePath As String = Application.StartupPath & "\updelete.png"

                                If Not System.IO.File.Exists(imagePath) Then
                                    My.Resources.updelete.Save(imagePath)
                                End If

                                oButton.Image = imagePath
                                If DeleteSelected() Then
                                    sFuncName = "Delete PRESSED"

                                    GetDataFromDataSource()
                                End If
                            ' Preview shows the pressed image while it works and the released one
                            ' afterwards. Only the first selected row is opened, and nothing opens
                            ' when no row is selected.
                            Case "preview"
                                Dim oItem As SAPbouiCOM.Item
                                Dim oButton As SAPbouiCOM.Button

                                oItem = oForm.Items.Item("preview")
                                oButton = oItem.Specific
                                Dim imagePath As String = Application.StartupPath & "\downview.png"

                                If Not System.IO.File.Exists(imagePath) Then
                                    My.Resources.downview.Save(imagePath)
                                End If

                                oButton.Image = imagePath
                                sFuncName = "View Pressed"

                                ' The grid row index is passed straight to OpenDocument, and the
                                ' loop stops at the first selected row.
                                For i = 0 To oGrid.Rows.Count - 1 Step 1
                                    If oGrid.Rows.IsSelected(i) Then
                                        OpenDocument(i)
                                        Exit For
                                    End If
                                Next

                                ' The released image replaces the pressed one only after
                                ' OpenDocument returns, so the button looks pressed while the file
                                ' opens.
                                imagePath = Application.StartupPath & "\upview.png"

                                If Not System.IO.File.Exists(imagePath) Then
                                    My.Resources.upview.Save(imagePath)
                                End If

                                oButton.Image = imagePath
                            ' With no grid selection every row of oDataTable is printed; otherwise
                            ' only the selected grid rows are printed.
                            Case "print"
                                Dim oItem As SAPbouiCOM.Item
                                Dim oButton As SAPbouiCOM.Button

                                oItem = oForm.Items.Item("print")
                                oButton = oItem.Specific
                                Dim imagePath As String = Application.StartupPath & "\downprint.png"

                                If Not System.IO.File.Exists(imagePath) Then
                                    My.Resources.downprint.Save(imagePath)
                                End If

                                oButton.Image = imagePath

                                If oGrid.Rows.SelectedRows.Count = 0 Then
                                    For i = 0 To oDataTable.Rows.Count - 1 Step 1
                                        Dim sFilePath As String = ""

                                        ' The path comes from column 11 when HiddenPath is "Y" and
                                        ' from column 2 otherwise, with surrounding spaces
                                        ' trimmed; the same rule is repeated for print, email and
                                        ' sign.
                                        If oConfigTable.HiddenPath = "Y" Then
                                            sFilePath = oDataTable.GetValue(11, i).Trim(" ")
                                        Else
                                            sFilePath = oDataTable.GetValue(2, i).Trim(" ")
                                        End If
                                        oHandler.PrintReport(sFilePath, False)
                                    Next
                                Else
                                    For i = 0 To oGrid.Rows.Count - 1 Step 1
                                        ' Grid row i reads oDataTable row i, so the code relies on
                                        ' the grid rows keeping the same order as the data table
                                        ' rows.
                                        If oGrid.Rows.IsSelected(i) Then
                                            Dim sFilePath As String = ""

                                            If oConfigTable.HiddenPath = "Y" Then
                                                sFilePath = oDataTable.GetValue(11, i).Trim(" ")
                                            Else
                                                sFilePath = oDataTable.GetValue(2, i).Trim(" ")
                                            End If
                                            oHandler.PrintReport(sFilePath, False)
                                        End If
                                    Next
                                End If

                                ' As with preview, the released image is set only after every
                                ' print call has returned.
                                imagePath = Application.StartupPath & "\upprint.png"

                                If Not System.IO.File.Exists(imagePath) Then
                                    My.Resources.upprint.Save(imagePath)
                                End If

                                oButton.Image = imagePath
                            Case "email"
                                ' oRowData comes from the last related form and supplies the table
                                ' name and document number given to the email form.
                                Dim oRowData As DocsForm.FormData = FindDataByConfig(oRelatedForm, False)

                                Dim sAttachPathFile As String = ""
                                If oGrid.Rows.SelectedRows.Count = 0 Then
                                    For i = 0 To oDataTable.Rows.Count - 1 Step 1
                                        Dim sFilePath As String = ""

                                        If oConfigTable.HiddenPath = "Y" Then
                                            sFilePath = oDataTable.GetValue(11, i).Trim(" ")
                                        Else
                                            sFilePath = oDataTable.GetValue(2, i).Trim(" ")
                                        End If
                                        ' Each path is followed by a comma, so two files give
                                        ' "a.pdf,b.pdf,"; with an empty data table the string
                                        ' stays empty.
                                        sAttachPathFile &= sFilePath & ","
                                    Next
                                Else
                                    For i = 0 To oGrid.Rows.Count - 1 Step 1
                                        If oGrid.Rows.IsSelected(i) Then
                                            Dim sFilePath As String = ""

                                            If oConfigTable.HiddenPath = "Y" Then
                                                sFilePath = oDataTable.GetValue(11, i).Trim(" ")
                                            Else
                                                sFilePath = oDataTable.GetValue(2, i).Trim(" ")
                                            End If
                                            sAttachPathFile &= sFilePath & ","
                                        End If
                                    Next
                                End If


                                ' pForm is created on the first press and reused afterwards; later
                                ' presses call Show with the current form, document and attachment
                                ' list.
                                If pForm Is Nothing Then
                                    pForm = New EmailForm(oAppSBO, oForm, oHandler, SAPConnectionString, oRowData.TableName, oRowData.DocumentNumber, sAttachPathFile, bSQL)
                                Else
                                    pForm.Show(oForm, oRowData.TableName, oRowData.DocumentNumber, sAttachPathFile)
                                End If

                            ' iSignTotal starts as the selected row count and becomes the full
                            ' grid row count when nothing is selected.
                            Case "sign"
                                Dim oItem As SAPbouiCOM.Item
                                Dim oButton As SAPbouiCOM.Button

                                ' The progress bar is created with a maximum of 1000 and can be
                                ' stopped; it is released after the loops, or in the catch if
                                ' signing throws.
                                oProgressBar = oAppSBO.StatusBar.CreateProgressBar("waiting...", 1000, True)

                                Dim sMessage As String = ""
                                Dim iSuccess As Integer = 0

                                oItem = oForm.Items.Item("sign")
                                oButton = oItem.Specific

                                Try
                                    Dim imagePath As String = Application.StartupPath & "\downsign.png"

                                    If Not System.IO.File.Exists(imagePath) Then
                                        My.Resources.downsign.Save(imagePath)
                                    End If

                                    oButton.Image = imagePath
                                Catch ex As Exception

                                End Try

                                Dim iSignCount As Integer = 0
                                Dim iSignTotal As Integer = oGrid.Rows.SelectedRows.Count

                                ' With no selection the user is always asked to confirm signing
                                ' every row, even when there is only one; a MessageBox result of 1
                                ' means the first button, Yes.
                                If oGrid.Rows.SelectedRows.Count = 0 Then
                                    iSignTotal = oGrid.Rows.Count
                                    Dim dlgRet As Object
                                    Dim sMsg As String = oLng("msgsign1", "Are you sure you want to sign ") & oGrid.Rows.Count.ToString & oLng("msgsign2", " documents")
                                    dlgRet = oAppSBO.MessageBox(sMsg, 1, oLng("Yes", "Yes"), oLng("No", "No"), "")
                                    If dlgRet = 1 Then
                                        For i = 0 To oDataTable.Rows.Count - 1 Step 1
                                            Dim sFilePath As String = ""

                                            If oConfigTable.HiddenPath = "Y" Then
                                                sFilePath = oDataTable.GetValue(11, i).Trim(" ")
                                            Else
                                                sFilePath = oDataTable.GetValue(2, i).Trim(" ")
                                            End If
                                            iSignCount += 1

                                            ' Each call gets the row index, the running count and
                                            ' the data table's row count, so the third of 8 rows
                                            ' passes 3 and 8.
                                            If SignDocs(sFilePath, i, iSignCount, oDataTable.Rows.Count) Then
                                                iSuccess += 1
                                            End If
                                        Next
                                    End If
                                Else
                                    ' dlgRet defaults to 1, so a single selected row is signed
                                    ' without a prompt, while two or more selected rows ask first.
                                    Dim dlgRet As Integer = 1
                                    If iSignTotal > 1 Then
                                        Dim sMsg As String = oLng("msgsign1", "Are you sure you want to sign ") & oGrid.Rows.SelectedRows.Count.ToString & oLng("msgsign2", " documents")
                                        dlgRet = oAppSBO.MessageBox(sMsg, 1, oLng("Yes", "Yes"), oLng("No", "No"), "")
                                    End If

                                    If dlgRet = 1 Then
                                        For i = 0 To oGrid.Rows.Count - 1 Step 1
                                            If oGrid.Rows.IsSelected(i) Then
                                                Dim sFilePath As String = ""

                                                If oConfigTable.HiddenPath = "Y" Then
                                                    sFilePath = oDataTable.GetValue(11, i).Trim(" ")
                                                Else
                                                    sFilePath = oDataTable.GetValue(2, i).Trim(" ")
                                                End If
                                                iSignCount += 1
                                                sFuncName = "Trying to sign " & sFilePath
                                                ' Each success increments iSuccess, while iSignCount
                                                ' counts attempts; the summary below uses iSignCount
                                                ' to tell whether any signing was attempted.
                                                If SignDocs(sFilePath, i, iSignCount, oGrid.Rows.SelectedRows.Count) Then
                                                    iSuccess += 1
                                                End If
                                            End If
                                        Next
                                    End If
                                End If

                                ' On the normal path the bar is stopped here and set to Nothing,
                                ' so the catch does not stop it a second time.
                                oProgressBar.Stop()
                                KillObject(oProgressBar)
                                oProgressBar = Nothing

                                ' The released sign image is restored only after all signing has
                                ' finished, whether or not the user confirmed.
                                Dim upImagePath As String = Application.StartupPath & "\upsign.png"

                                If Not System.IO.File.Exists(upImagePath) Then
                                    My.Resources.upsign.Save(upImagePath)
                                End If

                                oButton.Image = upImagePath

                                ' Failures are derived as total minus successes. With 5 selected
                                ' and 3 signed, the message reads "3 signed successfully, 2
                                ' failed". The summary is shown only when more than one document
                                ' was in scope and signing was attempted.
                                Dim iUnSuccess As Integer = iSignTotal - iSuccess
                                If iSignTotal > 1 AndAlso iSignCount > 0 Then
                                    Dim description As String = "Sign process completed for " & iSignTotal.ToString & " documents. " & iSuccess.ToString & " signed successfully, " & iUnSuccess.ToString & " failed."
                                    oAppSBO.SetStatusBarMessage(description, 5, False)
                                End If
                        End Select
                    Case Else

                End Select
            End If

        Catch ex As Exception
            ' Any exception in the handler ends up here: an open progress bar from signing is
            ' stopped and released so it does not stay on the status bar, and the failing step is
            ' logged.
            If Not IsNothing(oProgressBar) Then
                oProgressBar.Stop()
                KillObject(oProgressBar)
                oProgressBar = Nothing
            End If

            LogInfo("Error in sub DocsForm::App_ItemEvent: " & sFuncName & " : " & ex.Message)
        End Try
    End Sub
End Class
End Namespace
