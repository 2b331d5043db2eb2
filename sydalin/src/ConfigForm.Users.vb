' Fills a grid combo column with the company's user codes and moves per-user path settings between
' the form's data table and a comma-separated file. AddItemsToCombo reads USER_CODE from OUSR
' through SqlClient or, when bSQL is false, through ODBC. ImportUsersFromFile writes the two path
' columns of oDataTable from each file line. It adds rows for users not yet listed through
' oConfigTable, then round-trips the table with FlushToDataSource and GetDataFromDataSource.
' ExportUsersToFile writes the same three columns in the layout the import reads.
Imports System.IO
Namespace sydalin
Partial Public Class ConfigForm

#Region "Declarations"

#End Region

    ''' <summary>
    ''' Puts "default" first, then one entry per user code. Each Add has its own empty Catch, so a
    ''' value the column rejects is skipped and the remaining rows are still added.
    ''' </summary>
    Private Sub AddItemsToCombo(ByVal oColumn As SAPbouiCOM.ComboBoxColumn)
        Dim SQLString As String = ""

        Try
            oColumn.ValidValues.Add("default", "default")
        Catch ex As Exception

        End Try

        ' Both branches run the same single-column query. They differ only in connection classes
        ' and in the ODBC branch qualifying the table with a schema.
        If bSQL = True Then
            Dim oConnection As SqlClient.SqlConnection = Nothing
            Dim oCommand As SqlClient.SqlCommand = Nothing
            Dim oDataReader As SqlClient.SqlDataReader = Nothing
            Try
                oConnection = New SqlClient.SqlConnection(SAPConnectionString)
                oConnection.Open()
                SQLString = "SELECT USER_CODE FROM OUSR"
                oCommand = New SqlClient.SqlCommand(SQLString, oConnection)
                oDataReader = Nothing
                ' CloseConnection makes closing the reader also close the connection. The Finally
                ' block still runs Cleanup after the Exit Sub inside Try, on success and on error
                ' alike.
                oDataReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)
                While oDataReader.Read
                    Try
                        oColumn.ValidValues.Add(oDataReader("USER_CODE"), oDataReader("USER_CODE"))
                    Catch ex As Exception
                    End Try
                End While
                oDataReader.Close()
                ' Only the SqlClient branch clears the pool for this connection string after
                ' reading.
                SqlClient.SqlConnection.ClearPool(oConnection)
                Exit Sub
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error in sub AddItemsToCombo:  :" + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub ConfigForm::AddItemsToCombo:  " + ex.Message + vbCrLf + "SQL Query : " + SQLString)
            Finally
                Cleanup(oDataReader, oCommand, oConnection)
            End Try
        Else
            Dim oConnection As Odbc.OdbcConnection = Nothing
            Dim oCommand As Odbc.OdbcCommand = Nothing
            Dim oDataReader As Odbc.OdbcDataReader = Nothing
            Try
                oConnection = New Odbc.OdbcConnection(SAPConnectionString)
                oConnection.Open()
                ' The company database name is uppercased and used as the schema prefix, e.g. a
                ' database named "sbodemo" gives "SELECT USER_CODE FROM SBODEMO.OUSR".
                SQLString = "SELECT USER_CODE FROM " + oAppSBO.Company.DatabaseName.ToUpper + ".OUSR"
                oCommand = New Odbc.OdbcCommand(SQLString, oConnection)
                oDataReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)
                While oDataReader.Read
                    Try
                        oColumn.ValidValues.Add(oDataReader("USER_CODE"), oDataReader("USER_CODE"))
                    Catch ex As Exception
                    End Try
                End While
                oDataReader.Close()
                Exit Sub
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error in sub AddItemsToCombo:  :" + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub ConfigForm::AddItemsToCombo:  " + ex.Message + vbCrLf + "SQL Query : " + SQLString)
            Finally
                Cleanup(oDataReader, oCommand, oConnection)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Each non-empty line is read as user name, first path and second path. Extra fields are
    ''' ignored, and lines with fewer than three fields are skipped silently.
    ''' </summary>
    Public Sub ImportUsersFromFile()

        Dim myStream As Stream = Nothing
        Dim strPath As String = ""

        Dim fd As OpenFileDialog = New OpenFileDialog
        With fd
            .Title = "Users list file"
            .Filter = "Excel file (*.csv)|*.csv"
            .FilterIndex = 1
            .CheckFileExists = True
            .Multiselect = False
            .InitialDirectory = Application.StartupPath
        End With
        Dim Dlg As New CommonDialog
        ' If the dialog is cancelled, the method returns before any data is read or changed.
        If Dlg.STAShowDialog(fd) <> Windows.Forms.DialogResult.OK Then Exit Sub

        Dim oProgressBar As SAPbouiCOM.ProgressBar = Nothing
        Try
            ' The bar is created with a maximum of 50 and set to 0. It is stopped after the loop,
            ' or in the Catch if the import fails.
            oProgressBar = oAppSBO.StatusBar.CreateProgressBar("Loading Data", 50, True)
            oProgressBar.Value = 0

            myStream = fd.OpenFile
            Using myReader As StreamReader = New StreamReader(myStream, System.Text.Encoding.UTF8)
                Dim line As String = ""
                Dim lineIn As String = ""
                line = myReader.ReadLine
                ' i is a 16-bit counter reused by both row loops, so those loops only work for row
                ' indexes up to 32767.
                Dim i As Int16 = 0
                While line IsNot Nothing
                    lineIn = line
                    If lineIn Is Nothing Then Exit While
                    If lineIn.Length = 0 Then
                        line = myReader.ReadLine
                        Continue While
                    End If

                    Dim bFound As Boolean = False
                    ' This is a plain Split with no quote handling, so a path containing a comma
                    ' moves the later fields along.
                    Dim aFields() As String = Split(lineIn, ",")
                    If aFields.Length < 3 Then
                        line = myReader.ReadLine
                        Continue While
                    End If
                    ' Every row whose UserName equals the trimmed first field is updated, not just
                    ' the first match. The paths are stored untrimmed: "john , C:\out ,C:\in"
                    ' matches user "john" and stores " C:\out " and "C:\in".
                    For i = 0 To oDataTable.Rows.Count - 1
                        If oDataTable.GetValue("UserName", i) = aFields(0).Trim Then
                            oDataTable.SetValue("PathToSendXML", i, aFields(1))
                            oDataTable.SetValue("PathToXML", i, aFields(2))
                            bFound = True
                        End If
                    Next
                    If bFound = False Then
                        ' A name missing from the grid is only added if IsUserExists confirms it.
                        ' Otherwise a status-bar message names the user and the line is skipped.
                        If IsUserExists(aFields(0).Trim) = False Then
                            oAppSBO.SetStatusBarMessage("משתמש בשם " + aFields(0) + "  אינו קיים במערכת", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            line = myReader.ReadLine
                            Continue While
                        Else
                            ' The new setting is flushed and the table is reloaded so the user's
                            ' row exists in oDataTable before the second loop writes the paths
                            ' into it.
                            oConfigTable.AddSetting("", "", aFields(0).Trim, True)
                            FlushToDataSource()
                            GetDataFromDataSource()
                            For i = 0 To oDataTable.Rows.Count - 1
                                If oDataTable.GetValue("UserName", i) = aFields(0).Trim Then
                                    oDataTable.SetValue("PathToSendXML", i, aFields(1))
                                    oDataTable.SetValue("PathToXML", i, aFields(2))
                                End If
                            Next
                        End If

                    End If
                    line = myReader.ReadLine
                End While
                myReader.Close()
            End Using
            ' This final flush saves the path edits made in oDataTable, and the reload refreshes
            ' the form from the data source.
            FlushToDataSource()
            GetDataFromDataSource()
            If myStream IsNot Nothing Then myStream.Close()
            Try
                If Not IsNothing(oProgressBar) Then
                    oProgressBar.Stop()
                    oProgressBar = Nothing
                End If
            Catch
            End Try
        Catch ex As Exception
            ' On any import error the progress bar is stopped so it does not stay on the status
            ' bar. The error is shown on the status bar and logged.
            If Not IsNothing(oProgressBar) Then
                oProgressBar.Stop()
                oProgressBar = Nothing
            End If
            oAppSBO.SetStatusBarMessage("Error in sub ImportUsersFromFile:  :" + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LogInfo("Error in sub ConfigForm::ImportUsersFromFile:  " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one UTF-8 line per table row with no header, in the same field order
    ''' ImportUsersFromFile expects, so an exported file can be read back in.
    ''' </summary>
    Public Sub ExportUsersToFile()
        Dim myStream As Stream
        Dim rowscount As Long = oDataTable.Columns.Count
        Dim fd As SaveFileDialog = New SaveFileDialog
        With fd
            .Title = "Users list file"
            .Filter = "Excel file (*.csv)|*.csv"
            .FilterIndex = 1
            .RestoreDirectory = True
            .InitialDirectory = Application.StartupPath
        End With
        Dim Dlg As New CommonDialog
        If Dlg.STAShowDialog(fd) <> Windows.Forms.DialogResult.OK Then Exit Sub
        myStream = fd.OpenFile
        Using myWriter As StreamWriter = New StreamWriter(myStream, System.Text.Encoding.UTF8)
            Dim line As String = ""

            For i = 0 To oDataTable.Rows.Count - 1
                line = ""
                ' Values are joined with commas as they are and not quoted, e.g. user "john" with
                ' paths "C:\out" and "C:\in" gives "john,C:\out,C:\in".
                line = line + oDataTable.GetValue("UserName", i) + "," + oDataTable.GetValue("PathToSendXML", i) + "," + oDataTable.GetValue("PathToXML", i)
                myWriter.WriteLine(line)
            Next
            myWriter.Close()
        End Using
        If myStream IsNot Nothing Then myStream.Close()

    End Sub

End Class
End Namespace
