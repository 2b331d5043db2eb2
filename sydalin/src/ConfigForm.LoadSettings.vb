' Reloads the configuration grid's data from the settings table by reading every row and copying
' each column into the same-named column of oDataTable. The bSQL flag picks the provider.
' SqlClient is used with a bracket-quoted table name, and ODBC with a database-qualified,
' upper-cased name; both branches then run the same row-by-row copy. The comma-separated
' FormsHideButtons value of each row is also expanded into one oDTHideButtons row per recognised
' form, paired with that row's user name. The form is frozen while the rows are rebuilt and
' unfrozen at the end, and step_id holds the label of the last step reached so an error report can
' include it.
Imports System.Data.SqlClient
Imports System.Data.Odbc

Namespace sydalin
Partial Public Class ConfigForm


    ''' <summary>
    ''' Both data tables are cleared before filling, so a successful call leaves exactly the rows
    ''' the query returned. If an exception occurs, the rows copied before it stay in place, and the
    ''' error is reported rather than rethrown.
    ''' </summary>
    Public Sub GetDataFromDataSource()
        ' step_id and SQLStr are declared outside both Try blocks so the Catch handlers can
        ' include them in the status bar message and the log.
        Dim step_id As String = ""
        Dim SQLStr As String = ""
        ' Without a grid there is nothing to fill, so the method returns before opening any
        ' connection and before anything is frozen.
        If oGrid Is Nothing Then
            Exit Sub
        End If
        ' bSQL selects the SqlClient path; otherwise the ODBC path below runs the same copy logic
        ' through the ODBC classes.
        If bSQL Then
            ' These start as Nothing before the Try so the Finally can pass them to
            ' Globals.Cleanup even when the constructor or Open throws first.
            Dim oSQLConnection As SqlConnection = Nothing
            Dim oSQLCommand As SqlCommand = Nothing
            Dim oSQLDataReader As SqlDataReader = Nothing

            Try
                oSQLConnection = New SqlConnection(ConnectionString)
                step_id = "Open connection"
                oSQLConnection.Open()

                ' The table name is wrapped in square brackets with each ] inside it doubled, so a
                ' name such as Conf]ig becomes [Conf]]ig] and is still read as one identifier.
                SQLStr = "SELECT * FROM [" & Replace(sTableName, "]", "]]") & "]"

                oSQLCommand = New SqlCommand(SQLStr, oSQLConnection)
                step_id = "Execute SQL Command"
                ' CommandBehavior.CloseConnection ties the connection to the reader, so closing
                ' the reader after the loop also closes the connection.
                oSQLDataReader = oSQLCommand.ExecuteReader(CommandBehavior.CloseConnection)
                Dim i As Long = 1

                ' Freezing keeps the form from redrawing after every cell write while rows are
                ' rebuilt; it is released in the Catch or at the end of the method.
                oForm.Freeze(True)
                ' i starts at zero because both tables are emptied next, so the first Rows.Add
                ' creates index 0 and i equals Rows.Count - 1 throughout each pass of the loop.
                i = 0
                ' Emptying both tables makes a reload replace the previous contents instead of
                ' appending to them.
                oDataTable.Rows.Clear()
                oDTHideButtons.Rows.Clear()
                While oSQLDataReader.Read()
                    oDataTable.Rows.Add()
                    step_id = "Set Code value"
                    oDataTable.Columns.Item("Code").Cells.Item(i).Value = oSQLDataReader.Item("Code")

                    step_id = "Set UserName value"

                    ' AndAlso matters here: the string comparison runs only after the DBNull test
                    ' passes, so a null user name never reaches the <> operator. A null or empty
                    ' name leaves the cell with whatever value the newly added row starts with.
                    If oSQLDataReader.Item("UserName") IsNot DBNull.Value AndAlso oSQLDataReader.Item("UserName") <> "" Then
                        oDataTable.Columns.Item("UserName").Cells.Item(i).Value = oSQLDataReader.Item("UserName")
                    End If
                    step_id = "Set AllowFileName value"
                    ' Plain copies like this store the reader value as it is, so a null column
                    ' arrives in the cell as DBNull.
                    oDataTable.Columns.Item("AllowFileName").Cells.Item(i).Value = oSQLDataReader.Item("AllowFileName")
                    step_id = "Set AllowFolderLink value"
                    oDataTable.Columns.Item("AllowFolderLink").Cells.Item(i).Value = oSQLDataReader.Item("AllowFolderLink")
                    step_id = "Set AllowDeleteFiles value"
                    oDataTable.Columns.Item("AllowDeleteFiles").Cells.Item(i).Value = oSQLDataReader.Item("AllowDeleteFiles")
                    step_id = "Set AllowCheckExist value"
                    oDataTable.Columns.Item("AllowCheckExist").Cells.Item(i).Value = oSQLDataReader.Item("AllowCheckExist")
                    step_id = "Set AllowAddInfo value"
                    oDataTable.Columns.Item("AllowAddInfo").Cells.Item(i).Value = oSQLDataReader.Item("AllowAddInfo")
                    step_id = "Set AllowAddDesc value"
                    oDataTable.Columns.Item("AllowAddDesc").Cells.Item(i).Value = oSQLDataReader.Item("AllowAddDesc")
                    step_id = "Set AllowAutoScan value"
                    oDataTable.Columns.Item("AllowAutoScan").Cells.Item(i).Value = oSQLDataReader.Item("AllowAutoScan")
                    step_id = "Set AllowCheckTrans value"
                    ' AllowCheckTrans is read inside its own Try. If reading it throws for any
                    ' reason, such as the table having no such column, the cell gets Y and
                    ' oConfigTable.AllowCheckTrans is set to Y as well. Loading then goes on with
                    ' the next column instead of abandoning the whole reload.
                    Try
                        oDataTable.Columns.Item("AllowCheckTrans").Cells.Item(i).Value = oSQLDataReader.Item("AllowCheckTrans")
                    Catch ex As Exception
                        oConfigTable.AllowCheckTrans("") = "Y"
                        oDataTable.Columns.Item("AllowCheckTrans").Cells.Item(i).Value = "Y"
                    End Try


                    step_id = "Set ToShare value"
                    oDataTable.Columns.Item("ToShare").Cells.Item(i).Value = oSQLDataReader.Item("ToShare")

                    step_id = "Set PathToXML value"
                    oDataTable.Columns.Item("PathToXML").Cells.Item(i).Value = oSQLDataReader.Item("PathToXML")

                    step_id = "Set PathToSendXML value"
                    oDataTable.Columns.Item("PathToSendXML").Cells.Item(i).Value = oSQLDataReader.Item("PathToSendXML")

                    step_id = "Set IP value"
                    oDataTable.Columns.Item("IP").Cells.Item(i).Value = oSQLDataReader.Item("IP")

                    step_id = "Set Port value"
                    oDataTable.Columns.Item("Port").Cells.Item(i).Value = oSQLDataReader.Item("Port")

                    step_id = "Set Channel value"
                    oDataTable.Columns.Item("Channel").Cells.Item(i).Value = oSQLDataReader.Item("Channel")

                    step_id = "Set SignerPath value"
                    oDataTable.Columns.Item("SignerPath").Cells.Item(i).Value = oSQLDataReader.Item("SignerPath")

                    step_id = "Set FormsHideButtons value"
                    oDataTable.Columns.Item("Timeout").Cells.Item(i).Value = oSQLDataReader.Item("Timeout")

                    step_id = "Set Timeout value"
                    oDataTable.Columns.Item("AutoArrange").Cells.Item(i).Value = oSQLDataReader.Item("AutoArrange")

                    step_id = "Set AutoArrange value"
                    oDataTable.Columns.Item("BaseEntry").Cells.Item(i).Value = oSQLDataReader.Item("BaseEntry")

                    step_id = "Set BaseEntry value"
                    'New temp folder parameter. For situations in which user doesn't want to have stuff in the lan and doesn't have a local case management setup running then can optionally
                    'Specify a temp folder on the local machine.
                    If oSQLDataReader.Item("TmpFldr") Is DBNull.Value Then
                        ' A null TmpFldr becomes an empty string in the cell rather than DBNull.
                        oDataTable.Columns.Item("TmpFldr").Cells.Item(i).Value = ""
                    Else
                        oDataTable.Columns.Item("TmpFldr").Cells.Item(i).Value = oSQLDataReader.Item("TmpFldr")
                    End If

                    step_id = "Set Temp Folder value"
                    'Setting the path to hidden subfolder so user defined files inside it won't be visible.


                    step_id = "Set HiddenPath value"
                    oDataTable.Columns.Item("HiddenPath").Cells.Item(i).Value = oSQLDataReader.Item("HiddenPath")

                    step_id = "Set HideMenu value"
                    oDataTable.Columns.Item("HideMenu").Cells.Item(i).Value = oSQLDataReader.Item("HideMenu")

                    step_id = "Set ShowScanMsg value"
                    oDataTable.Columns.Item("ShowScanMsg").Cells.Item(i).Value = oSQLDataReader.Item("ShowScanMsg")

                    step_id = "Set ShowLinkedDocs value"
                    oDataTable.Columns.Item("ShowLinkedDocs").Cells.Item(i).Value = oSQLDataReader.Item("ShowLinkedDocs")
                    step_id = "Set ShowCopyLinkedDocs value"
                    oDataTable.Columns.Item("ShowCopyLinkedDocs").Cells.Item(i).Value = oSQLDataReader.Item("ShowCopyLinkedDocs")

                    ' ToString turns DBNull into an empty string, so a null FormsHideButtons adds
                    ' no hide-button rows, the same as an empty value.
                    Dim s As String = oSQLDataReader.Item("FormsHideButtons").ToString
                    If s.Length > 0 Then
                        Dim saResult() As String
                        Dim iCount As Long
                        ' Each comma-separated entry is passed to oConfig.FormTypeToName as it
                        ' stands, without trimming, and entries that map to an empty name are
                        ' skipped. For example, a value of two entries where only the first maps
                        ' to a name adds a single row.
                        saResult = Split(s, ",")
                        For iCount = LBound(saResult) To UBound(saResult)
                            Dim sFormName As String = oConfig.FormTypeToName(saResult(iCount))
                            If sFormName <> "" Then
                                ' The row just added is always the last one, so Rows.Count - 1
                                ' addresses it. The user name here is the raw reader value, copied
                                ' even when it is DBNull or empty, unlike the guarded copy into
                                ' oDataTable.
                                oDTHideButtons.Rows.Add()
                                oDTHideButtons.Columns.Item("UserName").Cells.Item(oDTHideButtons.Rows.Count - 1).Value = oSQLDataReader.Item("UserName")
                                oDTHideButtons.Columns.Item("FormName").Cells.Item(oDTHideButtons.Rows.Count - 1).Value = sFormName
                            End If
                        Next
                    End If
                    ' i advances only after every cell of the current row has been written,
                    ' keeping it aligned with the row that Rows.Add created.
                    i = i + 1
                End While
                step_id = "Close SQLDataReader"
                oSQLDataReader.Close()
                ' ClearPool empties the connection pool associated with this connection, so a
                ' later open creates a new physical connection instead of reusing a pooled one.
                SqlConnection.ClearPool(oSQLConnection)

            Catch ex As Exception
                ' The form is unfrozen first so it stays usable while the error shows in the
                ' status bar. The log entry also records step_id and the query text, and the
                ' exception is not passed on.
                oForm.Freeze(False)
                oAppSBO.SetStatusBarMessage("Error in sub GetDataFromDataSource: " & step_id & " : " & ex.Message, 5, True)
                LogInfo("Error in sub ConfigForm::GetDataFromDataSource: " & step_id & " : " & ex.Message & vbCrLf & "SQL Query : " & SQLStr)
            Finally
                ' This runs on success and on failure, and any of the three objects may still be
                ' Nothing here if the failure came before it was created.
                Globals.Cleanup(oSQLDataReader, oSQLCommand, oSQLConnection)
            End Try
        Else
            'Since this setup previously only supported ODBC. It makes the most sense to add support for that by default. Otherwise we have to modify a lot of stuff with no
            'easy way of preventing visual basic from causing problems...
            Dim oODBCConnection As OdbcConnection = Nothing
            Dim oODBCCommand As OdbcCommand = Nothing
            Dim oODBCDataReader As OdbcDataReader = Nothing

            ' The ODBC branch mirrors the SqlClient branch step for step, including the
            ' AllowCheckTrans fallback, the TmpFldr null handling and the FormsHideButtons
            ' expansion, so a change to one branch usually has to be repeated in the other.
            Try
                oODBCConnection = New OdbcConnection(ConnectionString)
                step_id = "Open connection"
                oODBCConnection.Open()

                ' Here the table is qualified by sDBName and both names are upper-cased, with no
                ' quoting or escaping, so each is used as a plain identifier in the ODBC data
                ' source's SQL.
                SQLStr = "SELECT * FROM " & sDBName.ToUpper & "." & sTableName.ToUpper
                oODBCCommand = New OdbcCommand(SQLStr, oODBCConnection)
                step_id = "Execute SQL Command"
                ' The same CloseConnection pairing applies, so closing the reader after the loop
                ' also closes the ODBC connection.
                oODBCDataReader = oODBCCommand.ExecuteReader(CommandBehavior.CloseConnection)
                Dim i As Long = 1

                oForm.Freeze(True)
                i = 0
                oDataTable.Rows.Clear()
                oDTHideButtons.Rows.Clear()
                While oODBCDataReader.Read()
                    oDataTable.Rows.Add()
                    step_id = "Set Code value"
                    oDataTable.Columns.Item("Code").Cells.Item(i).Value = oODBCDataReader.Item("Code")

                    step_id = "Set UserName value"

                    ' This uses the same null-then-empty guard as the SqlClient branch, so an
                    ' absent user name leaves the cell at its initial value.
                    If oODBCDataReader.Item("UserName") IsNot DBNull.Value AndAlso oODBCDataReader.Item("UserName") <> "" Then
                        oDataTable.Columns.Item("UserName").Cells.Item(i).Value = oODBCDataReader.Item("UserName")
                    End If
                    step_id = "Set AllowFileName value"
                    oDataTable.Columns.Item("AllowFileName").Cells.Item(i).Value = oODBCDataReader.Item("AllowFileName")
                    step_id = "Set AllowFolderLink value"
                    oDataTable.Columns.Item("AllowFolderLink").Cells.Item(i).Value = oODBCDataReader.Item("AllowFolderLink")
                    step_id = "Set AllowDeleteFiles value"
                    oDataTable.Columns.Item("AllowDeleteFiles").Cells.Item(i).Value = oODBCDataReader.Item("AllowDeleteFiles")
                    step_id = "Set AllowCheckExist value"
                    oDataTable.Columns.Item("AllowCheckExist").Cells.Item(i).Value = oODBCDataReader.Item("AllowCheckExist")
                    step_id = "Set AllowAddInfo value"
                    oDataTable.Columns.Item("AllowAddInfo").Cells.Item(i).Value = oODBCDataReader.Item("AllowAddInfo")
                    step_id = "Set AllowAddDesc value"
                    oDataTable.Columns.Item("AllowAddDesc").Cells.Item(i).Value = oODBCDataReader.Item("AllowAddDesc")
                    step_id = "Set AllowAutoScan value"
                    oDataTable.Columns.Item("AllowAutoScan").Cells.Item(i).Value = oODBCDataReader.Item("AllowAutoScan")
                    step_id = "Set AllowCheckTrans value"
                    Try
                        ' Any exception while reading this column falls back to Y for both the
                        ' cell and oConfigTable, exactly as in the SqlClient branch.
                        oDataTable.Columns.Item("AllowCheckTrans").Cells.Item(i).Value = oODBCDataReader.Item("AllowCheckTrans")
                    Catch ex As Exception
                        oConfigTable.AllowCheckTrans("") = "Y"
                        oDataTable.Columns.Item("AllowCheckTrans").Cells.Item(i).Value = "Y"
                    End Try


                    step_id = "Set ToShare value"
                    oDataTable.Columns.Item("ToShare").Cells.Item(i).Value = oODBCDataReader.Item("ToShare")

                    step_id = "Set PathToXML value"
                    oDataTable.Columns.Item("PathToXML").Cells.Item(i).Value = oODBCDataReader.Item("PathToXML")

                    step_id = "Set PathToSendXML value"
                    oDataTable.Columns.Item("PathToSendXML").Cells.Item(i).Value = oODBCDataReader.Item("PathToSendXML")

                    step_id = "Set IP value"
                    oDataTable.Columns.Item("IP").Cells.Item(i).Value = oODBCDataReader.Item("IP")

                    step_id = "Set Port value"
                    oDataTable.Columns.Item("Port").Cells.Item(i).Value = oODBCDataReader.Item("Port")

                    step_id = "Set Channel value"
                    oDataTable.Columns.Item("Channel").Cells.Item(i).Value = oODBCDataReader.Item("Channel")

                    step_id = "Set SignerPath value"
                    oDataTable.Columns.Item("SignerPath").Cells.Item(i).Value = oODBCDataReader.Item("SignerPath")

                    step_id = "Set FormsHideButtons value"
                    oDataTable.Columns.Item("Timeout").Cells.Item(i).Value = oODBCDataReader.Item("Timeout")

                    step_id = "Set Timeout value"
                    oDataTable.Columns.Item("AutoArrange").Cells.Item(i).Value = oODBCDataReader.Item("AutoArrange")

                    step_id = "Set AutoArrange value"
                    oDataTable.Columns.Item("BaseEntry").Cells.Item(i).Value = oODBCDataReader.Item("BaseEntry")

                    step_id = "Set BaseEntry value"
                    'New temp folder parameter. For situations in which user doesn't want to have stuff in the lan and doesn't have a local case management setup running then can optionally
                    'Specify a temp folder on the local machine.
                    If oODBCDataReader.Item("TmpFldr") Is DBNull.Value Then
                        oDataTable.Columns.Item("TmpFldr").Cells.Item(i).Value = ""
                    Else
                        oDataTable.Columns.Item("TmpFldr").Cells.Item(i).Value = oODBCDataReader.Item("TmpFldr")
                    End If

                    step_id = "Set Temp Folder value"
                    'Setting the path to hidden subfolder so user defined files inside it won't be visible.


                    step_id = "Set HiddenPath value"
                    oDataTable.Columns.Item("HiddenPath").Cells.Item(i).Value = oODBCDataReader.Item("HiddenPath")

                    step_id = "Set HideMenu value"
                    oDataTable.Columns.Item("HideMenu").Cells.Item(i).Value = oODBCDataReader.Item("HideMenu")

                    step_id = "Set ShowScanMsg value"
                    oDataTable.Columns.Item("ShowScanMsg").Cells.Item(i).Value = oODBCDataReader.Item("ShowScanMsg")

                    step_id = "Set ShowLinkedDocs value"
                    oDataTable.Columns.Item("ShowLinkedDocs").Cells.Item(i).Value = oODBCDataReader.Item("ShowLinkedDocs")

                    step_id = "Set ShowCopyLinkedDocs value"
                    oDataTable.Columns.Item("ShowCopyLinkedDocs").Cells.Item(i).Value = oODBCDataReader.Item("ShowCopyLinkedDocs")

                    Dim s As String = oODBCDataReader.Item("FormsHideButtons").ToString
                    If s.Length > 0 Then
                        Dim saResult() As String
                        Dim iCount As Long
                        saResult = Split(s, ",")
                        For iCount = LBound(saResult) To UBound(saResult)
                            ' Entries map through oConfig.FormTypeToName, and unrecognised ones
                            ' are dropped; the stored user name is the unguarded reader value.
                            Dim sFormName As String = oConfig.FormTypeToName(saResult(iCount))
                            If sFormName <> "" Then
                                oDTHideButtons.Rows.Add()
                                oDTHideButtons.Columns.Item("UserName").Cells.Item(oDTHideButtons.Rows.Count - 1).Value = oODBCDataReader.Item("UserName")
                                oDTHideButtons.Columns.Item("FormName").Cells.Item(oDTHideButtons.Rows.Count - 1).Value = sFormName
                            End If
                        Next
                    End If
                    i = i + 1
                End While
                step_id = "Close SQLDataReader"
                ' Unlike the SqlClient branch, no pool clearing follows the close here.
                oODBCDataReader.Close()

            Catch ex As Exception
                oForm.Freeze(False)
                oAppSBO.SetStatusBarMessage("Error in sub GetDataFromDataSource: " & step_id & " : " & ex.Message, 5, True)
                LogInfo("Error in sub ConfigForm::GetDataFromDataSource: " & step_id & " : " & ex.Message & vbCrLf & "SQL Query : " & SQLStr)
            Finally
                ' As in the SqlClient branch, the reader, command and connection are handed to
                ' Globals.Cleanup whether the load succeeded or failed.
                Globals.Cleanup(oODBCDataReader, oODBCCommand, oODBCConnection)
            End Try

        End If


        ' This point is reached after either branch, whether the load succeeded or its error was
        ' handled, so every call that passed the oGrid check ends with the form unfrozen.
        oForm.Freeze(False)
    End Sub

End Class
End Namespace
