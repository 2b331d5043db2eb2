' Implements the report form's actions: export the grid's data table to CSV, turn images into PDFs
' and merge chosen documents into one PDF opened through the shell, delete selected document rows
' (and optionally their files), print reports on a worker thread, and open a new mail with
' attachments. ExportReport and DeleteSelected both read oDataTable by row and column index, with
' grid selection taken from oGrid. DeleteSelected asks AllowDelete about each selected row before
' building one parameterized DELETE for the accepted rows. JoinDocs copies each file into a temp
' folder and calls ConvertToPDF on non-PDF copies before merging. StartOutlook depends on
' IsAppRunning and GetAppExePath, whose On Error handlers turn failures into default return
' values.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Collections.Generic
Imports System.IO
Imports System.Diagnostics

Namespace sydalin
Partial Friend Class ClientRepForm

    ''' <summary>
    ''' Writes a header line of column names, then one line per data table row, with a comma after
    ''' every value, so each line ends in a trailing comma. Column index 2 is written as a
    ''' day/month/year date, and all other columns as text. Nothing is written if the dialog is not
    ''' confirmed.
    ''' </summary>
    Private Sub ExportReport()
        Dim i, j As Object
        Dim iMaxCol As Long
        Dim fileStream As System.IO.Stream
        iMaxCol = oDataTable.Columns.Count

        Dim saveFileDialog1 As New System.Windows.Forms.SaveFileDialog

        With saveFileDialog1
            .Filter = "Excel file (*.csv)|*.csv"
            .FilterIndex = 1
            .RestoreDirectory = True
            .InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End With

        Dim cd As New CommonDialog

        ' Any result other than OK, Cancel included, ends the export before a file is created.
        If Not cd.STAShowDialog(saveFileDialog1) = Windows.Forms.DialogResult.OK Then Exit Sub

        ' SaveFileDialog.OpenFile creates the chosen file or truncates an existing one.
        fileStream = saveFileDialog1.OpenFile()

        ' Encoding.UTF8 makes the writer emit a byte order mark at the start of the file.
        Using objWriter As New System.IO.StreamWriter(fileStream, System.Text.Encoding.UTF8)
            Dim str0, str As String
            str0 = ""
            ' Header names are written as they are, without the quoting applied to data values
            ' below.
            For j = 0 To oDataTable.Columns.Count - 1
                With oDataTable.Columns.Item(j)
                    str = .Name
                End With
                str0 = str0 & str & ","
            Next
            objWriter.WriteLine(str0)

            For i = 0 To oDataTable.Rows.Count - 1
                str0 = ""
                For j = 0 To oDataTable.Columns.Count - 1
                    str = ""
                    ' j is an Object loop variable, so this comparison and GetValue(j, i) are
                    ' resolved late-bound at run time.
                    If j = 2 Then
                        str = Format(oDataTable.GetValue(j, i), "dd/MM/yyyy").ToString
                    Else
                        ' Carriage returns and line feeds are stripped so that a value does not split its row
                        ' across lines.
                        str = oDataTable.GetValue(j, i).ToString.Replace(ControlChars.Cr, "").Replace(ControlChars.Lf, "")
                    End If
                    ' A value holding a comma or a quote is quoted, with its quotes doubled.
                    If str.IndexOfAny(New Char() {","c, """"c}) >= 0 Then str = """" & str.Replace("""", """""") & """"
                    ' Example: the values a, b"c and d give the line a,"b""c",d, with the trailing
                    ' comma.
                    str0 = str0 & str & ","
                Next
                objWriter.WriteLine(str0)
            Next
            objWriter.Close()
        End Using

        ' The Using block has already closed the writer and the stream under it, and closing it a
        ' second time has no further effect.
        If Not fileStream Is Nothing Then fileStream.Close()
    End Sub

    ''' <summary>
    ''' Loads the PDF library and unlocks it, then draws the image file onto pages and saves the PDF
    ''' beside the source, with the same name and a .pdf extension. It returns that path, or "" if
    ''' the library is missing or not unlocked. The codes returned into nError are stored but not
    ''' checked.
    ''' </summary>
    Public Function ConvertToPDF(ByVal sFileName As String, ByVal sExt As String) As String
        Dim nHeight As Integer
        Dim nWidth As Integer
        Dim nPageCount As Integer
        Dim i As Integer
        Dim nImageNo As Integer
        Dim nError As Integer

        ' The DLL file name containing 64 is tried first, then the other name, and the first one
        ' found is loaded.
        Dim sPath As String = Application.StartupPath & "\DebenuPDFLibrary64DLL1612.dll"
        Dim oPDF As DebenuPDFLibraryDLL1612.PDFLibrary

        If File.Exists(sPath) Then
            oPDF = New DebenuPDFLibraryDLL1612.PDFLibrary(sPath)
        Else
            sPath = Application.StartupPath & "\DebenuPDFLibraryDLL1612.dll"
            If File.Exists(sPath) Then
                oPDF = New DebenuPDFLibraryDLL1612.PDFLibrary(sPath)
            Else
                oAppSBO.SetStatusBarMessage("Error: QuickPDFDLL not found ")
                Return ""
            End If
        End If

        ' PDF Creation with QuickPDF
        nError = oPDF.UnlockKey("YOUR-QUICKPDF-LICENSE-KEY")
        If oPDF.Unlocked = 0 Then
            oAppSBO.SetStatusBarMessage("Error: QuickPDF not licensed")
            Return ""
        End If

        ' sExt is compared without regard to case and must include the leading dot, as
        ' Path.GetExtension returns it.
        If UCase(sExt) = ".TIF" Or UCase(sExt) = ".TIFF" Then
            nPageCount = oPDF.GetImagePageCount(sFileName)
            ' TIFF pages are counted from 1. A new document already has one page, so NewPage is
            ' called only from the second image page on, giving one PDF page per TIFF page. A
            ' count of 0 draws nothing, but the file is still saved.
            For i = 1 To nPageCount
                If i <> 1 Then
                    oPDF.NewPage()
                End If
                nImageNo = oPDF.AddImageFromFile(sFileName, i)
                nError = oPDF.SelectImage(nImageNo)
                nWidth = oPDF.ImageWidth()
                nHeight = oPDF.ImageHeight()
                ' The page is set to the image's width and height and the image is drawn at that
                ' same size, so each image fills its own page.
                nError = oPDF.SetPageDimensions(nWidth, nHeight)
                nError = oPDF.DrawImage(0, nHeight, nWidth, nHeight)
            Next i
        Else   'other types
            ' Non-TIFF files are added with index 0 and give a single page.
            nImageNo = oPDF.AddImageFromFile(sFileName, 0)
            nWidth = oPDF.ImageWidth()
            nHeight = oPDF.ImageHeight()
            nError = oPDF.SetPageDimensions(nWidth, nHeight)
            nError = oPDF.DrawImage(0, nHeight, nWidth, nHeight)
        End If

        ' Example: C:\tmp\scan.jpg is saved as C:\tmp\scan.pdf, and an existing file of that name
        ' is written over.
        oPDF.SaveToFile(Path.ChangeExtension(sFileName, ".pdf"))

        ConvertToPDF = Path.ChangeExtension(sFileName, ".pdf")
    End Function


    ''' <summary>
    ''' Shows the list of files and logs it, loads and unlocks the PDF library, rebuilds the temp
    ''' folder, copies each file into it under a unique name, converts non-PDF copies, then merges
    ''' everything in list order into merged_file_list.pdf and opens it. Any exception ends the join
    ''' and is reported on the status bar and in the log.
    ''' </summary>
    Public Sub JoinDocs(ByVal aFileName As List(Of String))
        Try
            Dim sPath As String
            Dim oPDF As DebenuPDFLibraryDLL1612.PDFLibrary
            Dim nError As Integer
            Dim sAllFiles As String = String.Join(",", aFileName.ToArray)

            oAppSBO.MessageBox("Try to join selected documents : " & sAllFiles, 1, "Ok", "", "")

            LogInfo(sAllFiles)

            sPath = Application.StartupPath & "\DebenuPDFLibrary64DLL1612.dll"
            If IO.File.Exists(sPath) Then
                oPDF = New DebenuPDFLibraryDLL1612.PDFLibrary(sPath)
            Else
                sPath = Application.StartupPath & "\DebenuPDFLibraryDLL1612.dll"
                If IO.File.Exists(sPath) Then
                    oPDF = New DebenuPDFLibraryDLL1612.PDFLibrary(sPath)
                Else
                    oAppSBO.SetStatusBarMessage("Error: QuickPDFDLL not found ")
                    Exit Sub
                End If
            End If

            nError = oPDF.UnlockKey("YOUR-QUICKPDF-LICENSE-KEY")
            If oPDF.Unlocked = 0 Then
                oAppSBO.SetStatusBarMessage("Error: QuickPDF not licensed")
                Exit Sub
            End If

            ' we delete all the temp files in the folder and copy them there.

            Dim sTempPath As String = oConfigTable.TempFolder("") & "\tempsi"
            ' The previous folder is deleted with its contents, including an earlier merged file.
            ' If a file in it is still open, Directory.Delete throws and the Catch below ends the
            ' join.
            If Directory.Exists(sTempPath) Then
                Directory.Delete(sTempPath, True)
            End If
            Directory.CreateDirectory(sTempPath)

            Dim nResult As Integer
            For Each sCurrentFileName In aFileName
                Dim sNewPath As String
                If Not System.IO.File.Exists(sCurrentFileName) Then
                    oAppSBO.SetStatusBarMessage(sCurrentFileName & " Not Exist.", 5, True)
                End If
                sNewPath = sTempPath & "\" & System.IO.Path.GetFileName(sCurrentFileName)
                Dim sTempFilePath As String = sNewPath
                Dim nSuffix As Integer = 1
                ' The loop moves on while the name is taken, or while a non-PDF name's .pdf twin
                ' exists, since ConvertToPDF writes that twin. Example: after a.jpg has been
                ' copied and converted to a.pdf, a second a.jpg is tried as a.jpg (taken), then
                ' a_1.jpg, which is free, and converts to a_1.pdf.
                While IO.File.Exists(sTempFilePath) OrElse (LCase(Path.GetExtension(sTempFilePath)) <> ".pdf" AndAlso IO.File.Exists(Path.ChangeExtension(sTempFilePath, ".pdf")))
                    ' The suffix is always added to the base name from sNewPath, so later tries
                    ' are a_2, a_3 rather than a_1_2.
                    sTempFilePath = sTempPath & "\" & System.IO.Path.GetFileNameWithoutExtension(sNewPath) & "_" & nSuffix.ToString & System.IO.Path.GetExtension(sNewPath)
                    nSuffix = nSuffix + 1
                End While
                sNewPath = sTempFilePath
                If Not System.IO.File.Exists(sNewPath) Then
                    System.IO.File.Copy(sCurrentFileName, sNewPath)
                End If

                Dim sExt As String
                ' The extension comes from the source name, and it matches the copy's, because the
                ' suffix is placed before the extension.
                sExt = LCase(Path.GetExtension(sCurrentFileName))

                If sExt <> ".pdf" Then
                    sNewPath = ConvertToPDF(sNewPath, sExt)
                End If
                ' Files go into the named list in the order of aFileName, and that order is kept
                ' in the merge.
                nResult = oPDF.AddToFileList("FilesToMerge", sNewPath)
            Next

            nResult = oPDF.MergeFileList("FilesToMerge", sTempPath & "\merged_file_list.pdf")

            Dim startInfo As ProcessStartInfo = New ProcessStartInfo(sTempPath & "\merged_file_list.pdf")
            ' With UseShellExecute the merged PDF is opened by the program associated with .pdf
            ' files.
            startInfo.UseShellExecute = True
            startInfo.CreateNoWindow = True
            Process.Start(startInfo)
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            LogInfo("Error in sub SBOHandler::PrintReport : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a DELETE with the values placed inline as Unicode string literals. DocNumber is
    ''' matched with LIKE, so % or _ in sDocNumber act as wildcards.
    ''' </summary>
    Private Function BuildDeleteQuery(ByVal sDocNumber As String, ByVal sDocTable As String) As String

        Dim sQuery As String = ""

        sQuery = "DELETE FROM [" & m_sTableName & "] WHERE DocNumber LIKE N'" & sDocNumber & "' AND DocTable = N'" & sDocTable & "'"

        Return sQuery
    End Function

    ''' <summary>
    ''' Returns whether a document may be deleted, based on its Signs value. For 1 the user must
    ''' confirm, for 2 deletion is refused, and any other value, or no matching row, allows it. Any
    ''' exception returns False, so that row is left alone.
    ''' </summary>
    Private Function AllowDelete(ByVal sDocNumber As String, ByVal sDocTable As String, ByVal sDocPath As String, ByVal sPath As String) As Boolean
        Dim sQuery As String = ""
        Dim sSql As String
        Dim oSqlConn As SqlClient.SqlConnection = Nothing
        Dim oSqlCmd As SqlClient.SqlCommand = Nothing
        Dim oSqlRd As SqlClient.SqlDataReader = Nothing
        Dim sSign As String

        ' sDocPath is added to the WHERE clause as raw SQL. Callers pass a condition on @Path,
        ' which is the only reason that parameter is set below.
        sSql = "SELECT [Signs] FROM [" & m_sTableName & "] WHERE DocNumber LIKE @DocNumber AND DocTable = @DocTable AND " & sDocPath

        Try
            oSqlConn = New SqlClient.SqlConnection(ConnectionString)
            oSqlConn.Open()

            oSqlCmd = New SqlClient.SqlCommand(sSql, oSqlConn)
            oSqlCmd.Parameters.AddWithValue("@DocNumber", If(sDocNumber, ""))
            oSqlCmd.Parameters.AddWithValue("@DocTable", If(sDocTable, ""))
            oSqlCmd.Parameters.AddWithValue("@Path", If(sPath, ""))
            ' CloseConnection means closing the reader also closes oSqlConn.
            oSqlRd = oSqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
            sSign = ""
            ' Reading stops at the first 1 or 2. Otherwise sSign holds the last row's value, or ""
            ' if there were no rows.
            While oSqlRd.Read()
                sSign = oSqlRd("Signs").ToString
                If sSign = "1" Or sSign = "2" Then
                    Exit While
                End If
            End While
            oSqlRd.Close()

            ' ClearPool drops the pooled connections for this connection string, so the next open
            ' creates a new connection.
            SqlClient.SqlConnection.ClearPool(oSqlConn)

            If sSign = "1" Then
                ' doc is signed , Sure to delete permanently?
                Dim oAns As DialogResult
                oAns = MsgBox.Show("מסמך זה חתום דיגיטלית, האם אתה בטוח שברצונך למחוק אותו", "מחיקת מסמך", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If oAns = System.Windows.Forms.DialogResult.No Then
                    Return False
                End If
            ElseIf sSign = "2" Then
                ' doc is signed , cannot be deleted
                MsgBox.Show("לא ניתן למחוק מסמך חתום דיגיטלית פעמיים", "מחיקת מסמך", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If

            Return True

        Catch ex As Exception
            LogInfo("Error in sub ClientRepForm::AllowDelete: " & ex.Message & vbNewLine & "SQL Query : " & sSql)
            Return False
        Finally
            ' Finally runs on every return path above, the user's No included.
            Cleanup(oSqlRd, oSqlCmd, oSqlConn)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the selected grid rows that AllowDelete accepts. It returns False if no type is
    ''' selected, the user cancels, or the database delete fails, and True otherwise, including when
    ''' nothing was selected or accepted.
    ''' </summary>
    Private Function DeleteSelected() As Boolean
        Dim arrIndx As List(Of Integer)
        Dim oArrList As ArrayList
        Dim bFirst, bSuccess As Boolean
        Dim sStr, sDocType, sPath, sDocNum, sQ As String
        Dim oItem As SAPbouiCOM.Item
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim oSqlConn As SqlClient.SqlConnection = Nothing
        Dim oSqlCmd As SqlClient.SqlCommand = Nothing
        Dim oSqlRd As SqlClient.SqlDataReader = Nothing
        Dim oVal As SAPbouiCOM.ValidValue
        Dim oParams As New List(Of SqlClient.SqlParameter)
        Dim oAccepted As New List(Of Integer)

        oItem = oForm.Items.Item("cmbType")
        oCombo = oItem.Specific
        oVal = oCombo.Selected
        ' With no combo value, the status bar reports it and focus moves to the combo.
        If oVal Is Nothing Then
            oAppSBO.SetStatusBarMessage("Missing Table Name")
            oCombo.Active = True
            Return False
        End If

        If oGrid.Rows.SelectedRows.Count = 0 Then
            Return True
        End If

        sQ = "DELETE FROM [" & m_sTableName & "] WHERE "
        oArrList = New ArrayList
        Dim msg As String
        msg = oLng("del_doc", "Are you sure to delete permanently the next documents?")

        bFirst = True
        For i As Integer = 0 To oGrid.Rows.Count - 1
            If oGrid.Rows.IsSelected(i) Then
                ' Column 5 holds the document number, column 1 the path (trimmed of spaces), and
                ' the type is read from the column named by the localized label, then mapped to a
                ' table name.
                sDocNum = CStr(oDataTable.GetValue(5, i))
                sPath = oDataTable.GetValue(1, i).Trim(" ")
                sDocType = oConfig.DocTypeToTableName(oDataTable.GetValue(oLng("doctype", "Document Type"), i))
                ' bSQL picks the Path cast, NVARCHAR(MAX) or NVARCHAR(255). The same cast is used
                ' in the DELETE below, so the check and the delete match rows the same way.
                If bSQL Then
                    If Not AllowDelete(sDocNum, sDocType, "CAST(Path AS NVARCHAR(MAX)) = @Path", sPath) Then
                        ' doc is sign and you do not allow to delete, hence do not do anything if you didnt allow to delete
                        Continue For
                    End If
                Else
                    If Not AllowDelete(sDocNum, sDocType, "CAST(Path AS NVARCHAR(255)) = @Path", sPath) Then
                        ' doc is sign and you do not allow to delete, hence do not do anything if you didnt allow to delete
                        Continue For
                    End If
                End If

                If bFirst Then
                    bFirst = False
                Else
                    sQ = sQ & " OR "
                End If

                ' nParam is the number of rows accepted so far, so refused rows use no number.
                ' Example: rows 0, 1 and 2 are selected and row 1 is refused. Row 0 gets suffix 0
                ' and row 2 gets suffix 1, joined by OR. AND binds tighter than OR, so each row's
                ' conditions stay together.
                Dim nParam As Integer = oArrList.Count
                If bSQL Then
                    sQ = sQ & " DocTable = @DocTable" & nParam & " AND (DocNumber LIKE @DocNumber" & nParam & " AND CAST(Path AS NVARCHAR(MAX)) = @Path" & nParam & ")"
                Else
                    sQ = sQ & " DocTable = @DocTable" & nParam & " AND (DocNumber LIKE @DocNumber" & nParam & " AND CAST(Path AS NVARCHAR(255)) = @Path" & nParam & ")"
                End If
                oParams.Add(New SqlClient.SqlParameter("@DocTable" & nParam, If(sDocType, "")))
                oParams.Add(New SqlClient.SqlParameter("@DocNumber" & nParam, If(sDocNum, "")))
                oParams.Add(New SqlClient.SqlParameter("@Path" & nParam, If(sPath, "")))
                oArrList.Add(sPath)
                oAccepted.Add(i)
                ' The confirmation text lists each accepted path on its own line.
                msg = msg + "" & vbNewLine & "  - " & sPath
            End If
        Next

        ' bFirst is still True only when no selected row was accepted.
        If bFirst Then
            Return True
        End If
        Dim resDelete As Object
        ' MessageBox returns the number of the button pressed: 1 rows only, 2 rows and files, 3
        ' cancel.
        resDelete = oAppSBO.MessageBox(msg, 3, oLng("rows", "&Rows only"), oLng("rows_fls", "Rows+&Files"), oLng("cancel", "&Cancel"))
        If resDelete = 3 Then
            Return False
        End If

        'Get arrIndx
        arrIndx = New List(Of Integer)
        ' Rows are taken out of the data table before the database delete runs, and they stay out
        ' even if it fails. They are removed from the highest index down, so earlier removals
        ' don't shift later indices. Example: rows 2 and 5 are removed as 5, then 2.
        For i As Integer = 0 To oGrid.Rows.Count - 1
            If oGrid.Rows.IsSelected(i) AndAlso oAccepted.Contains(i) Then
                arrIndx.Add(i)
            End If
        Next
        For i As Integer = arrIndx.Count - 1 To 0 Step -1
            oDataTable.Rows.Remove(arrIndx(i))
        Next

        'Execute commmand on SQL database
        Try
            oSqlConn = New SqlClient.SqlConnection(ConnectionString)
            oSqlConn.Open()
            oSqlCmd = New SqlClient.SqlCommand(sQ, oSqlConn)
            oSqlCmd.Parameters.AddRange(oParams.ToArray())

            oSqlRd = oSqlCmd.ExecuteReader(CommandBehavior.CloseConnection)

            ' For a DELETE run through ExecuteReader, RecordsAffected is the number of rows
            ' deleted. Any count of 1 or more is accepted, even if it is less than the number of
            ' rows chosen.
            If oSqlRd.RecordsAffected < 1 Then
                oAppSBO.SetStatusBarMessage("Error : Failed to remove entry from Database", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                LogInfo("Failed to remove entry from Database : " & sQ)
                oSqlRd.Close()
                SqlClient.SqlConnection.ClearPool(oSqlConn)
                Return False
            End If

            oSqlRd.Close()
            SqlClient.SqlConnection.ClearPool(oSqlConn)
        Catch ex As Exception
            LogInfo("Error in sub ClientRepForm::DeleteSelected Failed to remove entry from Database: " & ex.Message & vbNewLine & "SQL Query : " & sQ)
            Return False
        Finally
            Cleanup(oSqlRd, oSqlCmd, oSqlConn)
        End Try


        ' Button 1 stops after the database delete, and button 2 goes on to delete the files.
        If resDelete = 1 Then
            Return True
        End If
        For Each sDocument As String In oArrList
            Try
                ' A file that can't be deleted is reported and the loop moves on to the next path.
                File.Delete(sDocument)
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Failed to remove file " & sDocument, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                LogInfo("Error in sub ClientRepForm::DeleteSelected Failed to remove file " & sDocument & " : " + ex.Message)
            End Try
        Next

        Return True
    End Function

    ''' <summary>
    ''' Takes an Object so it fits the ParameterizedThreadStart signature. The argument is a
    ''' '|'-separated list of report paths. Each path is trimmed of spaces, empty entries are
    ''' skipped, and the rest are printed in order.
    ''' </summary>
    Private Sub ThreadTask(ByVal sPaths As Object)
        Dim aList() As String
        Dim sList, str As String

        sList = sPaths.ToString

        aList = Split(sList, "|")

        For i As Integer = 0 To aList.Length - 1
            str = aList(i).Trim(" ")
            If str <> "" Then
                ' The lock makes reports print one at a time across threads. oPrintLock must be set
                ' beforehand, because SyncLock on Nothing throws.
                SyncLock Me.oPrintLock
                    oHandler.PrintReport(str, False)
                    ' The 100 ms pause runs while the lock is still held, so it also delays the
                    ' next print on any thread.
                    Thread.Sleep(100)
                End SyncLock
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gets the running mail application, starting it first if needed, then creates a new mail
    ''' item, adds each non-empty path from the '|'-separated list as an attachment and shows it
    ''' without blocking. Errors are logged and the function exits. It declares no return type and
    ''' assigns no value, so it returns Nothing.
    ''' </summary>
    Public Function StartOutlook(ByVal sAttachments As String)
        On Error GoTo Err_Handler

        Dim szExePath As String = ""
        Dim i As Integer
        Dim aList() As String
        Dim objOutlook As Object
        Dim objOutlookMsg As Object

        If IsAppRunning("Outlook.Application") Then
            ' Outlook is running just get reference
            objOutlook = GetObject(, "Outlook.Application")
        Else
            ' open email client
            szExePath = GetAppExePath("outlook.exe")

            'wait for it to load
            Shell(szExePath, vbMinimizedFocus)
            ' DoEvents keeps the form handling messages while this waits, with no time limit,
            ' until the started application can be reached through GetObject.
            While Not IsAppRunning("Outlook.Application")
                Application.DoEvents()
            End While

            'get reference to object
            objOutlook = GetObject(, "Outlook.Application")
        End If

        objOutlookMsg = objOutlook.CreateItem(0) 'olMailItem
        aList = Split(sAttachments, "|")
        For i = 0 To aList.Length - 1
            ' Paths are added exactly as given, without trimming, unlike ThreadTask.
            If aList(i) <> "" Then objOutlookMsg.Attachments.Add(aList(i))
        Next
        ' Display(False) shows the mail window without modal blocking, so the function returns at
        ' once.
        objOutlookMsg.Display(False)

Exit_Handler:
        On Error Resume Next
        objOutlook = Nothing
        Exit Function

Err_Handler:
        LogInfo("The following error has occured" & vbCrLf & vbCrLf & _
              "Error Number: " & Err.Number & vbCrLf & _
              "Error Source: StartOutlook" & vbCrLf & _
              "Error Description: " & Err.Description)
        Resume Exit_Handler
    End Function

    ''' <summary>
    ''' GetObject with an empty path attaches to a running instance. If none is found it raises an
    ''' error, the handler skips the assignment, and the function returns False.
    ''' </summary>
    Function IsAppRunning(ByVal sApp As String) As Boolean
        On Error GoTo Err_Handler

        Dim objApp As Object

        objApp = GetObject(, sApp)
        IsAppRunning = True

Exit_Handler:
        On Error Resume Next
        objApp = Nothing
        Exit Function

Err_Handler:
        Resume Exit_Handler
    End Function

    ''' <summary>
    ''' Reads the executable's path from the App Paths registry key. The trailing backslash makes
    ''' RegRead return the key's default value. On any error it returns Nothing.
    ''' </summary>
    Function GetAppExePath(ByVal sExeName As String) As String
        On Error GoTo Err_Handler

        Dim WshShell As Object
        Dim sKeyValue As String

        WshShell = CreateObject("Wscript.Shell")
        sKeyValue = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & sExeName & "\"
        GetAppExePath = WshShell.RegRead(sKeyValue)

Exit_Handler:
        On Error Resume Next
        WshShell = Nothing
        Exit Function

Err_Handler:
        ' This error number is ignored without logging, and every other error is logged.
        If Err.Number = -2147024894 Then
        Else
            LogInfo("The following error has occured." & vbCrLf & vbCrLf & _
                  "Error Number: " & Err.Number & vbCrLf & _
                  "Error Source: GetAppExePath" & vbCrLf & _
                  "Error Description: " & Err.Description)
        End If

        Resume Exit_Handler
    End Function
End Class
End Namespace
