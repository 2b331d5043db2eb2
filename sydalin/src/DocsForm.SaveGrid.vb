' Writes edited rows of the form's grid (oDataTable) back to the database table named by
' sTableName, through SqlClient when bSQL is set and through ODBC otherwise. Each grid row becomes
' one UPDATE. Its SET list is built column by column from index 2 onward, and its WHERE clause
' matches the row's Code cell. Cell values are passed as command parameters through AddSqlValue or
' AddOdbcValue, and only the Time value is written into the text as a number. The one-argument
' overload handles a single row index, while the parameterless overload walks every row over one
' open connection. Errors are logged, rethrown to an outer handler and shown on the status bar.
Imports System.Data.SqlClient
Imports System.Data.Odbc


Namespace sydalin
Partial Friend Class DocsForm

    'FlushToDataSource('Assuming column, row and line('grid.DataTable.Rows(pVal.Row)) where updated.
    Private Sub FlushToDataSource(ByVal nRow As Integer, ByVal colname As String)
        ' Writes one grid row, nRow as an index into oDataTable, back to the table row with the
        ' same Code. An error is logged and shown on the status bar.
        Dim sSQL As String = ""
        ' Declared before the Try so the Finally blocks can pass them to Cleanup, and any object
        ' never created before a failure reaches Cleanup as Nothing.
        Dim oSQLReader As SqlDataReader = Nothing
        Dim oSQLCommand As SqlCommand = Nothing
        Dim oSQLConnection As SqlConnection = Nothing

        Dim oODBCReader As OdbcDataReader = Nothing
        Dim oODBCCommand As OdbcCommand = Nothing
        Dim oODBCConnection As OdbcConnection = Nothing

        ' The outer handler catches what the inner blocks rethrow and does not rethrow it, so a
        ' failed update never reaches the caller as an exception.
        Try
            ' bSQL picks the provider, and with it the bracket quoting and named parameters of SQL
            ' Server or the upper-cased quoted names and positional markers of ODBC.
            If bSQL Then
                Try
                    oSQLConnection = New SqlConnection(ConnectionString)
                    oSQLConnection.Open()

                    Dim i As Integer
                    ' Slot 0 holds "UPDATE ... SET" plus the assignments and slot 2 holds the
                    ' WHERE clause. Slot 1 stays Nothing, which VB string concatenation treats as
                    ' empty.
                    Dim sSQLStatment(3) As String
                    ' The command must exist before the text is built, because AddSqlValue
                    ' attaches each value to it as a parameter while the SET list grows.
                    oSQLCommand = oSQLConnection.CreateCommand

                    ' The table name is spliced in as text inside brackets, since an identifier
                    ' cannot be passed as a parameter.
                    sSQLStatment(0) = "UPDATE [" + Me.sTableName + "] SET "

                    Dim sCellValue As String
                    Dim oColumn As SAPbouiCOM.DataColumn
                    Dim sDocTable As String
                    Dim nTime As Int16
                    Dim sTime As String
                    Dim doDocDate As Date


                    ' Columns 0 and 1 are never written. Only columns from index 2 to the last one
                    ' can appear in the SET list.
                    For i = 2 To oDataTable.Columns.Count - 1
                        'Main Loop of table Columns
                        oColumn = oDataTable.Columns.Item(i)
                        If oColumn.Name = colname Then
                        End If
                        ' Only AlphaNumeric columns and the Date-typed column named "Date" add
                        ' assignments; columns of any other type are left out of the UPDATE.
                        If oColumn.Type = SAPbouiCOM.BoFieldsType.ft_AlphaNumeric Then
                            If oColumn.Name = "Time" Then
                                'we should convert time to a number.
                                sTime = Me.oDataTable.GetValue(i, nRow).ToString
                                ' The colons are stripped and the rest is read as a number, so
                                ' "09:05" becomes 905 and "23:59" becomes 2359. An empty cell
                                ' throws FormatException, and anything above 32767, such as
                                ' "12:30:45", throws OverflowException. Either one ends this
                                ' update through the error path.
                                nTime = Int16.Parse(sTime.Replace(":", ""))
                                sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                ' The number is inlined as a literal rather than a parameter, so
                                ' it takes no @p slot.
                                sSQLStatment(0) = sSQLStatment(0) & CType(nTime, String) & ", "
                            ElseIf oColumn.Name = "HiddenPath" Then
                                'Do Nothing

                            ElseIf oColumn.Name = "DocTable" Then
                                sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "

                                ' Only spaces are trimmed, so tabs or other whitespace reach the
                                ' lookup and the database unchanged.
                                sDocTable = CType(Me.oDataTable.GetValue(i, nRow), String).Trim(" ")
                                ' Values that IsTableA1 accepts are kept as they are, and any
                                ' other value is passed through FormNameToTableName first.
                                If (Not (SBOHandler.IsTableA1(sDocTable))) Then
                                    sDocTable = oConfig.FormNameToTableName(sDocTable)
                                End If

                                ' After mapping, any value other than "13", "15", "18", "21" or
                                ' "22" is replaced by "13". For example "17" is written as "13",
                                ' while "21" is written unchanged.
                                If sDocTable <> "15" Then
                                    If sDocTable <> "21" Then
                                        If sDocTable <> "22" Then
                                            If sDocTable <> "13" Then
                                                If sDocTable <> "15" Then
                                                    If sDocTable <> "18" Then
                                                        sDocTable = "13"
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                ' The value that was checked or replaced, not the raw cell, is the
                                ' one bound as the parameter.
                                sSQLStatment(0) = sSQLStatment(0) & AddSqlValue(oSQLCommand, sDocTable) & ", "
                            ElseIf oColumn.Name = "Path" And oConfigTable.HiddenPath = "Y" Then
                                'NewPath
                                sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                ' When the config HiddenPath flag is "Y", the Path column's value
                                ' is taken from the same row's HiddenPath cell, read by name. With
                                ' any other flag, Path falls through to the default branch and
                                ' writes its own cell.
                                sCellValue = CType(oDataTable.GetValue("HiddenPath", nRow), String).Trim(" ")
                                sSQLStatment(0) = sSQLStatment(0) & AddSqlValue(oSQLCommand, sCellValue) & ", "
                            Else
                                'Defauld option for top form;
                                sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                ' Default case: the trimmed cell text is bound as a parameter
                                ' under the column's own name.
                                sCellValue = CType(Me.oDataTable.GetValue(i, nRow), String).Trim(" ")
                                sSQLStatment(0) = sSQLStatment(0) & AddSqlValue(oSQLCommand, sCellValue) & ", "


                            End If

                        Else
                            If oColumn.Type = SAPbouiCOM.BoFieldsType.ft_Date Then
                                ' Date-typed columns with any other name are skipped.
                                If oColumn.Name = "Date" Then

                                    sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                    doDocDate = CType(Me.oDataTable.GetValue(i, nRow), Date)
                                    ' The date goes in as a "yyyy-MM-dd" string parameter, so a
                                    ' day such as 5 March of 2024 is sent as "2024-03-05" and the
                                    ' database converts it.
                                    sSQLStatment(0) = sSQLStatment(0) & AddSqlValue(oSQLCommand, doDocDate.ToString("yyyy-MM-dd")) & ", "

                                End If
                            End If
                        End If
                    Next
                    ' The WHERE clause is built after the loop, so the Code parameter is always
                    ' the last one added to the command.
                    sSQLStatment(2) = " WHERE Code=" + AddSqlValue(oSQLCommand, CType(Me.oDataTable.GetValue("Code", nRow), String))
                    ' Trimming the space before the comma is what removes the trailing ", ". For
                    ' example "Date = @p3, " becomes "Date = @p3," and then "Date = @p3". Trimming
                    ' the comma first would leave both characters in place. If no column adds an
                    ' assignment, the text ends in "SET WHERE Code=...", which the server rejects.
                    sSQLStatment(0) = sSQLStatment(0).TrimEnd(" ")
                    sSQLStatment(0) = sSQLStatment(0).TrimEnd(",")

                    ' The logged text shows parameter names rather than values, apart from the
                    ' inlined Time number.
                    sSQL = sSQLStatment(0) + sSQLStatment(1) + sSQLStatment(2)
                    Globals.LogInfo("DocsForm::FlushToDataSource: SQL Query : " + sSQL)
                    oSQLCommand.CommandText = sSQL

                    ' The affected-row count is not read, so a Code that matches no row updates
                    ' nothing and raises no error.
                    oSQLCommand.ExecuteNonQuery()
                    oSQLConnection.Close()
                    ' ClearPool empties the connection pool tied to this connection string, so the
                    ' next Open creates a fresh physical connection.
                    SqlConnection.ClearPool(oSQLConnection)
                Catch ex As Exception
                    ' Rethrown so that the outer Catch shows the error on the status bar.
                    LogInfo("Error in sub DocsForm::FlushToDataSource: " + ex.Message + vbNewLine + "SQL Query : " + sSQL)
                    Throw
                Finally
                    ' Runs on success and on failure. The connection was already closed on the
                    ' success path before this point.
                    Cleanup(oSQLReader, oSQLCommand, oSQLConnection)
                End Try
            Else
                Try

                    oODBCConnection = New OdbcConnection(ConnectionString)
                    oODBCConnection.Open()

                    Dim i As Integer
                    Dim sSQLStatment(3) As String
                    ' The command is created before the text so that AddOdbcValue can add
                    ' parameters while the SET list is built.
                    oODBCCommand = oODBCConnection.CreateCommand

                    ' Quoted identifiers are upper-cased here, so the schema named by sSyletorDB
                    ' and the table must exist under upper-case names.
                    sSQLStatment(0) = "UPDATE """ + sSyletorDB.ToUpper + """.""" + Me.sTableName.ToUpper + """ SET "

                    Dim sCellValue As String
                    Dim oColumn As SAPbouiCOM.DataColumn
                    Dim sFormName As String
                    Dim nTime As Int16
                    Dim sTime As String
                    Dim doDocDate As Date


                    ' Same column walk as the SQL Server branch, starting at index 2.
                    For i = 2 To oDataTable.Columns.Count - 1
                        'Main Loop of table Columns
                        oColumn = oDataTable.Columns.Item(i)
                        If oColumn.Type = SAPbouiCOM.BoFieldsType.ft_AlphaNumeric Then
                            If oColumn.Name = "Time" Then
                                'we should convert time to a number.
                                sTime = Me.oDataTable.GetValue(i, nRow).ToString
                                ' Same time conversion as above: "14:30" becomes 1430, and an
                                ' empty or too-large value throws.
                                nTime = Int16.Parse(sTime.Replace(":", ""))
                                sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                sSQLStatment(0) = sSQLStatment(0) & CType(nTime, String) & ", "
                            ElseIf oColumn.Name = "HiddenPath" Then
                                'Do Nothing
                                Continue For

                            ElseIf oColumn.Name = "DocTable" Then
                                ' In the ODBC branch every DocTable value goes through
                                ' FormNameToTableName. There is no IsTableA1 check here and no
                                ' fallback to "13".
                                sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                sFormName = CType(Me.oDataTable.GetValue(i, nRow), String).Trim(" ")
                                sFormName = oConfig.FormNameToTableName(sFormName)
                                sSQLStatment(0) = sSQLStatment(0) & AddOdbcValue(oODBCCommand, sFormName) & ", "
                            ElseIf oColumn.Name = "Path" And oConfigTable.HiddenPath = "Y" Then
                                'NewPath
                                sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                ' HiddenPath supplies the Path value here too, under the same
                                ' config flag as the SQL Server branch.
                                sCellValue = CType(oDataTable.GetValue("HiddenPath", nRow), String).Trim(" ")
                                sSQLStatment(0) = sSQLStatment(0) & AddOdbcValue(oODBCCommand, sCellValue) & ", "
                            Else
                                'Defauld option for top form;
                                sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                sCellValue = CType(Me.oDataTable.GetValue(i, nRow), String).Trim(" ")
                                sSQLStatment(0) = sSQLStatment(0) & AddOdbcValue(oODBCCommand, sCellValue) & ", "


                            End If

                        Else
                            If oColumn.Type = SAPbouiCOM.BoFieldsType.ft_Date Then
                                If oColumn.Name = "Date" Then

                                    sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                    doDocDate = CType(Me.oDataTable.GetValue(i, nRow), Date)
                                    ' Bound as a "yyyy-MM-dd" string, as in the SQL Server branch.
                                    sSQLStatment(0) = sSQLStatment(0) & AddOdbcValue(oODBCCommand, doDocDate.ToString("yyyy-MM-dd")) & ", "

                                End If
                            End If
                        End If
                    Next
                    ' ODBC parameters bind by position to the "?" markers. Code is added last and
                    ' its marker is also last in the text, so the order of AddOdbcValue calls must
                    ' match the order of the markers.
                    sSQLStatment(2) = " WHERE Code=" + AddOdbcValue(oODBCCommand, CType(Me.oDataTable.GetValue("Code", nRow), String))
                    sSQLStatment(0) = sSQLStatment(0).TrimEnd(" ")
                    ' Removes the trailing ", " in the same two steps as the SQL Server branch.
                    sSQLStatment(0) = sSQLStatment(0).TrimEnd(",")

                    sSQL = sSQLStatment(0) + sSQLStatment(1) + sSQLStatment(2)
                    Globals.LogInfo("FlushToDataSource Query: " & sSQL)
                    oODBCCommand.CommandText = sSQL

                    ' As in the SQL Server branch, a Code that matches no row goes unnoticed.
                    oODBCCommand.ExecuteNonQuery()
                    oODBCConnection.Close()
                Catch ex As Exception
                    ' The inner and outer handlers both log, so one failure produces two log
                    ' entries with the same query text.
                    LogInfo("Error in sub DocsForm::FlushToDataSource: " + ex.Message + vbNewLine + "SQL Query : " + sSQL)
                    Throw
                Finally
                    ' Cleanup receives the ODBC objects, with the reader always Nothing.
                    Cleanup(oODBCReader, oODBCCommand, oODBCConnection)
                End Try
            End If
        Catch ex As Exception
            ' The message is shown only briefly (bmt_Short), and the method then returns normally.
            oAppSBO.SetStatusBarMessage("Error: " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short)
            LogInfo("Error in sub DocsForm::FlushToDataSource: " + ex.Message + vbNewLine + "SQL Query : " + sSQL)
        End Try
    End Sub

    ''' <summary>
    ''' Writes every grid row over one connection, one UPDATE per row. An exception ends the loop:
    ''' earlier rows stay written, later rows are skipped, and the error is logged and shown on the
    ''' status bar.
    ''' </summary>
    Private Sub FlushToDataSource()
        Dim sSQL As String = ""
        Dim oSQLReader As SqlDataReader = Nothing
        Dim oSQLCommand As SqlCommand = Nothing
        Dim oSQLConnection As SqlConnection = Nothing

        Dim oODBCReader As OdbcDataReader = Nothing
        Dim oODBCCommand As OdbcCommand = Nothing
        Dim oODBCConnection As OdbcConnection = Nothing

        Try
            If bSQL Then
                Try
                    oSQLConnection = New SqlConnection(ConnectionString)
                    oSQLConnection.Open()
                    Dim i, j As Integer
                    Dim sSQLStatment(3) As String
                    ' Zero rows means the loop never runs: the connection opens and closes and no
                    ' statement is sent.
                    For j = 0 To oDataTable.Rows.Count - 1
                        ' A new command for each row makes the parameter numbering restart at @p0,
                        ' so parameters from earlier rows do not pile up on one command.
                        oSQLCommand = oSQLConnection.CreateCommand
                        ' Slot 0 is reset for each row and slot 2 is overwritten later, so no text
                        ' carries over between rows.
                        sSQLStatment(0) = "UPDATE [" + Me.sTableName + "] SET "
                        Dim sCellValue As String
                        Dim oColumn As SAPbouiCOM.DataColumn
                        Dim sDocTable As String
                        Dim nTime As Int16
                        Dim sTime As String
                        Dim doDocDate As Date

                        ' For each row, the same column rules apply as in the one-row overload,
                        ' starting at column index 2.
                        For i = 2 To oDataTable.Columns.Count - 1
                            oColumn = oDataTable.Columns.Item(i)
                            If oColumn.Type = SAPbouiCOM.BoFieldsType.ft_AlphaNumeric Then
                                If oColumn.Name = "Time" Then
                                    'we should convert time to a number.
                                    sTime = Me.oDataTable.GetValue(i, j).ToString
                                    ' An unparsable time in any row throws here and stops the loop
                                    ' at that row.
                                    nTime = Int16.Parse(sTime.Replace(":", ""))
                                    sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                    sSQLStatment(0) = sSQLStatment(0) & CType(nTime, String) & ", "
                                ElseIf oColumn.Name = "HiddenPath" Then
                                    'Do Nothing
                                    Continue For

                                ElseIf oColumn.Name = "DocTable" Then
                                    sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                    sDocTable = CType(Me.oDataTable.GetValue(i, j), String).Trim(" ")
                                    ' The IsTableA1 check and FormNameToTableName mapping are the
                                    ' same as in the one-row overload, but there is no replacement
                                    ' by "13" here.
                                    If Not SBOHandler.IsTableA1(sDocTable) Then sDocTable = oConfig.FormNameToTableName(sDocTable)
                                    sSQLStatment(0) = sSQLStatment(0) & AddSqlValue(oSQLCommand, sDocTable) & ", "
                                ElseIf oColumn.Name = "Path" And oConfigTable.HiddenPath = "Y" Then
                                    'NewPath
                                    sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                    ' The HiddenPath cell of row j feeds the Path value when the
                                    ' config flag is "Y".
                                    sCellValue = CType(oDataTable.GetValue("HiddenPath", j), String).Trim(" ")
                                    sSQLStatment(0) = sSQLStatment(0) & AddSqlValue(oSQLCommand, sCellValue) & ", "
                                Else
                                    'Defauld option for top form;
                                    sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                    sCellValue = CType(Me.oDataTable.GetValue(i, j), String).Trim(" ")
                                    sSQLStatment(0) = sSQLStatment(0) & AddSqlValue(oSQLCommand, sCellValue) & ", "


                                End If

                            Else
                                If oColumn.Type = SAPbouiCOM.BoFieldsType.ft_Date Then
                                    If oColumn.Name = "Date" Then

                                        sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                        doDocDate = CType(Me.oDataTable.GetValue(i, j), Date)
                                        sSQLStatment(0) = sSQLStatment(0) & AddSqlValue(oSQLCommand, doDocDate.ToString("yyyy-MM-dd")) & ", "

                                    End If
                                End If
                            End If
                        Next
                        ' The Code parameter is added last for each row.
                        sSQLStatment(2) = " WHERE Code=" + AddSqlValue(oSQLCommand, CType(Me.oDataTable.GetValue("Code", j), String))
                        sSQLStatment(0) = sSQLStatment(0).TrimEnd(" ")
                        sSQLStatment(0) = sSQLStatment(0).TrimEnd(",")

                        sSQL = sSQLStatment(0) + sSQLStatment(1) + sSQLStatment(2)
                        Globals.LogInfo("DocsForm::FlushToDataSource: SQL Query : " + sSQL)
                        oSQLCommand.CommandText = sSQL

                        ' Each row's statement runs on the shared open connection as soon as its
                        ' text is complete.
                        oSQLCommand.ExecuteNonQuery()
                    Next
                    ' The connection is closed and its pool cleared once, after the last row.
                    oSQLConnection.Close()
                    SqlConnection.ClearPool(oSQLConnection)
                Catch ex As Exception
                    LogInfo("Error in sub DocsForm::FlushToDataSource: " + ex.Message + vbNewLine + "SQL Query : " + sSQL)
                    Throw
                Finally
                    ' Only the last row's command is still referenced by this point, so that is
                    ' the one Cleanup receives.
                    Cleanup(oSQLReader, oSQLCommand, oSQLConnection)
                End Try
            Else
                Try

                    oODBCConnection = New OdbcConnection(ConnectionString)
                    oODBCConnection.Open()
                    Dim j As Integer
                    ' Each row's statement gets a fresh command from the same connection, so the
                    ' "?" parameter order starts over every row.
                    For j = 0 To oDataTable.Rows.Count - 1

                        Dim i As Integer
                        Dim sSQLStatment(3) As String
                        ' A new command for each row keeps each UPDATE's positional parameters
                        ' separate from those of the previous row.
                        oODBCCommand = oODBCConnection.CreateCommand

                        sSQLStatment(0) = "UPDATE """ + sSyletorDB.ToUpper + """.""" + Me.sTableName.ToUpper + """ SET "

                        Dim sCellValue As String
                        Dim oColumn As SAPbouiCOM.DataColumn
                        Dim nTime As Int16
                        Dim sTime As String
                        Dim doDocDate As Date


                        For i = 2 To oDataTable.Columns.Count - 1
                            'Main Loop of table Columns
                            oColumn = oDataTable.Columns.Item(i)
                            If oColumn.Type = SAPbouiCOM.BoFieldsType.ft_AlphaNumeric Then
                                If oColumn.Name = "Time" Then
                                    'we should convert time to a number.
                                    sTime = Me.oDataTable.GetValue(i, j).ToString
                                    nTime = Int16.Parse(sTime.Replace(":", ""))
                                    sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                    sSQLStatment(0) = sSQLStatment(0) & CType(nTime, String) & ", "
                                ElseIf oColumn.Name = "HiddenPath" Then
                                    'Do Nothing
                                    Continue For

                                ElseIf oColumn.Name = "DocTable" Then
                                    sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                    sCellValue = CType(Me.oDataTable.GetValue(i, j), String).Trim(" ")
                                    ' Every DocTable value is mapped through FormNameToTableName
                                    ' with no IsTableA1 check, as in the one-row ODBC branch.
                                    sSQLStatment(0) = sSQLStatment(0) & AddOdbcValue(oODBCCommand, oConfig.FormNameToTableName(sCellValue)) & ", "
                                ElseIf oColumn.Name = "Path" And oConfigTable.HiddenPath = "Y" Then
                                    'NewPath
                                    sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                    sCellValue = CType(oDataTable.GetValue("HiddenPath", j), String).Trim(" ")
                                    sSQLStatment(0) = sSQLStatment(0) & AddOdbcValue(oODBCCommand, sCellValue) & ", "
                                Else
                                    'Defauld option for top form;
                                    sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                    sCellValue = CType(Me.oDataTable.GetValue(i, j), String).Trim(" ")
                                    sSQLStatment(0) = sSQLStatment(0) & AddOdbcValue(oODBCCommand, sCellValue) & ", "


                                End If

                            Else
                                If oColumn.Type = SAPbouiCOM.BoFieldsType.ft_Date Then
                                    If oColumn.Name = "Date" Then

                                        sSQLStatment(0) = sSQLStatment(0) & oColumn.Name & " = "
                                        doDocDate = CType(Me.oDataTable.GetValue(i, j), Date)
                                        sSQLStatment(0) = sSQLStatment(0) & AddOdbcValue(oODBCCommand, doDocDate.ToString("yyyy-MM-dd")) & ", "

                                    End If
                                End If
                            End If
                        Next
                        ' Added after every SET parameter, matching the final "?" in the text.
                        sSQLStatment(2) = " WHERE Code=" + AddOdbcValue(oODBCCommand, CType(Me.oDataTable.GetValue("Code", j), String))
                        sSQLStatment(0) = sSQLStatment(0).TrimEnd(" ")
                        sSQLStatment(0) = sSQLStatment(0).TrimEnd(",")

                        sSQL = sSQLStatment(0) + sSQLStatment(1) + sSQLStatment(2)
                        Globals.LogInfo("FlushToDataSource Query: " & sSQL)
                        oODBCCommand.CommandText = sSQL

                        ' A failure here leaves earlier rows updated, and the loop goes no
                        ' further.
                        oODBCCommand.ExecuteNonQuery()
                    Next
                    ' On the success path this closes the connection, and Cleanup then runs in the
                    ' Finally block either way.
                    oODBCConnection.Close()
                Catch ex As Exception
                    LogInfo("Error in sub DocsForm::FlushToDataSource: " + ex.Message + vbNewLine + "SQL Query : " + sSQL)
                    Throw
                Finally
                    Cleanup(oODBCReader, oODBCCommand, oODBCConnection)
                End Try
            End If
        Catch ex As Exception
            ' Same brief status-bar message and log entry as the one-row overload, with sSQL
            ' holding the last statement that was built.
            oAppSBO.SetStatusBarMessage("Error: " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short)
            LogInfo("Error in sub DocsForm::FlushToDataSource: " + ex.Message + vbNewLine + "SQL Query : " + sSQL)
        End Try
    End Sub

    Private Shared Function AddSqlValue(ByVal oCommand As SqlCommand, ByVal sValue As String) As String
        Dim sName As String = "@p" & oCommand.Parameters.Count.ToString()
        ' A Nothing value is stored as DBNull.Value, so the column is set to NULL.
        oCommand.Parameters.AddWithValue(sName, If(CObj(sValue), DBNull.Value))
        Return sName
    End Function

    Private Shared Function AddOdbcValue(ByVal oCommand As OdbcCommand, ByVal sValue As String) As String
        ' A Nothing value is bound as DBNull.Value here too, so the column becomes NULL.
        oCommand.Parameters.AddWithValue("@p" & oCommand.Parameters.Count.ToString(), If(CObj(sValue), DBNull.Value))
        Return "?"
    End Function

#Region "Variables and Properties"
#End Region

End Class
End Namespace
