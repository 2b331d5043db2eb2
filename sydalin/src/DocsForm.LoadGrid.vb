' Fills the documents grid with rows linked to the document open in the related form, reading them
' through SqlClient or through ODBC depending on bSQL. The related form's type picks a
' configuration row, and FindDataByConfig supplies the document number, entry and table. The form
' title is set before any query runs. Each branch builds the query text, optionally extends it
' with GetBase and GetTarget when the Show box is checked, adds a sort, and copies each reader row
' into oDataTable cell by cell. Sorting state lives in bOrderDesc, which each sorted call flips,
' and sStep records the current stage for the outer error log.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Namespace sydalin
Partial Friend Class DocsForm

#Region "Variables"

#End Region

    ''' <summary>
    ''' Called with a column name to sort by that column; an empty sSortBy gives the default
    ''' newest-first order. Returns silently when a form, configuration row, document data or grid
    ''' is missing.
    ''' </summary>
    Public Sub GetDataFromDataSource(Optional ByVal sSortBy As String = "")

        ' sStep and sSQL are declared outside the Try so the outer handler can log the last stage
        ' reached and whatever query text was built.
        Dim sStep As String = ""
        Dim sSQL As String = ""

        Try

            If oForm Is Nothing Then
                Exit Sub
            End If

            If oRelatedForm Is Nothing Then
                Exit Sub
            End If

            sStep = "oConfig.Form2Data(oRelatedForm.TypeEx)"

            Dim bIsDraft As Boolean = IsDraft(oRelatedForm)

            Dim oConfigRow As DataRow

            ' For form type 385 the configuration row depends on combo item 14: Form2DanaBank gets
            ' True only when its selected value is A. Every other form type is looked up by type
            ' and draft flag.
            If oRelatedForm.TypeEx = "385" Then

                Dim bIsARBankDeposit As Boolean = False

                Dim oItem As SAPbouiCOM.Item = oRelatedForm.Items.Item("14")
                Dim oCombo As SAPbouiCOM.ComboBox = oItem.Specific
                Dim oSelected As SAPbouiCOM.ValidValue = oCombo.Selected

                oConfigRow = oConfig.Form2DanaBank(oSelected.Value = "A")

            Else
                oConfigRow = oConfig.Form2Data(oRelatedForm.TypeEx, bIsDraft)
            End If

            If oConfigRow Is Nothing Then
                Exit Sub
            End If

            Dim sIdItem As String = oConfigRow("IdItem")

            sStep = "FindDataByConfig(oRelatedForm)"
            Dim oFormData As FormData = FindDataByConfig(oRelatedForm, bIsDraft)

            If oFormData Is Nothing Then
                Exit Sub
            End If

            ' The title uses the document number before any draft substitution, giving the
            ' localized "Documents for", a space, the related form's title and then " (1234)". It
            ' is set even when the grid turns out to be missing below.
            sStep = "oForm.Title"
            oForm.Title = oLng(oForm.UniqueID, _
                                              "Documents for") & _
                                              " " & oRelatedForm.Title & _
                                              " (" & oFormData.DocumentNumber & ")"

            If oGrid Is Nothing Then
                Exit Sub
            End If

            sStep = "Fill DataTable"

            ' For drafts the entry replaces the number, so the entry becomes the key matched by
            ' the query.
            If bIsDraft Then
                oFormData.DocumentNumber = oFormData.DocumentEntry
            End If

            If bSQL Then
                Dim oSQLConnection As SqlConnection = Nothing
                Dim oSQLCommand As SqlCommand = Nothing
                Dim oSQLReader As SqlDataReader = Nothing

                Try
                    oSQLConnection = New SqlConnection(ConnectionString)
                    oSQLConnection.Open()

                    sSQL = "SELECT * "
                    ' Single quotes are doubled so the value stays inside the N'...' literal; for
                    ' example A'1 becomes A''1.
                    oFormData.DocumentNumber = oFormData.DocumentNumber.Replace("'", "''")
                    sSQL &= " FROM [" & sTableName & "] WHERE DocNumber LIKE N'" & oFormData.DocumentNumber & "' AND DocTable LIKE N'" & Replace(oFormData.TableName, "'", "''") & "'"

                    Dim oShowHideBox As SAPbouiCOM.CheckBox = oForm.Items.Item("Show").Specific
                    If oShowHideBox.Checked = True Then
                        Dim sBaseDocEntry As String = oFormData.DocumentEntry
                        Dim sBaseTable As String = oFormData.TableName
                        ' When Show is checked, whatever GetBase and GetTarget return for this
                        ' entry and table is appended after the WHERE condition and before ORDER
                        ' BY.
                        sSQL &= GetBase(sBaseDocEntry, sBaseTable, sTableName)
                        sSQL &= GetTarget(sBaseDocEntry, sBaseTable, sTableName)
                    End If

                    ' bOrderDesc is one flag shared by all columns and flips on each sorted call.
                    ' When it is False the sort is ascending and the flag becomes True, so the
                    ' next sorted call is descending, even on a different column.
                    If sSortBy = "" Then
                        sSQL &= " ORDER BY [Date] DESC,[Time] DESC"
                    Else
                        If bOrderDesc = True Then
                            ' Doubling ] keeps the column name inside the bracketed identifier.
                            sSQL &= " ORDER BY [" & sSortBy.Replace("]", "]]") & "] DESC"
                            bOrderDesc = False
                        Else
                            sSQL &= " ORDER BY [" & sSortBy.Replace("]", "]]") & "]"
                            bOrderDesc = True
                        End If
                    End If

                    Write2Log("DocsForm::GetDataFromDataSource Query: " & sSQL)

                    oSQLCommand = New SqlCommand(sSQL, oSQLConnection)
                    ' CloseConnection ties the connection to the reader, so closing the reader
                    ' also closes the connection.
                    oSQLReader = oSQLCommand.ExecuteReader(CommandBehavior.CloseConnection)

                    Dim iRow As Long = 0

                    ' Freezing stops the form from repainting for every cell written. It is
                    ' released after AutoResizeColumns, or in the outer handler.
                    oForm.Freeze(True)
                    oDataTable.Rows.Clear()

                    Do While oSQLReader.Read

                        ' Each reader row adds one grid row, and iRow is that row's zero-based
                        ' index, so it equals the row count minus one while the grid is filling.
                        oDataTable.Rows.Add(1)

                        oDataTable.Columns.Item("Code").Cells.Item(iRow).Value = oSQLReader("Code").ToString()

                        oDataTable.Columns.Item("DocNumber").Cells.Item(iRow).Value = oSQLReader("DocNumber")

                        ' DocTable values for which SBOHandler.IsTableA1 is true are shown as
                        ' stored; other values are passed through oConfig for display.
                        If SBOHandler.IsTableA1(CStr(oSQLReader("DocTable"))) Then
                            oDataTable.Columns.Item("DocTable").Cells.Item(iRow).Value = oSQLReader("DocTable")
                        Else
                            oDataTable.Columns.Item("DocTable").Cells.Item(iRow).Value = oConfig(oSQLReader("DocTable"))
                        End If

                        ' When HiddenPath returns Y, the visible Path column shows a localized
                        ' placeholder, while the HiddenPath column below still receives the real
                        ' path.
                        If oConfigTable.HiddenPath("") = "Y" Then
                            oDataTable.Columns.Item("Path").Cells.Item(iRow).Value = oLng("Hidden", "Hidden Path")
                        Else
                            oDataTable.Columns.Item("Path").Cells.Item(iRow).Value = oSQLReader("Path")
                        End If

                        oDataTable.Columns.Item("Remarks").Cells.Item(iRow).Value = oSQLReader("Remarks")
                        oDataTable.Columns.Item("Description").Cells.Item(iRow).Value = oSQLReader("Description")
                        oDataTable.Columns.Item("Date").Cells.Item(iRow).Value = oSQLReader("Date")
                        ' Format places digit placeholders around a literal colon, so a numeric
                        ' time such as 1405 shows as 14:05 and 930 shows as 9:30.
                        oDataTable.Columns.Item("Time").Cells.Item(iRow).Value = Format(oSQLReader("Time"), "##:##")
                        oDataTable.Columns.Item("Type").Cells.Item(iRow).Value = oSQLReader("Type")
                        oDataTable.Columns.Item("UserName").Cells.Item(iRow).Value = oSQLReader("UserName")
                        oDataTable.Columns.Item("Signs").Cells.Item(iRow).Value = oSQLReader("Signs")
                        oDataTable.Columns.Item("HiddenPath").Cells.Item(iRow).Value = oSQLReader("Path")

                        iRow += 1

                    Loop

                    oSQLReader.Close()

                    ' ClearPool discards pooled connections for this connection string, so the
                    ' next call opens a fresh one.
                    SqlConnection.ClearPool(oSQLConnection)

                Catch ex As Exception

                    ' Errors here are only logged. Control continues to AutoResizeColumns and
                    ' unfreezing, and no status-bar message is shown, unlike in the outer handler.
                    Dim sErr As String = "Error in sub DocsForm::GetDataFromDataSource: " & ex.Message & vbNewLine & "SQL Query : " & sSQL
                    LogInfo(sErr)

                Finally

                    ' Cleanup runs on success and on failure, releasing whichever of the reader,
                    ' command and connection was created.
                    Cleanup(oSQLReader, oSQLCommand, oSQLConnection)

                End Try

            Else
                Dim oODBCConnection As OdbcConnection = Nothing
                Dim oODBCCommand As OdbcCommand = Nothing
                Dim oODBCReader As OdbcDataReader = Nothing

                Try
                    oODBCConnection = New OdbcConnection(ConnectionString)
                    oODBCConnection.Open()

                    ' The upper-cased name is written back to the field, so later calls in both
                    ' branches see it in upper case.
                    sTableName = sTableName.ToUpper

                    ' Schema and table are double-quoted identifiers, which match exactly, so both
                    ' names are upper-cased first.
                    sSQL = "SELECT * FROM """ & sSyletorDB.ToUpper & """.""" & sTableName & """"
                    oFormData.DocumentNumber = oFormData.DocumentNumber.Replace("'", "''")
                    sSQL &= " WHERE DocNumber = N'" & oFormData.DocumentNumber & "' AND DocTable LIKE N'" & Replace(oFormData.TableName, "'", "''") & "'"

                    Dim oShowHideBox As SAPbouiCOM.CheckBox = oForm.Items.Item("Show").Specific
                    If oShowHideBox.Checked = True Then
                        Dim sBaseDocEntry As String = oFormData.DocumentEntry
                        Dim sBaseTable As String = oFormData.TableName
                        sSQL &= GetBase(sBaseDocEntry, sBaseTable, sTableName)
                        sSQL &= GetTarget(sBaseDocEntry, sBaseTable, sTableName)
                    End If

                    If sSortBy = "" Then
                        sSQL &= " ORDER BY Date DESC, Time DESC"
                    Else
                        If bOrderDesc = True Then
                            ' Unlike the SqlClient branch, the sort column is inserted without
                            ' quoting, so it must be a plain column name the database accepts as
                            ' written.
                            sSQL &= " ORDER BY " & sSortBy & " DESC"
                            bOrderDesc = False
                        Else
                            sSQL &= " ORDER BY " & sSortBy
                            bOrderDesc = True
                        End If
                    End If

                    LogInfo("GetDataFromDataSource Query: " & sSQL)

                    oODBCCommand = New OdbcCommand(sSQL, oODBCConnection)
                    oODBCReader = oODBCCommand.ExecuteReader(CommandBehavior.CloseConnection)

                    Dim iRow As Long = 0

                    oDataTable.Rows.Clear()

                    Do While oODBCReader.Read

                        oDataTable.Rows.Add(1)

                        oDataTable.Columns.Item("Code").Cells.Item(iRow).Value = oODBCReader("Code")
                        oDataTable.Columns.Item("DocNumber").Cells.Item(iRow).Value = oODBCReader("DocNumber")
                        ' Every DocTable value here goes through oConfig, with no IsTableA1 check.
                        oDataTable.Columns.Item("DocTable").Cells.Item(iRow).Value = oConfig(oODBCReader("DocTable"))

                        If oConfigTable.HiddenPath("") = "Y" Then
                            oDataTable.Columns.Item("Path").Cells.Item(iRow).Value = oLng("Hidden", "Hidden Path")
                        Else
                            oDataTable.Columns.Item("Path").Cells.Item(iRow).Value = oODBCReader("Path")
                        End If

                        oDataTable.Columns.Item("Remarks").Cells.Item(iRow).Value = oODBCReader("Remarks")
                        oDataTable.Columns.Item("Description").Cells.Item(iRow).Value = oODBCReader("Description")
                        oDataTable.Columns.Item("Date").Cells.Item(iRow).Value = oODBCReader("Date")
                        ' The same numeric formatting as the SqlClient branch applies, turning
                        ' 1405 into 14:05.
                        oDataTable.Columns.Item("Time").Cells.Item(iRow).Value = Format(oODBCReader("Time"), "##:##")
                        oDataTable.Columns.Item("Type").Cells.Item(iRow).Value = oODBCReader("Type")
                        oDataTable.Columns.Item("UserName").Cells.Item(iRow).Value = oODBCReader("UserName")
                        oDataTable.Columns.Item("Signs").Cells.Item(iRow).Value = oODBCReader("Signs")
                        oDataTable.Columns.Item("HiddenPath").Cells.Item(iRow).Value = oODBCReader("Path")

                        iRow += 1
                    Loop

                    oODBCReader.Close()

                Catch ex As Exception

                    Dim sErr As String = "Error in sub DocsForm::GetDataFromDataSource: " & ex.Message & vbNewLine & "SQL Query : " & sSQL
                    LogInfo(sErr)

                Finally

                    ' Unlike the SqlClient branch, the pool is not cleared here; the connection is
                    ' closed by the reader or by Cleanup.
                    Cleanup(oODBCReader, oODBCCommand, oODBCConnection)

                End Try

            End If

            ' Columns are resized after either branch, even when the inner handler logged an
            ' error, so the grid fits whatever rows were loaded.
            oGrid.AutoResizeColumns()

            oForm.Freeze(False)
        Catch ex As Exception
            ' Unfreezing again here keeps the form responsive when a failure happens before the
            ' normal release.
            oForm.Freeze(False)
            ' Only failures outside the inner query blocks reach this point and show a short
            ' status-bar error to the user.
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Dim sErr As String = "Error in sub DocsForm::GetDataFromDataSource: " & sStep & " : " & ex.Message & vbNewLine & "SQL Query : " & sSQL
            LogInfo(sErr)
        End Try

    End Sub

End Class
End Namespace
