' Handles signing, mailing and bookkeeping of the documents attached to the record shown in a
' related form. SignDocs runs either the external signer named in the configuration or the
' SignPDF.exe helper started by SignBySmartSign, and on a zero exit code calls IncreseSigns to
' raise that row's sign count in both the grid and the database table. The query builders produce
' DELETE and INSERT text for either a SQL Server or an ODBC connection, chosen by bSQL, and share
' the sTableName field, which the ODBC branches turn to upper case in place. SendDocs opens an
' Outlook draft carrying the files, and the data-load handler refreshes the grid when the related
' form loads a record.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports SAPbouiCOM

Namespace sydalin
Partial Friend Class DocsForm

#Region "Print Documents"

#End Region

    'changes the signs of the current row in the table document file
    Private Sub IncreseSigns(ByVal nIdx As Integer)
        ' Declared outside the Try so that each handler, including the outer one, can log whatever
        ' query text was built before the failure.
        Dim sQuery = ""
        Try
            ' The grid count is raised before the database is written, and put back if the UPDATE
            ' fails, so the grid matches the table.
            Dim nSignsVal As Integer = Convert.ToInt32(oDataTable.GetValue(10, nIdx))
            oDataTable.SetValue(10, nIdx, nSignsVal + 1)
            ' The new count is read back as text and concatenated into the SET clause, so a row
            ' showing 2 produces "Signs = 3".
            Dim sSigns As String = oDataTable.GetValue(10, nIdx)

            If bSQL Then
                Dim oConnection As SqlConnection = Nothing
                Dim oCommand As SqlCommand = Nothing
                Dim oReader As SqlDataReader = Nothing
                Try

                    oConnection = New SqlConnection(ConnectionString)
                    oConnection.Open()

                    sQuery = "UPDATE [" & sTableName & "]" & " SET " & "Signs" & " = " & sSigns & " WHERE Code=@Code"

                    oCommand = oConnection.CreateCommand()
                    LogInfo("DocsForm::IncreseSigns: SQL Query : " & sQuery)
                    oCommand.CommandText = sQuery
                    ' Code is the row key, and only this value is bound as a parameter.
                    oCommand.Parameters.AddWithValue("@Code", oDataTable.GetValue("Code", nIdx))

                    oCommand.ExecuteNonQuery()
                    oConnection.Close()
                    ' ClearPool empties the connection pool for this connection string, so the
                    ' next call opens a new physical connection.
                    SqlConnection.ClearPool(oConnection)
                Catch exc As Exception
                    oDataTable.SetValue(10, nIdx, nSignsVal)
                    LogInfo("Error in sub DocsForm::IncreseSigns: " & exc.Message & vbCrLf & "SQL Query : " & sQuery)
                Finally
                    Cleanup(oReader, oCommand, oConnection)
                End Try
            Else
                Dim oConnection As Odbc.OdbcConnection = Nothing
                Dim oCommand As Odbc.OdbcCommand = Nothing
                Dim oReader As Odbc.OdbcDataReader = Nothing

                Try
                    oConnection = New Odbc.OdbcConnection(ConnectionString)
                    oConnection.Open()
                    ' The shared field itself is upper-cased, so every later query built by this
                    ' form sees the upper-case name.
                    sTableName = sTableName.ToUpper
                    ' Schema, table and columns are each double-quoted and the columns are
                    ' qualified by the table, e.g. UPDATE "DB"."DOCS" SET "DOCS"."Signs" = 3 WHERE
                    ' "DOCS"."Code"=?.
                    sQuery = "UPDATE " & """" & sSyletorDB.ToUpper & """." & """" & sTableName & """" & " SET " & """" & sTableName & """" & "." & """" & "Signs" & """" & " = " & sSigns & " WHERE " & """" & sTableName & """" & "." & """" & "Code" & """" & "=?"

                    oCommand = oConnection.CreateCommand()
                    LogInfo("DocsForm::IncreseSigns: SQL Query : " & sQuery)
                    oCommand.CommandText = sQuery
                    ' ODBC parameters bind by position to the ? marker, so the order of Add calls
                    ' matters here and the name does not.
                    oCommand.Parameters.AddWithValue("Code", oDataTable.GetValue("Code", nIdx))

                    oCommand.ExecuteNonQuery()
                    oConnection.Close()
                Catch exc As Exception
                    oDataTable.SetValue(10, nIdx, nSignsVal)
                    LogInfo("Error in sub DocsForm::IncreseSigns: " & exc.Message & vbCrLf & "SQL Query : " & sQuery)
                Finally
                    Cleanup(oReader, oCommand, oConnection)
                End Try
            End If
        Catch exc As Exception
            ' Reached only when an error occurs outside the inner handlers, such as reading or
            ' converting the grid cell.
            oAppSBO.SetStatusBarMessage("Error: " & exc.Message, , True)
            LogInfo("Error in sub DocsForm::IncreseSigns: " & exc.Message & vbCrLf & "SQL Query : " & sQuery)
        End Try
    End Sub

#Region "Sign"
    ''' <summary>
    ''' Runs the SignPDF.exe helper on szDocIn and reports success through the exit code; True only
    ''' when the process ends within the configured timeout with exit code 0.
    ''' </summary>
    Private Function SignBySmartSign(ByVal szHost As String, ByVal uPort As UInteger, ByVal szChannel As String, ByVal szDocIn As String, ByVal szDocOut As String) As Boolean
        Dim sCurrentCommand As String = ""
        Try
            Dim sArgs As String = """" + szDocIn + """"
            Dim info As New ProcessStartInfo()
            Dim oAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim SignerPath As String = oAssembly.Location
            ' The helper is looked for in the same folder as the running assembly, not in the
            ' configured signer path.
            SignerPath = IO.Path.Combine(IO.Path.GetDirectoryName(SignerPath), "SignPDF.exe")
            ' sCurrentCommand carries a step label that the Win32Exception handler appends to its
            ' message.
            sCurrentCommand = "Built Signer Path : " & SignerPath
            With info
                .FileName = SignerPath
                ' Only the input path is quoted; host, port and channel are passed as separate
                ' bare arguments in that order.
                .Arguments = sArgs & " " & szHost & " " & uPort.ToString & " " & szChannel
                .UseShellExecute = False
                .RedirectStandardError = False
                .RedirectStandardOutput = False
                .CreateNoWindow = True
            End With

            sCurrentCommand = " ProcessStartInfo"
            Using oProc = System.Diagnostics.Process.Start(info)
            sCurrentCommand = " Process.Start"
            ' WaitForExit takes milliseconds, so the configured timeout is read in that unit; on
            ' expiry the helper is killed and False is returned without a message.
            If Not oProc.WaitForExit(oConfigTable.Timeout("")) Then
                oProc.Kill()
                SignBySmartSign = False
                Exit Function
            End If
            sCurrentCommand = " Process.WaitForExit"

            ' A non-zero exit code is shown in a modal message box, while success only writes to
            ' the status bar.
            If oProc.ExitCode = 0 Then
                oAppSBO.SetStatusBarMessage(szDocIn & " successfully signed.", , False)
                SignBySmartSign = True
            Else
                MsgBox.Show(szDocIn & " signing failed.")
                SignBySmartSign = False
                Exit Function
            End If
            End Using

        Catch ex As Win32Exception
            ' Native error codes other than these two return False with no message.
            If ex.NativeErrorCode = ERROR_FILE_NOT_FOUND Then
                MsgBox.Show("Error in sub DocsForm::SignDocs: " & ex.Message & ". Check the path : " & sCurrentCommand)
            End If
            If ex.NativeErrorCode = ERROR_ACCESS_DENIED Then
                MsgBox.Show("Error in sub DocsForm::SignDocs: " & ex.Message & ". You do not have permission to sign this file. after : " & sCurrentCommand)
            End If
            Return False
        Catch exc As Exception
            MsgBox.Show("Error in sub DocsForm::SBO_Application_FormDataEvent: " & exc.Message)
            Return False
        End Try
        ' Reached after the Using block when the helper exited with code 0.
        Return True

    End Function

    ''' <summary>
    ''' Signs one file for grid row nIdx; nCur and nCnt are used only in the progress text, e.g. "(2
    ''' from 5)".
    ''' </summary>
    Private Function SignDocs(ByVal sDoc As String, ByVal nIdx As Integer, ByVal nCur As Integer, ByVal nCnt As Integer) As Boolean
        Dim sHost As String = oConfigTable.IP("")
        Dim sPort As String = oConfigTable.Port("")
        Dim sChannel As String = oConfigTable.Channel("")
        Dim bRes As Boolean
        Dim sSignerPath As String = oConfigTable.SignerPath("")
        Dim sCurrentCommand As String = ""

        Try
            ' The SmartSign route is taken only when no signer path is configured and a host is,
            ' and it always returns, so the checks below apply to every other case.
            If sSignerPath = "" And sHost <> "" Then
                sCurrentCommand = "SignerPath empty Trying to sign with SmartSign"
                LogInfo(sCurrentCommand)
                ' The port text goes through Int32 and then CUInt, so a non-numeric or negative
                ' port throws into the outer handler and the method returns False.
                bRes = SignBySmartSign(sHost, CUInt(Convert.ToInt32(sPort)), sChannel, sDoc, sDoc)
                If bRes = True Then
                    IncreseSigns(nIdx)
                    oAppSBO.SetStatusBarMessage(sDoc & " successfully signed. (" & nCur.ToString & " from " & nCnt.ToString & ")", , False)
                    Return True
                Else
                    oAppSBO.SetStatusBarMessage(sDoc & " signing failed. (" & nCur.ToString & " from " & nCnt.ToString & ")", , True)
                    Return bRes
                End If

            End If

            ' The extension check ignores case, so a path ending in ".EXE" is accepted.
            If sSignerPath <> "" And Not String.Equals(System.IO.Path.GetExtension(sSignerPath), ".exe", StringComparison.OrdinalIgnoreCase) Then
                ' Returned before any process is started, so the sign count stays unchanged.
                MsgBox.Show("Missing Path to Signer executable application")
                Return False
            End If

            ' An empty document path skips straight to the final Return False.
            If sDoc <> "" Then

                sCurrentCommand = "Trying to sing with DirectSign"
                LogInfo(sCurrentCommand)

                Try
                    Dim sArgs As String = """" + sDoc + """"
                    Dim info As New ProcessStartInfo()

                    With info
                        .FileName = sSignerPath
                        ' Without a host, the signer gets only the quoted file path; with one, the
                        ' port is passed as the raw configured text.
                        If sHost = "" Then
                            .Arguments = sArgs
                        Else
                            .Arguments = sArgs & " " & sHost & " " & sPort & " " & sChannel
                        End If

                    End With

                    ' With both the signer path and the host empty this line is still reached;
                    ' Process.Start then throws, the generic handler reports it, and the method
                    ' ends at the final Return False.
                    Using oProc = System.Diagnostics.Process.Start(info)
                    If Not oProc.WaitForExit(oConfigTable.Timeout("")) Then
                        oProc.Kill()

                        oAppSBO.SetStatusBarMessage(sDoc & " signing failed. (" & nCur.ToString & " from " & nCnt.ToString & ")", , True)
                        Return False
                    End If

                    If oProc.ExitCode = 0 Then
                        ' The sign count is raised only after a zero exit code, so a killed or
                        ' failed signer leaves the row untouched.
                        IncreseSigns(nIdx)
                        oAppSBO.SetStatusBarMessage(sDoc & " successfully signed. (" & nCur.ToString & " from " & nCnt.ToString & ")", , False)
                        Return True
                    Else
                        oAppSBO.SetStatusBarMessage(sDoc & " signing failed. (" & nCur.ToString & " from " & nCnt.ToString & ")", , True)
                        Return False
                    End If
                    End Using

                Catch ex As Win32Exception
                    If ex.NativeErrorCode = ERROR_FILE_NOT_FOUND Then
                        oAppSBO.SetStatusBarMessage("Error: " & ex.Message & ". Check the path.", , True)
                        LogInfo("Error in sub DocsForm::SignDocs: " & ex.Message & ". Check the path.")
                    End If
                    If ex.NativeErrorCode = ERROR_ACCESS_DENIED Then
                        oAppSBO.SetStatusBarMessage("Error: " & ex.Message & ". You do not have permission to print this file.", , True)
                        LogInfo("Error in sub DocsForm::SignDocs: " & ex.Message & ". You do not have permission to print this file.")
                    End If
                    Return False
                Catch exc As Exception
                    oAppSBO.SetStatusBarMessage("Error: " & exc.Message, , True)
                    ' No Return here; control falls through to the final Return False.
                    LogInfo("Error in sub DocsForm::SBO_Application_FormDataEvent: " & exc.Message)
                End Try

            End If

        Catch exc As Exception
            oAppSBO.SetStatusBarMessage("Error: " & exc.Message, , True)
            LogInfo("DocsForm::SignDocs Failed with Error : " + exc.Message + " after " + sCurrentCommand)
            Return False
        End Try

        Return False
    End Function

#End Region

    ''' <summary>
    ''' Opens an unsent Outlook mail with the given files attached; sAttachments is a pipe-separated
    ''' list of paths.
    ''' </summary>
    Public Sub SendDocs(ByVal sAttachments As String)
        Dim oOutlook
        Dim oFolder
        Dim oMail
        Dim sFiles() As String
        Dim nIdx As Integer

        ' Outlook is driven through late-bound COM, so member names are resolved only at run time
        ' and a missing Outlook fails at this call.
        oOutlook = CreateObject("Outlook.Application") 'Late Binding
        oFolder = oOutlook.GetNamespace("MAPI").GetDefaultFolder(4)

        oMail = oOutlook.CreateItem(0)
        With oMail
            .To = ""
            .Subject = ""
            .Body = ""
            .Recipients.ResolveAll()
            ' Empty pieces are skipped, so "a.pdf||b.pdf|" attaches two files.
            sFiles = Split(sAttachments, "|")
            For nIdx = 0 To sFiles.Length - 1 Step 1
                If sFiles(nIdx) <> "" Then
                    .Attachments.Add(sFiles(nIdx))
                End If
            Next
            ' Display(False) shows the draft without blocking, leaving address, subject and
            ' sending to the user.
            .Display(False)
        End With

        oMail = Nothing
        oFolder = Nothing
        oOutlook = Nothing
    End Sub

    ''' <summary>
    ''' Reloads the grid after the related form has loaded a record; before-action events, other
    ''' forms and other event types are ignored.
    ''' </summary>
    Private Sub SBO_Application_FormDataEvent(ByRef BOInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles oAppSBO.FormDataEvent
        If BOInfo.BeforeAction Then Exit Sub
        If oForm Is Nothing Then Exit Sub
        If oRelatedForm Is Nothing Then Exit Sub
        ' Events are matched by form UID, so data loads in any other open form do not trigger a
        ' reload.
        If oRelatedForm.UniqueID <> BOInfo.FormUID Then Exit Sub
        If BOInfo.EventType <> SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD Then Exit Sub
        Try
            GetDataFromDataSource("")
        Catch exc As Exception
            oAppSBO.SetStatusBarMessage("Error: " & exc.Message, , True)
            LogInfo("Error in sub DocsForm::SBO_Application_FormDataEvent: " & exc.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the text that removes every row for one document of one table; single quotes in both
    ''' values are doubled before being embedded.
    ''' </summary>
    Private Function BuildDeleteQuery(ByVal sDocNumber As String, ByVal sDocTable As String) As String
        Dim sQuery As String

        If bSQL Then
            ' DocNumber is compared with LIKE, so a % or _ in the document number acts as a
            ' wildcard.
            sQuery = "DELETE FROM [" & sTableName & "] WHERE DocNumber LIKE N'" & Replace(sDocNumber, "'", "''") & "'" & " AND DocTable = N'" & Replace(sDocTable, "'", "''") & "'"
        Else
            ' Upper-cases the shared table name field in place, as the ODBC update does.
            sTableName = sTableName.ToUpper
            sQuery = "DELETE FROM " & sSyletorDB & "." & sTableName & " WHERE " & """" & sTableName & """.""DOCNUMBER"" LIKE N'" & Replace(sDocNumber, "'", "''") & "' AND " & """" & sTableName & """.""DOCTABLE"" = N'" & Replace(sDocTable, "'", "''") & "'"
        End If

        Return sQuery
    End Function

    ''' <summary>
    ''' Returns one INSERT statement per accepted file, each built as sParts(0) &amp; path &amp;
    ''' sParts(1) &amp; type &amp; sParts(2); in folder mode the names are stored without any file
    ''' checks.
    ''' </summary>
    Private Function BuildAddQuery(ByVal sDocNumber As String, ByVal sDocTable As String, ByVal szDesc As String, ByVal szRems As String, ByRef FileNames() As String, Optional ByVal bFolder As Boolean = False) As ArrayList
        Dim oQueries As New ArrayList
        Dim sAllQueries As String = ""

        Try
            Dim sUserName As String = oAppSBO.Company.UserName
            sUserName = sUserName.Replace("'", "''")
            Dim sParts(2) As String
            ' Hour and minute are joined as HHmm, so 14:05 becomes 1405; the largest value, 2359,
            ' fits in a Short.
            Dim nTime As Short = Short.Parse(DateTime.Now.Hour.ToString("00") & DateTime.Now.Minute.ToString("00"))
            Dim sCopyToShare As String = oConfigTable.CopyToShareFolder("")
            Dim sShareFolder As String = oConfigTable.ShareFolder

            ' With copying enabled and the share folder absent, an empty list is returned before
            ' any file is looked at.
            If sCopyToShare = "Y" AndAlso Not IO.Directory.Exists(sShareFolder) Then
                oAppSBO.SetStatusBarMessage(oLng("misfold", "Share folder is missing"), , True)
                Return oQueries
            End If

            If bSQL Then
                sParts(0) = "INSERT INTO [" & sTableName & "] (DocNumber,DocTable, Path, Description, Remarks, Manual, Date, Time, UserName ,Type, Signs) VALUES (N'" & Replace(sDocNumber, "'", "''") & "', N'" & Replace(sDocTable, "'", "''") & "', N'"
            Else
                sParts(0) = "INSERT INTO """ & sSyletorDB.ToUpper & """.""" & sTableName.ToUpper & """ (DocNumber,DocTable, Path, Description, Remarks, Manual, Date, Time, UserName ,Type, Signs) VALUES (N'" & Replace(sDocNumber, "'", "''") & "', N'" & Replace(sDocTable, "'", "''") & "', N'"
            End If
            ' Rows are marked Manual 'Y' and stamped with today's date as yyyy-MM-dd, the HHmm
            ' time and the SAP user name.
            sParts(1) = "', N'" & Replace(szDesc, "'", "''") & "', N'" & Replace(szRems, "'", "''") & "', N'Y', N'" & DateTime.Now.ToString("yyyy-MM-dd") & "', " & nTime & ", N'" & sUserName & "', N'"
            ' Each new row starts with a sign count of 0.
            sParts(2) = "', N'0')"

            For Each sFile As String In FileNames
                Dim sType As String = ""
                If Not bFolder Then
                    ' A missing file gets a status message and no query, so the list may hold
                    ' fewer entries than FileNames.
                    If Not IO.File.Exists(sFile) Then
                        oAppSBO.SetStatusBarMessage(oLng("misfile", "File is missing"), , True)
                    Else
                        ' The type is the extension without its dot, in upper case, so "scan.pdf"
                        ' gives "PDF".
                        sType = IO.Path.GetExtension(sFile).TrimStart("."c).ToUpper
                        If sCopyToShare = "Y" Then
                            Dim oSrcInfo As New IO.FileInfo(sFile)
                            Dim sDestFile As String = sShareFolder & "\" & IO.Path.GetFileName(sFile)
                            Dim oDestInfo As New IO.FileInfo(sDestFile)
                            ' A name clash in the share folder asks the user to replace, version
                            ' or cancel; with no clash the file is copied directly.
                            If oDestInfo.Exists Then
                                Dim sMsg As String = oLng("MsgExF", "File exists in the destination folder, please select the action")
                                Dim oAnswer As Object = oAppSBO.MessageBox(sMsg, 3, oLng("repfile", "Replace File"), oLng("newver", "New Version"), oLng("cancel", "Cancel"))
                                Select Case oAnswer
                                    ' On cancel nothing is copied and the query stores the source
                                    ' path, not a share path.
                                    Case 3
                                        'Cancel: keep the original file
                                    Case 1
                                        oSrcInfo.CopyTo(sDestFile, True)
                                        sFile = sDestFile
                                    Case 2
                                        ' New versions start with "_1"; if that name is taken the
                                        ' loop drops the underscore and counts on from the last
                                        ' digit, so scan_1.pdf is followed by scan2.pdf, then
                                        ' scan3.pdf.
                                        Dim sNewName As String = IO.Path.GetFileNameWithoutExtension(sFile) & "_1"
                                        sFile = sShareFolder & "\" & sNewName & IO.Path.GetExtension(sFile)
                                        Dim oNewInfo As New IO.FileInfo(sFile)
                                        While oNewInfo.Exists
                                            Dim sLast As String = Right(sNewName, 1)
                                            Dim sIncremented As String = Replace(sNewName, sLast, CStr(CDbl(sLast) + 1), sNewName.Length - 1)
                                            sNewName = Left(sNewName, sNewName.Length - 2) & sIncremented
                                            sFile = sShareFolder & "\" & sNewName & IO.Path.GetExtension(sFile)
                                            oNewInfo = New IO.FileInfo(sFile)
                                        End While
                                        sDestFile = sFile
                                        oSrcInfo.CopyTo(sDestFile, True)
                                        sFile = sDestFile
                                End Select
                            Else
                                oSrcInfo.CopyTo(sDestFile, True)
                                sFile = sDestFile
                            End If
                        End If

                        ' Quotes in the path are doubled only now, after all file operations have
                        ' used the real path.
                        sFile = sFile.Replace("'", "''")
                        oQueries.Add(sParts(0) & sFile & sParts(1) & sType & sParts(2))
                        sAllQueries = sAllQueries & " ; " & sParts(0) & sFile & sParts(1) & sType & sParts(2)
                    End If
                Else
                    ' Folder entries get an empty type and are stored whether or not the path
                    ' exists.
                    sFile = sFile.Replace("'", "''")
                    oQueries.Add(sParts(0) & sFile & sParts(1) & sType & sParts(2))
                    sAllQueries = sAllQueries & " ; " & sParts(0) & sFile & sParts(1) & sType & sParts(2)
                End If
            Next

            Return oQueries
        Catch exc As Exception
            oAppSBO.SetStatusBarMessage("Error: " & exc.Message, , True)
            LogInfo(oLng("errcopy", "Copy a file to a shared folder failed. Error : ") & exc.Message & vbCrLf & "SQL Query : " & sAllQueries)
            ' After an error the statements built so far are still returned, so earlier files may
            ' still be inserted.
            Return oQueries
        End Try
    End Function

    ''' <summary>
    ''' Holds a code and name pair for a new row; GetLastTableData fills both with the same value.
    ''' </summary>
    Structure TableSpecData
        Dim Code As String
        Dim Name As String
    End Structure

    Private Function GetLastTableData(ByVal sDocTable As String) As TableSpecData
        Dim sQuery As String
        ' Codes are left-padded to eight characters so they sort as numbers, e.g. "9" becomes
        ' "00000009" and ranks below "10"; longer codes are compared only by their last eight
        ' characters.
        sQuery = "SELECT TOP (1) Code FROM [@SCANDOCS] ORDER BY RIGHT(N'00000000' + Code, 8) DESC"
        Dim oTable As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("@SCANDOCS")

        oTable.ExecuteQuery(sQuery)

        Dim Last As TableSpecData
        Last.Code = oTable.GetValue("Code", 0).Trim(" ")
        ' An empty result becomes "0", so a caller adding one starts numbering at 1.
        If String.IsNullOrEmpty(Last.Code) Then
            Last.Code = "0"
        End If
        Last.Name = Last.Code

        Return Last
    End Function

    ''' <summary>
    ''' Lets the user pick a folder and opens the input dialog that adds it to the current document;
    ''' returns False when the dialog is cancelled.
    ''' </summary>
    Private Function AddNewFolder() As Boolean

        Dim oDialogFolder As New System.Windows.Forms.FolderBrowserDialog
        With oDialogFolder
            .RootFolder = Environment.SpecialFolder.Desktop
            .SelectedPath = "c:\windows"
            .Description = "Select the source directory"
        End With

        Dim oDialog As CommonDialog = New CommonDialog()

        ' Anything other than OK ends the method before the related form is read.
        If System.Windows.Forms.DialogResult.OK <> oDialog.STAShowFolderBrowserDialog(oDialogFolder) Then
            Return False

        End If

        Dim oRow As FormData = FindDataByConfig(oRelatedForm, False)

        ' When no matching document is found, the method falls through and returns the default
        ' False.
        If oRow Is Nothing Then
        Else

            Dim oIB As InputBox = New InputBox(oAppSBO, oLng)
            ' The chosen folder is passed as a one-item array, and CompleteAddNew is the callback
            ' the dialog invokes when it is done.
            oIB.DoModal(New InputBox.CompleteAddNewDelegate(AddressOf CompleteAddNew), oRow.DocumentNumber, oRow.TableName, {oDialogFolder.SelectedPath}, True)
            Return True
        End If

    End Function

End Class
End Namespace
