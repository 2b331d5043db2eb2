Imports System.Windows.Forms
Imports SAPbouiCOM

Imports System.Data.SqlClient
Imports log4net

Namespace sydalin
Partial Friend Class ClientRepForm

#Region " Class Member Variables "
#End Region

#Region " Form Objects "
#End Region

#Region " Others "
#End Region

    ''' <summary>
    ''' Builds one SQL Server query that lists delivery documents (ODLN) and then sales orders
    ''' (ORDR) joined to the attachment table, joined by UNION ALL. Each half gets the same client,
    ''' sAddStr, extension and status filters, and the result is loaded into oDataTable through
    ''' ExecuteQuery. sAddStr is a ready SQL condition on the sap alias, and sDocStatus "0" means no
    ''' status filter.
    ''' </summary>
    Private Sub FillTableFor2(ByVal sAddStr As String, ByVal aClientCode() As String, ByVal sDocStatus As String, Optional ByVal sFltr As String = "")
        Dim oReader As SqlDataReader
        Dim oCommand As SqlCommand
        Dim oConnection As SqlConnection
        Dim sQuery As String = ""
        oConnection = Nothing
        oCommand = Nothing
        oReader = Nothing
        Try
            Dim oChkAllClients, oChkWithoutFiles As SAPbouiCOM.CheckBox
            Dim sFromTable, sCardNameCol, sCardCodeCol, sDateCol, sDocNumCol, sExtFilter, sOrderClause, sDBPrefix, sTable As String
            Dim iIdx As Long
            Dim sClient As String
            Dim bFirst As Boolean
            Dim sExt As String
            Dim aExt() As String
            Dim iIdx2 As Long
            Dim sClient2 As String
            Dim bFirst2 As Boolean
            Dim sExt2 As String
            Dim aExt2() As String
            Try
                ' Tables in the company database are reached through this bracketed three-part
                ' prefix, while the attachment table is reached through m_sSyletorDB and
                ' m_sTableName.
                sDBPrefix = "[" & oAppSBO.Company.DatabaseName & "].dbo."
                sCardNameCol = "sap.CardName"
                sCardCodeCol = "sap.CardCode"
                sDateCol = "sap.DocDate"
                sDocNumCol = "sap.DocNum"
                sOrderClause = ""
                ' With no sort chosen yet, the list is ordered by card code ascending, and that
                ' column is stored back in m_sSortBy and m_sOrderBy.
                If m_sSortBy = "" Then
                    m_sSortBy = sCardCodeCol
                    m_sOrderBy = "ASC"
                    sOrderClause = m_sSortBy & " " & m_sOrderBy
                Else
                    ' m_sSortBy arrives as a grid column caption, either the Hebrew one or the
                    ' oLng translation, and is replaced here by the SQL column behind it. Unknown
                    ' captions fall back to card code.
                    Select Case m_sSortBy
                        Case "נתיב", oLng("Path", "Path")
                            m_sSortBy = "syletor.[Path]"
                        Case "תאריך", oLng("Date", "Date")
                            m_sSortBy = sDateCol
                        Case "תיאור", oLng("Description", "Description")
                            m_sSortBy = "syletor.[Description]"
                        Case "הערות", oLng("Remarks", "Remarks")
                            m_sSortBy = "syletor.[Remarks]"
                        Case "מספר", oLng("docnum", "Document Number")
                            m_sSortBy = sDocNumCol
                        Case "לקוח", oLng("client", "Client Number")
                            m_sSortBy = sCardCodeCol
                        Case "שם לקוח", oLng("clname", "Client Name")
                            m_sSortBy = sCardNameCol
                        Case Else
                            m_sSortBy = sCardCodeCol
                    End Select
                    ' Every sort except document number adds DocNum in the same direction as a
                    ' tie-break. For example, Date with DESC gives "sap.DocDate DESC,sap.DocNum
                    ' DESC".
                    If m_sSortBy = sDocNumCol Then
                        sOrderClause = m_sSortBy & " " & m_sOrderBy
                    Else
                        sOrderClause = m_sSortBy & " " & m_sOrderBy & "," & sDocNumCol & " " & m_sOrderBy
                    End If
                End If

                ' Check3 selects the right-join form, which keeps every document even when it has
                ' no attachment row. In that case ISNULL turns the missing Path, Description and
                ' Remarks into empty strings.
                oChkWithoutFiles = oForm.Items.Item("Check3").Specific
                sTable = "ODLN"
                sFromTable = sDBPrefix & sTable & " as sap "
                ' With a condition, the document side of the right join becomes a filtered derived
                ' table that keeps the alias sap. Only matching documents are then kept as
                ' unmatched rows.
                If sAddStr <> "" Then
                    sFromTable = "(SELECT * FROM " & sDBPrefix & sTable & " as sap WHERE " & sAddStr & ") as sap "
                End If
                If oChkWithoutFiles.Checked Then
                    ' row_number is computed inside each half of the UNION ALL, so the "#"
                    ' numbering starts again at 1 for the ORDR rows. It is converted to
                    ' nvarchar(10).
                    sQuery = "SELECT convert(nvarchar(10), row_number() over (ORDER BY " & sOrderClause & ")) as [#], ISNULL(syletor.[Path] ,N'') as [" & oLng("Path", "Path") & "], " & _
                             sDateCol & " as [" & oLng("Date", "Date") & "], ISNULL(syletor.[Description],N'') as [" & oLng("Description", "Description") & "], ISNULL(syletor.[Remarks],N'') as [" & oLng("Remarks", "Remarks") & "] , " & _
                             sDocNumCol & " as [" & oLng("docnum", "Document Number") & "], N'" & oConfig(sTable) & "' as [" & oLng("doctype", "Document Type") & "] , " & _
                             sCardCodeCol & " as [" & oLng("client", "Client Number") & "], " & sCardNameCol & " as [" & oLng("clname", "Client Name") & "] FROM " & _
                             m_sSyletorDB & "[" & m_sTableName & "] as syletor Right Join " & sFromTable & "ON syletor.DocNumber LIKE " & oConfig.TableNameToItemName(sTable) & " AND syletor.DocTable LIKE N'" & sTable & "' "
                Else
                    ' Without Check3, the comma join with its WHERE keeps only documents that have
                    ' a matching attachment row. The document-number column is then taken from the
                    ' sap column named by oConfig.TableNameToItemName.
                    sQuery = "SELECT convert(nvarchar(10), row_number() over (ORDER BY " & sOrderClause & ")) as [#], syletor.[Path] as [" & oLng("Path", "Path") & "], " & _
                             sDateCol & " as [" & oLng("Date", "Date") & "], syletor.[Description] as [" & oLng("Description", "Description") & "], syletor.[Remarks] as [" & oLng("Remarks", "Remarks") & "] ,sap." & _
                             oConfig.TableNameToItemName(sTable) & " as [" & oLng("docnum", "Document Number") & "] , N'" & oConfig(sTable) & "' as [" & oLng("doctype", "Document Type") & "] , " & _
                             sCardCodeCol & " as [" & oLng("client", "Client Number") & "], " & sCardNameCol & " as [" & oLng("clname", "Client Name") & "] FROM " & _
                             m_sSyletorDB & "[" & m_sTableName & "] as syletor, " & sDBPrefix & sTable & " as sap WHERE syletor.DocNumber LIKE " & oConfig.TableNameToItemName(sTable) & " And syletor.DocTable LIKE N'" & sTable & "'"
                End If

                ' Check2 checked means all clients, so the card-code filter below is built only
                ' when it is unchecked.
                oChkAllClients = oForm.Items.Item("Check2").Specific
                ' The right-join query starts its WHERE here, so the conditions added below do not
                ' land in the join's ON clause.
                If oChkWithoutFiles.Checked Then
                    sQuery &= " WHERE 1 = 1"
                End If
                ' Each code is quoted with doubled apostrophes and ORed inside one bracket. For
                ' example, {"A", "B"} appends " AND (sap.CardCode LIKE N'A' OR sap.CardCode LIKE
                ' N'B')". Because LIKE is used, % and _ in a code act as wildcards.
                If Not oChkAllClients.Checked Then
                    sQuery &= " AND ("
                    For iIdx = 0 To aClientCode.Length - 1
                        sClient = aClientCode(iIdx)
                        sClient = sClient.Replace("'", "''")
                        sQuery = sQuery & sCardCodeCol & " LIKE N'" & sClient & "'"
                        If iIdx < aClientCode.Length - 1 Then
                            sQuery &= " OR "
                        Else
                            sQuery &= ")"
                        End If
                    Next
                End If
                ' sAddStr is applied again in the outer WHERE. For the right-join form it then
                ' filters both inside the derived table and on the joined rows.
                If sAddStr <> "" Then
                    sQuery = sQuery & " AND " & sAddStr
                End If

                sExtFilter = ""
                If sFltr.Length > 0 Then
                    ' The separators ; , . and * are all dropped, so "pdf;*.doc" yields {"pdf",
                    ' "doc"} and the condition "syletor.Path LIKE '%.pdf' OR syletor.Path LIKE
                    ' '%.doc'". Rows with no attachment have a NULL Path, so any extension filter
                    ' also removes them from the right-join result.
                    aExt = sFltr.Split(New String() {";", ",", ".", "*"}, StringSplitOptions.RemoveEmptyEntries)
                    bFirst = True
                    For Each sExt In aExt
                        If bFirst Then
                            sExtFilter = sExtFilter & " syletor.Path LIKE '%." & sExt.Replace("'", "''") & "'"
                            bFirst = False
                        Else
                            sExtFilter = sExtFilter & " OR syletor.Path LIKE '%." & sExt.Replace("'", "''") & "'"
                        End If
                    Next
                End If
                If sExtFilter.Length > 0 Then
                    sQuery = sQuery & " AND (" & sExtFilter & ")"
                End If

                ' DocStatus is compared as passed in, such as "O" or "C".
                If sDocStatus <> "0" Then
                    sQuery = sQuery & " AND DocStatus like N'" & Replace(sDocStatus, "'", "''") & "'"
                End If

                ' UNION ALL keeps duplicate rows. Both halves must produce the same nine columns
                ' in the same order.
                sQuery &= " UNION ALL "

                ' The ORDR half repeats the same steps. sOrderClause and both checkboxes are
                ' reused from the first half.
                sTable = "ORDR"
                sFromTable = sDBPrefix & sTable & " as sap "
                If sAddStr <> "" Then
                    sFromTable = "(SELECT * FROM " & sDBPrefix & sTable & " as sap WHERE " & sAddStr & ") as sap "
                End If
                If oChkWithoutFiles.Checked Then
                    sQuery = sQuery & "SELECT convert(nvarchar(10), row_number() over (ORDER BY " & sOrderClause & ")) as [#], ISNULL(syletor.[Path] ,N'') as [" & oLng("Path", "Path") & "], " & _
                             sDateCol & " as [" & oLng("Date", "Date") & "], ISNULL(syletor.[Description],N'') as [" & oLng("Description", "Description") & "], ISNULL(syletor.[Remarks],N'') as [" & oLng("Remarks", "Remarks") & "] , " & _
                             sDocNumCol & " as [" & oLng("docnum", "Document Number") & "], N'" & oConfig(sTable) & "' as [" & oLng("doctype", "Document Type") & "] , " & _
                             sCardCodeCol & " as [" & oLng("client", "Client Number") & "], " & sCardNameCol & " as [" & oLng("clname", "Client Name") & "] FROM " & _
                             m_sSyletorDB & "[" & m_sTableName & "] as syletor Right Join " & sFromTable & "ON syletor.DocNumber LIKE " & oConfig.TableNameToItemName(sTable) & " AND syletor.DocTable LIKE N'" & sTable & "' "
                Else
                    sQuery = sQuery & "SELECT convert(nvarchar(10), row_number() over (ORDER BY " & sOrderClause & ")) as [#], syletor.[Path] as [" & oLng("Path", "Path") & "], " & _
                             sDateCol & " as [" & oLng("Date", "Date") & "], syletor.[Description] as [" & oLng("Description", "Description") & "], syletor.[Remarks] as [" & oLng("Remarks", "Remarks") & "] ,sap." & _
                             oConfig.TableNameToItemName(sTable) & " as [" & oLng("docnum", "Document Number") & "] , N'" & oConfig(sTable) & "' as [" & oLng("doctype", "Document Type") & "] , " & _
                             sCardCodeCol & " as [" & oLng("client", "Client Number") & "], " & sCardNameCol & " as [" & oLng("clname", "Client Name") & "] FROM " & _
                             m_sSyletorDB & "[" & m_sTableName & "] as syletor, " & sDBPrefix & sTable & " as sap WHERE syletor.DocNumber LIKE " & oConfig.TableNameToItemName(sTable) & " And syletor.DocTable LIKE N'" & sTable & "'"
                End If

                ' The right-join query starts its WHERE here, so the conditions added below do not
                ' land in the join's ON clause.
                If oChkWithoutFiles.Checked Then
                    sQuery &= " WHERE 1 = 1"
                End If
                If Not oChkAllClients.Checked Then
                    sQuery &= " AND ("
                    For iIdx2 = 0 To aClientCode.Length - 1
                        sClient2 = aClientCode(iIdx2)
                        sClient2 = sClient2.Replace("'", "''")
                        sQuery = sQuery & sCardCodeCol & " LIKE N'" & sClient2 & "'"
                        If iIdx2 < aClientCode.Length - 1 Then
                            sQuery &= " OR "
                        Else
                            sQuery &= ")"
                        End If
                    Next
                End If
                If sAddStr <> "" Then
                    sQuery = sQuery & " AND " & sAddStr
                End If

                ' The result columns are rebuilt and old rows cleared before the new query runs,
                ' so a failing query leaves the grid empty.
                BuildColumns(True)
                oDataTable.Rows.Clear()

                sExtFilter = ""
                If sFltr.Length > 0 Then
                    aExt2 = sFltr.Split(New String() {";", ",", ".", "*"}, StringSplitOptions.RemoveEmptyEntries)
                    bFirst2 = True
                    For Each sExt2 In aExt2
                        If bFirst2 Then
                            sExtFilter = sExtFilter & " syletor.Path LIKE '%." & sExt2.Replace("'", "''") & "'"
                            bFirst2 = False
                        Else
                            sExtFilter = sExtFilter & " OR syletor.Path LIKE '%." & sExt2.Replace("'", "''") & "'"
                        End If
                    Next
                End If
                If sExtFilter.Length > 0 Then
                    sQuery = sQuery & " AND (" & sExtFilter & ")"
                End If

                ' This status condition applies to the ORDR half only. The ODLN half got its own
                ' condition before UNION ALL.
                If sDocStatus <> "0" Then
                    If sTable = "OSCL" Then
                        sQuery = sQuery & " AND status like N'" & Replace(sDocStatus, "'", "''") & "'"
                    ElseIf sTable = "OCLG" Then
                        If sDocStatus = "C" Then
                            sQuery &= " AND Closed like N'Y'"
                        Else
                            sQuery &= " AND Closed like N'N'"
                        End If
                    Else
                        sQuery = sQuery & " AND DocStatus like N'" & Replace(sDocStatus, "'", "''") & "'"
                    End If
                End If

                ' The final ORDER BY sorts the combined rows of both halves.
                sQuery = sQuery & " ORDER BY " & sOrderClause

                ' ExecuteQuery runs through the SAP UI data table. The SqlConnection opened here
                ' is closed right after, and ClearPool empties the pool kept for its connection
                ' string.
                oConnection = New SqlConnection(SAPConnectionString)
                oConnection.Open()
                oDataTable.ExecuteQuery(sQuery)
                oConnection.Close()
                SqlConnection.ClearPool(oConnection)
                ' Columns are resized to the new contents only after a successful fill.
                oGrid.AutoResizeColumns()
            Catch ex As Exception
                ' A failure is shown briefly on the status bar. The full query text goes to the
                ' log so it can be run by hand.
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Globals.LogInfo("Error in sub RepForm::FillTableFor2: " & ex.Message & vbCrLf & "SQL Query : " & sQuery)
            End Try
        Finally
            ' Runs on success and failure alike. oReader and oCommand are still Nothing here, and
            ' oConnection is Nothing only when building the query failed before it was created.
            Globals.Cleanup(oReader, oCommand, oConnection)
        End Try
    End Sub
End Class
End Namespace
