Imports System.Data.Odbc

Namespace sydalin
Partial Friend Class ClientRepForm

    ''' <summary>
    ''' Lists attachment rows for two business tables, ODLN and ORDR. It builds one SELECT for each,
    ''' joins them with UNION ALL and loads the result into oDataTable for oGrid. Both halves apply
    ''' the same client, sAddStr, extension and status filters, and sDocStatus "0" means no status
    ''' filter.
    ''' </summary>
    Private Sub FillHanaTableFor2(ByVal sAddStr As String, ByVal aClientCode() As String, ByVal sDocStatus As String, Optional ByVal sFltr As String = "")

        Dim sQuery As String = ""
        Dim odbcConn As OdbcConnection = Nothing
        Dim odbcCommand As OdbcCommand = Nothing
        Dim odbcDataReader As OdbcDataReader = Nothing

        Try

            ' The uppercased company database name is the schema prefix for both business tables.
            Dim oSAPDbName As String = oAppSBO.Company.DatabaseName.ToUpper()

            Dim sCardName As String = "CardName"
            Dim sCardCode As String = "CardCode"
            Dim sDocDate As String = "DocDate"
            Dim sDocNum As String = "DocNum"
            Dim sFrom As String


            Dim sOrderCmd As String = ""

            ' Sorting works as in FillHanaTable, but with unquoted default column names and no
            ' Hebrew captions. The first fill sorts by CardCode ascending. The mapped column name
            ' is stored back in m_sSortBy, where the final ORDER BY looks it up.
            If m_sSortBy = "" Then
                m_sSortBy = sCardCode
                m_sOrderBy = "ASC"
                sOrderCmd = m_sSortBy & " " & m_sOrderBy
            Else
                Select Case m_sSortBy
                    Case oLng("Path", "Path")
                        m_sSortBy = "Path"
                    Case oLng("Date", "Date")
                        m_sSortBy = sDocDate
                    Case oLng("Description", "Description")
                        m_sSortBy = "Description"
                    Case oLng("Remarks", "Remarks")
                        m_sSortBy = "Remarks"
                    Case oLng("docnum", "Document Number")
                        m_sSortBy = sDocNum
                    Case oLng("client", "Client Number")
                        m_sSortBy = sCardCode
                    Case oLng("clname", "Client Name")
                        m_sSortBy = sCardName
                    Case Else
                        m_sSortBy = sCardCode
                End Select
                ' Any key other than DocNum gets DocNum as a tie-breaker. For example, Client Name
                ' descending gives "CardName DESC,DocNum DESC".
                If m_sSortBy = sDocNum Then
                    sOrderCmd = m_sSortBy & " " & m_sOrderBy
                Else
                    sOrderCmd = m_sSortBy & " " & m_sOrderBy & "," & sDocNum & " " & m_sOrderBy
                End If
            End If
            Dim oChk As SAPbouiCOM.CheckBox = oForm.Items.Item("Check3").Specific

            Dim sTable As String = "ODLN"

            ' Only the right-join form uses sFrom. When sAddStr is given, a subquery aliased sap
            ' narrows the business table first, so the right join keeps only documents that pass
            ' it. sAddStr is still appended after the WHERE as well.
            sFrom = oSAPDbName & "." & sTable & " as sap "

            If sAddStr <> "" Then
                sFrom = "(SELECT * FROM " & oSAPDbName & "." & sTable & "  WHERE " & sAddStr & ") as sap "
            End If

            ' With Check3 checked, every document is kept, and IFNULL turns the attachment fields
            ' of documents with no attachment row into empty strings.
            If oChk.Checked = True Then
                sQuery = "SELECT CAST(row_number() over (ORDER BY " & sOrderCmd & ") AS nvarchar(10)) ""#"", " _
                            & "IFNULL(Path ,N'') """ & oLng("Path", "Path") & """, " _
                            & sDocDate & " """ & oLng("Date", "Date") & """, " _
                            & "IFNULL(Description,N'') """ & oLng("Description", "Description") & """, " _
                            & "IFNULL(Remarks,N'') """ & oLng("Remarks", "Remarks") & """ , " _
                            & sDocNum & " """ & oLng("docnum", "Document Number") & """, N'" & oConfig(sTable) & "' """ & oLng("doctype", "Document Type") & """ , " _
                            & sCardCode & " """ & oLng("client", "Client Number") & """, " _
                            & sCardName & " """ & oLng("clname", "Client Name") & """ " _
                            & " FROM " & m_sSyletorDB & "." & m_sTableName & " Right Join " & sFrom & "ON DocNumber LIKE " & oConfig.TableNameToItemName(sTable) _
                            & " AND DocTable LIKE N'" & sTable & "' "
            Else

                ' Without Check3, the comma join and its WHERE keep only documents with a matching
                ' attachment row.
                sQuery = "SELECT CAST(row_number() over (ORDER BY " & sOrderCmd & ") AS nvarchar(10)) ""#"", " _
                           & "Path """ & oLng("Path", "Path") & """, " _
                           & sDocDate & " """ & oLng("Date", "Date") & """, " _
                           & "Description """ & oLng("Description", "Description") & """, " _
                           & "Remarks """ & oLng("Remarks", "Remarks") & """, " _
                           & oConfig.TableNameToItemName(sTable) & " """ & oLng("docnum", "Document Number") & """, N'" & oConfig(sTable) & "' """ & oLng("doctype", "Document Type") & """, " _
                           & sCardCode & " """ & oLng("client", "Client Number") & """, " _
                           & sCardName & " """ & oLng("clname", "Client Name") & """ " _
                           & " FROM " & m_sSyletorDB & "." & m_sTableName & ", " & oSAPDbName & "." & sTable _
                           & " WHERE DocNumber LIKE " & oConfig.TableNameToItemName(sTable) & " And DocTable LIKE N'" & sTable & "'"

            End If

            Dim oChk2 As SAPbouiCOM.CheckBox
            oChk2 = oForm.Items.Item("Check2").Specific
            ' The right-join query starts its WHERE here, so the conditions added below do not land
            ' in the join's ON clause.
            If oChk.Checked Then
                sQuery = sQuery & " WHERE 1 = 1"
            End If
            ' Here the client list depends only on Check2 being unchecked, not on whether it is
            ' enabled. Each code becomes CardCode LIKE N'code' with quotes doubled, and the codes
            ' are joined by OR inside one pair of parentheses.
            If Not oChk2.Checked Then
                sQuery = sQuery & " AND ("
                Dim i As Int64
                For i = 0 To aClientCode.Length - 1
                    Dim sClient As String = aClientCode(i)
                    sClient = sClient.Replace("'", "''")
                    sQuery = sQuery & sCardCode & " LIKE N'" & sClient & "'"
                    If i < aClientCode.Length - 1 Then
                        sQuery = sQuery & " OR "
                    Else
                        sQuery = sQuery & ")"
                    End If
                Next
            End If

            If sAddStr <> "" Then
                sQuery = sQuery & " AND " & sAddStr
            End If


            Dim strWhereClause As String = ""

            'check for name filter
            If sFltr.Length > 0 Then

                ' The extension filter works as in FillHanaTable: "*.pdf;*.doc" becomes
                ' (UPPER(Path) LIKE '%.PDF' OR UPPER(Path) LIKE '%.DOC').
                Dim oFltrRows As String() = sFltr.Split(New [Char]() {";"c, ","c, "."c, "*"c}, System.StringSplitOptions.RemoveEmptyEntries)
                Dim bFirstLine As Boolean = True
                For Each oRow As String In oFltrRows

                    If bFirstLine = True Then
                        strWhereClause = strWhereClause & " UPPER(Path) LIKE '%." & oRow.ToUpper.Replace("'", "''") & "'"
                        bFirstLine = False
                    Else
                        strWhereClause = strWhereClause & " OR UPPER(Path) LIKE '%." & oRow.ToUpper.Replace("'", "''") & "'"
                    End If
                Next
            End If

            If strWhereClause.Length > 0 Then
                sQuery = sQuery & " AND (" & strWhereClause & ")"
            End If
            'end

            If sDocStatus <> "0" Then
                ' This first half always compares DocStatus, with quotes doubled.
                sQuery = sQuery & " AND ""DocStatus"" like '" & Replace(sDocStatus, "'", "''") & "'"
            End If

            ' UNION ALL needs the second SELECT to give the same nine columns in the same order,
            ' and it keeps duplicate rows. row_number() is computed within each SELECT, so the "#"
            ' numbering starts again at 1 for the ORDR rows.
            sQuery = sQuery & " UNION ALL "

            ' The ORDR half repeats the same steps, reusing sOrderCmd, oChk and oChk2 and
            ' rebuilding sFrom for the new table.
            sTable = "ORDR"
            sFrom = oSAPDbName & "." & sTable & " as sap "

            If sAddStr <> "" Then
                sFrom = "(SELECT * FROM " & oSAPDbName & "." & sTable & "  WHERE " & sAddStr & ") as sap "
            End If

            If oChk.Checked = True Then
                sQuery = sQuery & "SELECT CAST(row_number() over (ORDER BY " & sOrderCmd & ") AS nvarchar(10)) ""#"", " _
                            & "IFNULL(Path ,N'') """ & oLng("Path", "Path") & """, " _
                            & sDocDate & " """ & oLng("Date", "Date") & """, " _
                            & "IFNULL(Description,N'') """ & oLng("Description", "Description") & """, " _
                            & "IFNULL(Remarks,N'') """ & oLng("Remarks", "Remarks") & """, " _
                            & sDocNum & " """ & oLng("docnum", "Document Number") & """, N'" & oConfig(sTable) & "' """ & oLng("doctype", "Document Type") & """, " _
                            & sCardCode & " """ & oLng("client", "Client Number") & """, " _
                            & sCardName & " """ & oLng("clname", "Client Name") & """ " _
                            & " FROM " & m_sSyletorDB & "." & m_sTableName & " Right Join " & sFrom & "ON DocNumber LIKE " & oConfig.TableNameToItemName(sTable) _
                            & " AND DocTable LIKE N'" & sTable & "' "
            Else
                sQuery = sQuery & "SELECT CAST(row_number() over (ORDER BY " & sOrderCmd & ") AS nvarchar(10)) ""#"", " _
                          & "Path """ & oLng("Path", "Path") & """, " _
                           & sDocDate & " """ & oLng("Date", "Date") & """, " _
                          & "Description """ & oLng("Description", "Description") & """, " _
                          & "Remarks """ & oLng("Remarks", "Remarks") & """, " _
                          & oConfig.TableNameToItemName(sTable) & " """ & oLng("docnum", "Document Number") & """, N'" & oConfig(sTable) & "' """ & oLng("doctype", "Document Type") & """, " _
                          & sCardCode & " """ & oLng("client", "Client Number") & """, " _
                          & sCardName & " """ & oLng("clname", "Client Name") & """ " _
                          & " FROM " & m_sSyletorDB & "." & m_sTableName & ", " & oSAPDbName & "." & sTable _
                          & " WHERE DocNumber LIKE " & oConfig.TableNameToItemName(sTable) & " And DocTable LIKE N'" & sTable & "'"
            End If

            ' The right-join query starts its WHERE here, so the conditions added below do not land
            ' in the join's ON clause.
            If oChk.Checked Then
                sQuery = sQuery & " WHERE 1 = 1"
            End If
            If Not oChk2.Checked Then
                sQuery = sQuery & " AND ("
                Dim i As Int64
                For i = 0 To aClientCode.Length - 1
                    Dim sClient As String = aClientCode(i)
                    sClient = sClient.Replace("'", "''")
                    sQuery = sQuery & sCardCode & " LIKE N'" & sClient & "'"
                    If i < aClientCode.Length - 1 Then
                        sQuery = sQuery & " OR "
                    Else
                        sQuery = sQuery & ")"
                    End If

                Next
            End If

            If sAddStr <> "" Then
                sQuery = sQuery & " AND " & sAddStr
            End If

            BuildColumns(True)

            oDataTable.Rows.Clear()

            ' strWhereClause is reset so that the ODLN extension filter is not added to the ORDR
            ' half a second time.
            strWhereClause = ""

            'check for name filter
            If sFltr.Length > 0 Then

                Dim oFltrRows As String() = sFltr.Split(New [Char]() {";"c, ","c, "."c, "*"c}, System.StringSplitOptions.RemoveEmptyEntries)
                Dim bFirstLine As Boolean = True
                For Each oRow As String In oFltrRows

                    If bFirstLine = True Then
                        strWhereClause = strWhereClause & " UPPER(Path) LIKE '%." & oRow.ToUpper.Replace("'", "''") & "'"
                        bFirstLine = False
                    Else
                        strWhereClause = strWhereClause & " OR UPPER(Path) LIKE '%." & oRow.ToUpper.Replace("'", "''") & "'"
                    End If
                Next
            End If

            If strWhereClause.Length > 0 Then
                sQuery = sQuery & " AND (" & strWhereClause & ")"
            End If
            'end

            If sDocStatus <> "0" Then
                ' sTable is now "ORDR", so this chain ends in the DocStatus comparison.
                If sTable = "OSCL" Then
                    sQuery = sQuery & " AND ""status"" like '" & Replace(sDocStatus, "'", "''") & "'"
                ElseIf sTable = "OCLG" Then
                    If sDocStatus = "C" Then
                        sQuery = sQuery & " AND ""Closed"" like 'Y'"
                    Else
                        sQuery = sQuery & " AND ""Closed"" like 'N'"
                    End If

                Else
                    sQuery = sQuery & " AND ""DocStatus"" like '" & Replace(sDocStatus, "'", "''") & "'"
                End If
            End If

            ' A UNION is sorted by its result columns, so the sort key goes by its place in the select list.
            Dim aOutCols() As String = {"#", "Path", sDocDate, "Description", "Remarks", sDocNum, "", sCardCode, sCardName}
            ' For example, sorting by Date finds DocDate at index 2 and gives ORDER BY 3 ASC, 6
            ' ASC. Sorting by DocNum gives ORDER BY 6 ASC alone. The empty entry holds the place
            ' of the document type column, which m_sSortBy never equals after the mapping above.
            sQuery = sQuery & " ORDER BY " & (Array.IndexOf(aOutCols, m_sSortBy) + 1) & " " & m_sOrderBy & If(m_sSortBy = sDocNum, "", ", 6 " & m_sOrderBy)

            odbcConn = New OdbcConnection(Me.SAPConnectionString)

            odbcConn.Open()

            oDataTable.ExecuteQuery(sQuery)

            odbcConn.Close()


            oGrid.AutoResizeColumns()


        Catch ex As Exception
            ' Errors are only logged here, together with the query text. No status bar message is
            ' shown.
            LogInfo("Error in sub RepForm::FillHanaTableFor2: " & ex.Message & vbCrLf & "SQL Query : " & sQuery)
            LogInfo("Error in sub RepForm::FillHanaTableFor2: " & ex.Message & " SQL Query : " & sQuery)
        Finally
            Cleanup(odbcDataReader, odbcCommand, odbcConn)
        End Try

    End Sub


End Class
End Namespace
