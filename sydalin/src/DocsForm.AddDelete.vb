Imports System.IO

Namespace sydalin
Partial Friend Class DocsForm

#Region "Variables"

    'Boolean variable determine whether we make SQL connection or ODBC connection

    'String variable that use us as SQL Schema in case we use ODBC Connection

    'Main open form

    'The GRID XML Object

#End Region

#Region "Code"

#Region "Add File(s)"
    'Add Documents
    Private Function AddNew() As Boolean
        ' sQuery is declared outside the branches so the outer Catch can log the last statement
        ' that was tried.
        Dim sQuery As String = ""
        Dim arrFileNames() As String
        Dim bStatus As Boolean
        Dim iFilesCount As Long

        ' Any failure below ends in the outer Catch, which shows the message on the status bar and
        ' leaves bStatus False, so the caller does not reload the grid.
        Try
            Dim oInputBox As InputBox
            Dim oUpload As New Windows.Forms.OpenFileDialog
            With oUpload
                .Title = oLng("add_doc", "Add Document")
                .Filter = "Scanned Documents (*.pdf, *.tif, *.tiff)|*.pdf;*.tif;*.tiff|Office Documents (*.doc, *.xls, *.ppt etc.)|*.docx;*.doc;*.xls;*.ppt;*.rtf;*.wri|All files (*.*)|*.*"
                .FilterIndex = 1
                .CheckFileExists = True
                .Multiselect = True
                .InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            End With

            Dim cmnDlg As New CommonDialog

            ' Any result other than OK ends the add with False before the database is touched.
            If cmnDlg.STAShowDialog(oUpload) <> Windows.Forms.DialogResult.OK Then
                Return False
            End If

            ' The draft flag is worked out once and used twice: it selects the FormData lookup,
            ' and later it decides whether the document entry replaces the number.
            Dim bDraft As Boolean = IsDraft(oRelatedForm)
            Dim oFD As FormData = FindDataByConfig(oRelatedForm, bDraft)
            ' Without FormData for the related form there is no table or document number to attach
            ' files to, so the add stops with False.
            If oFD Is Nothing Then
                Return False
            End If

            oInputBox = New InputBox(oAppSBO, oLng)
            ' arrFileNames starts as a one-slot array with the count at -1, and each new file
            ' grows it with ReDim Preserve. If a.pdf and b.pdf are picked and b.pdf is already
            ' recorded, the result is {a.pdf}. If every chosen file is already recorded, the array
            ' keeps its single unset slot.
            ReDim arrFileNames(0)
            iFilesCount = -1

            ' bSQL selects SqlClient, with bracketed names and @ parameters, or ODBC, with quoted
            ' upper-case names and positional ? markers. Both branches filter in the same way.
            If bSQL Then
                Dim dbConn As SqlClient.SqlConnection = Nothing
                Dim dbCmd As SqlClient.SqlCommand = Nothing
                Dim dbReader As SqlClient.SqlDataReader = Nothing
                Try
                    dbConn = New SqlClient.SqlConnection(ConnectionString)
                    dbConn.Open()
                    ' One query runs per chosen file on the same connection. A file is kept only
                    ' when no row already has that path for this document table and number.
                    For Each sValue As String In oUpload.FileNames
                        sQuery = "SELECT * FROM [" & sTableName & "] WHERE Path LIKE @Path AND DocTable LIKE @DocTable AND DocNumber LIKE @DocNumber"

                        LogInfo("DocsForm::AddNew SQL Query : " & sQuery)
                        dbCmd = New SqlClient.SqlCommand(sQuery, dbConn)
                        ' If(value, "") turns a Nothing value into an empty string, so
                        ' AddWithValue always gets a string.
                        dbCmd.Parameters.AddWithValue("@Path", If(sValue, ""))
                        dbCmd.Parameters.AddWithValue("@DocTable", If(oFD.TableName, ""))
                        dbCmd.Parameters.AddWithValue("@DocNumber", If(oFD.DocumentNumber, ""))
                        dbReader = dbCmd.ExecuteReader()
                        If dbReader.Read() = False Then
                            iFilesCount += 1
                            ReDim Preserve arrFileNames(iFilesCount)
                            arrFileNames(iFilesCount) = sValue
                        End If
                        ' The reader is closed on every pass so the next command can run on the
                        ' same open connection.
                        dbReader.Close()
                    Next
                    dbConn.Close()
                    ' ClearPool releases the pooled connections for this connection string. Only
                    ' the SQL branch does this.
                    SqlClient.SqlConnection.ClearPool(dbConn)
                Catch ex As Exception
                    LogInfo("Error in sub DocsForm::AddNew: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
                    ' The inner Catch logs the query and rethrows to the outer Catch. Cleanup in
                    ' Finally runs on both the normal and the failing path.
                    Throw
                Finally
                    Cleanup(dbReader, dbCmd, dbConn)
                End Try
            Else
                Dim dbConn As Odbc.OdbcConnection = Nothing
                Dim dbCmd As Odbc.OdbcCommand = Nothing
                Dim dbReader As Odbc.OdbcDataReader = Nothing
                Try
                    dbConn = New Odbc.OdbcConnection(ConnectionString)
                    dbConn.Open()
                    ' sTableName is upper-cased in place, so the field keeps the upper-case value
                    ' after this call.
                    sTableName = sTableName.ToUpper()
                    For Each sValue As String In oUpload.FileNames
                        ' ODBC parameters bind by position. The three AddWithValue calls must stay
                        ' in the order Path, DocTable, DocNumber to match the ? markers, and the
                        ' names given play no part in binding.
                        sQuery = "SELECT * FROM """ & sSyletorDB.ToUpper() & """.""" & sTableName & """ WHERE Path LIKE ? AND DocTable LIKE ? AND DocNumber LIKE ?"
                        LogInfo("DocsForm AddNew SQL Query : " & sQuery)
                        LogInfo("DocsForm::AddNew SQL Query : " & sQuery)
                        dbCmd = New Odbc.OdbcCommand(sQuery, dbConn)
                        dbCmd.Parameters.AddWithValue("Path", If(sValue, ""))
                        dbCmd.Parameters.AddWithValue("DocTable", If(oFD.TableName, ""))
                        dbCmd.Parameters.AddWithValue("DocNumber", If(oFD.DocumentNumber, ""))
                        dbReader = dbCmd.ExecuteReader()
                        If dbReader.Read() = False Then
                            iFilesCount += 1
                            ReDim Preserve arrFileNames(iFilesCount)
                            arrFileNames(iFilesCount) = sValue
                        End If
                        dbReader.Close()
                    Next
                    dbConn.Close()
                Catch ex As Exception
                    LogInfo("Error in sub DocsForm::AddNew: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
                    Throw
                Finally
                    Cleanup(dbReader, dbCmd, dbConn)
                End Try
            End If

            ' For drafts, the duplicate check above used the document number, but the value passed
            ' to the input box is the document entry.
            If bDraft Then
                oFD.DocumentNumber = oFD.DocumentEntry
            End If

            ' AddNew only opens the input box and then returns True. The rows are written later in
            ' CompleteAddNew, which is passed here as the callback together with the document
            ' number, the table name and the new file names.
            oInputBox.DoModal(AddressOf CompleteAddNew, oFD.DocumentNumber, oFD.TableName, arrFileNames, False)
            bStatus = True
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            LogInfo("DocsForm::AddNew Error : " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
        End Try

        Return bStatus
    End Function

    ''' <summary>
    ''' Receives szDesc and szRems from the input box and runs each statement from BuildAddQuery in
    ''' order over one connection. There is no transaction, so if one statement fails, the
    ''' statements before it stay applied and the rest are skipped.
    ''' </summary>
    Private Sub CompleteAddNew(ByVal szDesc As String, ByVal szRems As String, ByVal szDocNum As String, ByVal szTabName As String, ByVal arrFileNames() As String, Optional ByVal bFolder As Boolean = False)
        ' sStage holds the last step reached, so the outer log line shows where a failure
        ' happened.
        Dim sStage As String = ""
        Dim sQuery As String = ""

        Try
            sStage = "Get DataTable SCANDOCS"
            If bSQL Then
                Dim dbConn As SqlClient.SqlConnection = Nothing
                Dim dbCmd As SqlClient.SqlCommand = Nothing
                Dim dbReader As SqlClient.SqlDataReader = Nothing
                Try
                    dbConn = New SqlClient.SqlConnection(ConnectionString)
                    dbConn.Open()

                    sStage = "Build Add Query"
                    Dim arrQueries As ArrayList = BuildAddQuery(szDocNum, szTabName, szDesc, szRems, arrFileNames, bFolder)
                    For Each sQ As String In arrQueries
                        sStage = "Execute Query"
                        sQuery = sQ
                        LogInfo("CompleteAddNew: SQL Query : " & sQuery)
                        dbCmd = New SqlClient.SqlCommand(sQ, dbConn)
                        ' ExecuteReader runs statements that return no rows here. The reader is
                        ' closed straight away to free the connection for the next statement.
                        dbReader = dbCmd.ExecuteReader()
                        dbReader.Close()
                    Next
                    dbConn.Close()
                    SqlClient.SqlConnection.ClearPool(dbConn)
                Catch ex As Exception
                    LogInfo("Error in sub DocsForm::CompleteAddNew: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
                    ' Rethrowing hands the error to the outer Catch, which reports it on the
                    ' status bar so it does not leave the callback.
                    Throw
                Finally
                    Cleanup(dbReader, dbCmd, dbConn)
                End Try
            Else
                Dim dbConn As Odbc.OdbcConnection = Nothing
                Dim dbCmd As Odbc.OdbcCommand = Nothing
                Dim dbReader As Odbc.OdbcDataReader = Nothing
                Try
                    dbConn = New Odbc.OdbcConnection(ConnectionString)
                    dbConn.Open()

                    sStage = "Build Add Query"
                    Dim arrQueries As ArrayList = BuildAddQuery(szDocNum, szTabName, szDesc, szRems, arrFileNames, bFolder)
                    For Each sQ As String In arrQueries
                        sStage = "Execute Query"
                        sQuery = sQ
                        LogInfo("CompleteAddNew: SQL Query : " & sQuery)
                        dbCmd = New Odbc.OdbcCommand(sQ, dbConn)
                        dbReader = dbCmd.ExecuteReader()
                        dbReader.Close()
                    Next
                    dbConn.Close()
                Catch ex As Exception
                    LogInfo("Error in sub DocsForm::CompleteAddNew: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
                    Throw
                Finally
                    Cleanup(dbReader, dbCmd, dbConn)
                End Try
            End If
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            LogInfo("Error in sub DocsForm::CompleteAddNew: " & sStage & " : " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
        End Try

        ' This call sits outside the Try, so the grid is reloaded after both success and failure
        ' and shows whatever rows were written.
        GetDataFromDataSource("")
    End Sub

#End Region

#Region "Delete"

    ''' <summary>
    ''' Decides from the Signs column whether a row may be deleted. A value of 1 asks the user, 2
    ''' refuses, and anything else allows the delete, including the case where no row matches.
    ''' sDocPath is a ready-made SQL condition on Path built by DeleteSelected, and it is appended
    ''' as is.
    ''' </summary>
    Private Function AllowDelete(ByVal sDocNumber As String, ByVal sDocTable As String, ByVal sDocPath As String) As Boolean
        Dim sSign As String = "" 'Digital signs flag
        Dim sQuery As String = "" 'sql query string

        Dim dbConn As SqlClient.SqlConnection
        Dim dbCmd As SqlClient.SqlCommand

        Try
            If bSQL Then
                dbConn = Nothing
                dbCmd = Nothing
                Dim dbReader As SqlClient.SqlDataReader = Nothing
                Try
                    sQuery = "SELECT [Signs] FROM [" & sTableName & "] WHERE DocNumber LIKE @DocNumber AND DocTable = @DocTable AND " & sDocPath
                    dbConn = New SqlClient.SqlConnection(ConnectionString)
                    dbConn.Open()
                    LogInfo("DocsForm::AllowDelete SQL Query : " & sQuery)
                    dbCmd = New SqlClient.SqlCommand(sQuery, dbConn)
                    dbCmd.Parameters.AddWithValue("@DocNumber", If(sDocNumber, ""))
                    dbCmd.Parameters.AddWithValue("@DocTable", If(sDocTable, ""))
                    ' CloseConnection ties the connection to the reader, so closing the reader
                    ' also closes the connection.
                    dbReader = dbCmd.ExecuteReader(CommandBehavior.CloseConnection)

                    ' The loop stops at the first row signed 1 or 2. Otherwise sSign ends with the
                    ' last row's value. For rows with Signs 0 then 1, sSign is 1 and the loop
                    ' stops at the second row.
                    While dbReader.Read()
                        sSign = dbReader.Item("Signs").ToString()
                        If sSign = "1" Or sSign = "2" Then
                            Exit While
                        End If
                    End While
                    dbReader.Close()
                    SqlClient.SqlConnection.ClearPool(dbConn)
                Catch ex As Exception
                    LogInfo("Error in sub DocsForm::AllowDelete: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
                    Throw
                Finally
                    Cleanup(dbReader, dbCmd, dbConn)
                End Try
            Else
                Dim dbConn2 As Odbc.OdbcConnection = Nothing
                Dim dbCmd2 As Odbc.OdbcCommand = Nothing
                Dim dbReader As Odbc.OdbcDataReader = Nothing
                Try
                    ' The two ? markers bind DOCNUMBER and then DOCTABLE, in the order the
                    ' parameters are added.
                    sQuery = "SELECT ""SIGNS"" FROM """ & sSyletorDB.ToUpper() & """.""" & sTableName.ToUpper() & """ WHERE ""DOCNUMBER"" LIKE ? AND ""DOCTABLE"" = ? AND " & sDocPath
                    dbConn2 = New Odbc.OdbcConnection(ConnectionString)
                    dbConn2.Open()
                    LogInfo("DocsForm::AllowDelete SQL Query : " & sQuery)
                    dbCmd2 = New Odbc.OdbcCommand(sQuery, dbConn2)
                    dbCmd2.Parameters.AddWithValue("DOCNUMBER", If(sDocNumber, ""))
                    dbCmd2.Parameters.AddWithValue("DOCTABLE", If(sDocTable, ""))
                    dbReader = dbCmd2.ExecuteReader(CommandBehavior.CloseConnection)

                    While dbReader.Read()
                        sSign = dbReader.Item("SIGNS").ToString()
                        If sSign = "1" Or sSign = "2" Then
                            Exit While
                        End If
                    End While
                    dbReader.Close()
                Catch ex As Exception
                    LogInfo("Error in sub DocsForm::AllowDelete: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
                    Throw
                Finally
                    Cleanup(dbReader, dbCmd2, dbConn2)
                End Try
            End If

            ' Signed once: the user gets a Yes/No question, and No cancels the delete for this
            ' row.
            If sSign = "1" Then
                If MsgBox.Show("מסמך זה חתום דיגיטלית, האם אתה בטוח שברצונך למחוק אותו", "מחיקת מסמך", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                    Return False
                End If
            ElseIf sSign = "2" Then
                MsgBox.Show("לא ניתן למחוק מסמך חתום דיגיטלית פעמיים", "מחיקת מסמך", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            Return True
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            LogInfo("Error in sub DocsForm::AllowDelete: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
            ' Any failure, including a failed query, is reported and returns False, so the row is
            ' kept.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the selected grid rows from the table and, when Rows+Files is chosen, their files
    ''' from disk. Each row is checked by AllowDelete and deleted with its own statement and
    ''' connection. Files are deleted only after every row has been processed, and only for rows
    ''' whose delete succeeded.
    ''' </summary>
    Private Function DeleteSelected() As Boolean
        Dim sQuery As String = "" 'String contans delete sql query
        Dim arrFiles As ArrayList 'Array List contains files for delete
        Dim bOnlyRows As Boolean

        Dim iRes As Object
        Dim sMsg As String
        Dim i As Integer
        Dim sTab As String
        Dim sFinalPath, sFinalNum As String
        Dim sPath As Object

        Dim dbConn As SqlClient.SqlConnection
        Dim dbCmd As SqlClient.SqlCommand
        Dim dbReader As SqlClient.SqlDataReader
        Try
            ' No selection counts as success, so the caller still reloads the grid.
            If oGrid.Rows.SelectedRows.Count = 0 Then
                Return True
            End If
            sMsg = oLng("del_doc", "Are you sure to delete permanently the next documents?")

            ' The message box returns the 1-based index of the pressed button: 1 for Rows only, 2
            ' for Rows+Files and 3 for Cancel.
            iRes = oAppSBO.MessageBox(sMsg, 3, oLng("rows", "&Rows only"), oLng("rows_fls", "Rows+&Files"), oLng("cancel", "&Cancel"))
            If iRes = 3 Then
                Return False
            End If
            Dim fTblName As Object = oConfig.FormTypeToTableName(oRelatedForm.TypeEx)

            arrFiles = New ArrayList()
            bOnlyRows = True
            For i = 0 To oGrid.Rows.Count - 1
                If oGrid.Rows.IsSelected(i) = False Then
                    Continue For
                End If
                ' When SBOHandler.IsTableA1 returns False, each row's DocTable is mapped through
                ' FormNameToTableName and compared with the form's table. Otherwise the form's
                ' table is used for every row.
                If SBOHandler.IsTableA1(fTblName) = False Then
                    sTab = oDataTable.GetValue("DocTable", i).Trim(" "c)
                    sTab = oConfig.FormNameToTableName(sTab)
                    If sTab <> fTblName Then 'Check if document table not like base form table
                        Dim oRes As DialogResult
                        sMsg = oLng("del_doc2", "The selected document belongs to the linked document. Are you sure you want to delete it?")
                        oRes = oAppSBO.MessageBox(sMsg, 1, oLng("1", "Yes"), oLng("2", "No"), "")
                        ' DialogResult.Cancel has the value 2, the index of the second button, No.
                        ' Answering No skips only this row, and the loop goes on.
                        If oRes = DialogResult.Cancel Then
                            Continue For
                        End If
                    End If
                Else
                    sTab = fTblName
                End If
                sFinalPath = ""
                ' When HiddenPath is "Y", the path comes from the HiddenPath column. That value is
                ' used both to match the row and to delete the file.
                If oConfigTable.HiddenPath("") = "Y" Then
                    sFinalPath = oDataTable.GetValue("HiddenPath", i).Trim(" "c)
                Else
                    sFinalPath = oDataTable.GetValue("Path", i).Trim(" "c)
                End If
                ' Single quotes are doubled so the path can sit inside an N'...' literal, turning
                ' C:\O'Brien.pdf into C:\O''Brien.pdf. sFinalPath keeps the raw value for
                ' File.Delete.
                sPath = sFinalPath.Replace("'", "''")
                sFinalNum = oDataTable.GetValue("DocNumber", i).Trim(" "c)
                ' The path condition is appended to BuildDeleteQuery's statement, so only this
                ' file's row for the document is removed.
                sQuery = BuildDeleteQuery(sFinalNum, sTab)
                If bSQL Then
                    ' The SQL branch casts Path to NVARCHAR(MAX) and the ODBC branch casts it to
                    ' NVARCHAR(255), in both the check and the delete. A row that AllowDelete
                    ' rejects is skipped, and its file is never queued.
                    If AllowDelete(sFinalNum, sTab, "CAST(Path AS NVARCHAR(MAX)) = N'" & sPath & "'") Then
                        arrFiles.Add(sFinalPath)
                        sMsg &= vbNewLine & "  - " & sFinalPath
                        sQuery &= " AND CAST(Path AS NVARCHAR(MAX)) = N'" & sPath & "'"
                    Else
                        Continue For
                    End If
                Else
                    If AllowDelete(sFinalNum, sTab, "CAST(Path AS NVARCHAR(255)) = N'" & sPath & "'") Then
                        arrFiles.Add(sFinalPath)
                        sMsg &= vbNewLine & "  - " & sFinalPath
                        sQuery &= "AND CAST(Path AS NVARCHAR(255)) = N'" & sPath & "'"
                    Else
                        Continue For
                    End If
                End If

                If bSQL Then
                    dbConn = Nothing
                    dbCmd = Nothing
                    dbReader = Nothing
                    Try
                        dbConn = New SqlClient.SqlConnection(ConnectionString)
                        dbConn.Open()
                        dbCmd = New SqlClient.SqlCommand(sQuery, dbConn)
                        LogInfo("DocsForm::DeleteSelected: SQL Query : " & sQuery)
                        dbReader = dbCmd.ExecuteReader(CommandBehavior.CloseConnection)
                        dbReader.Close()
                        SqlClient.SqlConnection.ClearPool(dbConn)
                    Catch ex As Exception
                        LogInfo("Error in sub DocsForm::DeleteSelected: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
                        ' The file was queued before the delete ran. Removing the last entry on
                        ' failure keeps that file on disk while its row remains, and the loop
                        ' moves on to the next row.
                        arrFiles.RemoveAt(arrFiles.Count - 1)
                    Finally
                        Cleanup(dbReader, dbCmd, dbConn)
                    End Try
                Else
                    Dim dbConn2 As Odbc.OdbcConnection = Nothing
                    Dim dbCmd2 As Odbc.OdbcCommand = Nothing
                    Dim dbReader2 As Odbc.OdbcDataReader = Nothing
                    Try
                        dbConn2 = New Odbc.OdbcConnection(ConnectionString)
                        dbConn2.Open()
                        dbCmd2 = New Odbc.OdbcCommand(sQuery, dbConn2)
                        LogInfo("DocsForm::DeleteSelected: SQL Query : " & sQuery)
                        dbReader2 = dbCmd2.ExecuteReader(CommandBehavior.CloseConnection)
                        dbReader2.Close()
                    Catch ex As Exception
                        LogInfo("Error in sub DocsForm::DeleteSelected: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
                        arrFiles.RemoveAt(arrFiles.Count - 1)
                    Finally
                        Cleanup(dbReader2, dbCmd2, dbConn2)
                    End Try
                End If
            Next

            ' With Rows only (button 1), the method ends here after the rows are deleted, and the
            ' files stay on disk.
            If iRes = 1 Then Return True

            ' An exception from File.Delete goes to the outer Catch, which returns False and
            ' leaves the remaining files in place. The table rows are already deleted by then.
            For Each sFile As String In arrFiles
                File.Delete(sFile)
            Next
            Return True
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            LogInfo("Error in sub DocsForm::DeleteSelected: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
            Return False
        End Try
    End Function

#End Region

#End Region
End Class
End Namespace
