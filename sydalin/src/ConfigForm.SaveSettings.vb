' Writes each row of the form's data table back to the configured table, with one parameterized
' UPDATE per row keyed on that row's Code value. The bSQL flag chooses between a SQL Server path
' with named parameters and an ODBC path with positional markers and upper-cased names. Both paths
' build the SET list from the same columns, report failures to the status bar and the log, and
' release objects through Cleanup. Afterwards the configuration table rebuilds its local array.
Imports System.Data.SqlClient
Imports System.Data.Odbc

Namespace sydalin
Partial Public Class ConfigForm

    Private Sub FlushToDataSource()


        Dim sFunction As String = ""
        Dim sSQL As String = ""
        Dim i As Integer
        Dim j As Integer = 0

        If bSQL Then
            Dim oConnection As SqlConnection = Nothing
            Dim oCmd As SqlCommand = Nothing
            Dim oReader As SqlDataReader = Nothing

            Try
                sFunction = "Flush user input into data sources"

                oConnection = New SqlConnection(ConnectionString)
                oConnection.Open()
                ' Each row runs its own statement with no transaction, so if a row fails, the rows
                ' before it stay updated and the rows after it are skipped.
                For i = 0 To oDataTable.Rows.Count - 1
                    Dim aSqlParts(3) As String
                    oCmd = oConnection.CreateCommand
                    aSqlParts(0) = "UPDATE [" & sTableName & "] SET "
                    aSqlParts(2) = " WHERE Code=@Code"
                    ' Column 0 is skipped. Every later column becomes an assignment whose value is
                    ' the cell text with spaces trimmed.
                    For j = 1 To oDataTable.Columns.Count - 1 'User field begin with 1
                        Dim oColumn As SAPbouiCOM.DataColumn
                        Dim sFieldContent As String
                        oColumn = oDataTable.Columns.Item(j)
                        sFieldContent = oDataTable.GetValue(j, i).Trim(" ")
                        aSqlParts(0) += oColumn.Name + " = "
                        aSqlParts(0) += "@p" & j & ", "
                        oCmd.Parameters.AddWithValue("@p" & j, sFieldContent)
                    Next
                    oCmd.Parameters.AddWithValue("@Code", oDataTable.GetValue("Code", i))
                    ' Removes the trailing separator. For example, "A = @p1, B = @p2, " becomes "A
                    ' = @p1, B = @p2," and then "A = @p1, B = @p2".
                    aSqlParts(0) = aSqlParts(0).TrimEnd(" ")
                    aSqlParts(0) = aSqlParts(0).TrimEnd(",")
                    sSQL = aSqlParts(0) + aSqlParts(1) + aSqlParts(2)
                    oCmd.CommandText = sSQL
                    oCmd.ExecuteNonQuery()
                Next
                oConnection.Close()
                ' Drops the pooled connections for this connection string, so the next open
                ' creates a fresh connection.
                SqlConnection.ClearPool(oConnection)
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error: " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Call LogInfo("Error in sub ConfigForm::FlushToDataSource: " + sFunction + " : " + ex.Message + vbCrLf + "SQL Query : " + sSQL)
            Finally
                Cleanup(oReader, oCmd, oConnection)
            End Try
        Else
            Dim oConnection As OdbcConnection = Nothing
            Dim oCmd As OdbcCommand = Nothing
            Dim oReader As OdbcDataReader = Nothing

            Try
                sFunction = "Flush user input into data sources"

                oConnection = New OdbcConnection(ConnectionString)
                oConnection.Open()
                ' This assigns to the field itself, so sTableName stays upper-cased after the
                ' call.
                sTableName = sTableName.ToUpper
                For i = 0 To oDataTable.Rows.Count - 1
                    Dim aSqlParts(3) As String
                    oCmd = oConnection.CreateCommand
                    aSqlParts(0) = "UPDATE " & sDBName.ToUpper & "." & sTableName & " SET "
                    aSqlParts(2) = " WHERE CODE = ?"
                    For j = 1 To oDataTable.Columns.Count - 1 'User field begin with 1
                        Dim oColumn As SAPbouiCOM.DataColumn
                        Dim sFieldContent As String
                        oColumn = oDataTable.Columns.Item(j)
                        sFieldContent = oDataTable.GetValue(j, i).Trim(" ")
                        aSqlParts(0) += oColumn.Name.ToUpper + " = "
                        aSqlParts(0) += "?, "
                        ' ODBC binds "?" markers by position, so parameters must be added in the
                        ' same order as the columns, with Code last to match the WHERE marker.
                        oCmd.Parameters.AddWithValue("@p" & j, sFieldContent)
                    Next
                    oCmd.Parameters.AddWithValue("@Code", oDataTable.GetValue("Code", i))
                    aSqlParts(0) = aSqlParts(0).TrimEnd(" ")
                    aSqlParts(0) = aSqlParts(0).TrimEnd(",")
                    sSQL = aSqlParts(0) + aSqlParts(1) + aSqlParts(2)
                    oCmd.CommandText = sSQL
                    oCmd.ExecuteNonQuery()
                Next
                oConnection.Close()
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error: " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Call LogInfo("Error in sub ConfigForm::FlushToDataSource: " + sFunction + " : " + ex.Message + vbCrLf + "SQL Query : " + sSQL)
            Finally
                Cleanup(oReader, oCmd, oConnection)
            End Try
        End If
        ' This runs after either branch, even when an exception was caught.
        oConfigTable.BuildLocalArray()
    End Sub

End Class
End Namespace
