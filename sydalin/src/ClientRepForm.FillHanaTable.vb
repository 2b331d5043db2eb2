Imports SAPbouiCOM

Namespace sydalin
    Partial Friend Class ClientRepForm
#Region " Data Tables "

#End Region


        ''' <summary>
        ''' Builds one HANA query that lists the rows of the business table sTableName together with
        ''' their rows in the attachment table m_sSyletorDB.m_sTableName, then loads the result into
        ''' oDataTable for oGrid. sAddStr is raw SQL text that is appended as it is, aClientCode
        ''' limits the client codes, sFltr limits file extensions, and a sDocStatus of "0" means no
        ''' status filter.
        ''' </summary>
        Private Sub FillHanaTable(ByVal sTableName As String, ByVal sAddStr As String, ByVal aClientCode() As String, _
        ByVal sDocStatus As String, Optional ByVal sFltr As String = "")

            Dim sHanaQry As String = ""
            Dim conn As Odbc.OdbcConnection = Nothing
            Dim comm As Odbc.OdbcCommand = Nothing
            Dim reader As Odbc.OdbcDataReader = Nothing
            Try
                Dim oChkWithoutFiles As SAPbouiCOM.CheckBox
                Dim oChkAllClients As SAPbouiCOM.CheckBox

                Dim TargetCompanyDB As String
                ' These defaults serve any table not matched below. Each If replaces only the
                ' names that differ for its table; OIPF, for example, changes only the name
                ' column.
                Dim CardNameCol As String = "CardName"
                Dim CardCodeCol As String = "CardCode"
                Dim DocDateCol As String = "DocDate"
                Dim DocNumCol As String = "DocNum"
                Dim sJournalTable As String
                Dim sJoinTable As String

                ' The uppercased company database name is the schema prefix for every business
                ' table in the query.
                TargetCompanyDB = oAppSBO.Company.DatabaseName
                TargetCompanyDB = TargetCompanyDB.ToUpper

                sJournalTable = ""

                ' Journal entries are read and sorted through their line table JDT1, whose
                ' ShortName holds the partner code. The document number comes from TransId unless
                ' oConfigTable.UseNum is "Y", in which case it comes from Number.
                If sTableName = "OJDT" Then
                    CardNameCol = "CardName"
                    If oConfigTable.UseNum <> "Y" Then
                        DocNumCol = "TransId"
                    Else
                        DocNumCol = "Number"
                    End If

                    CardCodeCol = "ShortName"
                    DocDateCol = "RefDate"
                    sJournalTable = "JDT1"
                End If
                If sTableName = "OSCL" Then
                    CardNameCol = "custmrName"
                    CardCodeCol = "customer"
                    DocDateCol = "CreateDate"
                End If
                If sTableName = "OCTR" Then
                    CardCodeCol = "CstmrCode"
                    CardNameCol = "CstmrName"
                    DocDateCol = "StartDate"
                    DocNumCol = "ContractID"
                End If

                If sTableName = "OIPF" Then
                    CardNameCol = "SuppName"
                End If

                ' OCLG uses CardCode for both the code column and the name column, so the client
                ' name column shows the code.
                If sTableName = "OCLG" Then
                    CardNameCol = "CardCode"
                    CardCodeCol = "CardCode"
                End If

                If sTableName = "OOPR" Then
                    DocDateCol = "OpenDate"
                    DocNumCol = "OpprId"
                End If

                Dim sOrderBy As String = ""
                ' m_sSortBy is form state shared across calls. When it is empty (the first fill),
                ' the query sorts ascending by client code, or for OJDT by the JDT1 number, for
                ' example "JDT1"."TransId" ASC. Otherwise m_sSortBy holds a clicked header
                ' caption, in Hebrew or from oLng, and is replaced below by a column name.
                If m_sSortBy = "" Then

                    If sTableName = "OJDT" Then
                        m_sSortBy = """" & sJournalTable & """.""" & DocNumCol & """"
                    Else
                        m_sSortBy = """" & CardCodeCol & """"

                    End If
                    m_sOrderBy = "ASC"
                    sOrderBy = m_sSortBy & " " & m_sOrderBy
                Else
                    ' The column name is written back into m_sSortBy. A later call that finds a
                    ' column name rather than a caption therefore falls to Case Else and sorts by
                    ' client code again, or by document number for OJDT.
                    Select Case m_sSortBy
                        Case "נתיב", oLng("Path", "Path")
                            m_sSortBy = "PATH"
                        Case "תאריך", oLng("Date", "Date")
                            m_sSortBy = DocDateCol
                        Case "תיאור", oLng("Description", "Description")
                            m_sSortBy = "DESCRIPTION"
                        Case "הערות", oLng("Remarks", "Remarks")
                            m_sSortBy = "REMARKS"
                        Case "מספר", oLng("docnum", "Document Number")
                            m_sSortBy = DocNumCol
                        Case "לקוח", oLng("client", "Client Number")
                            ' For journal entries, both client columns sort by document number.
                            If sTableName = "OJDT" Then
                                m_sSortBy = DocNumCol
                            Else
                                m_sSortBy = CardCodeCol
                            End If
                        Case "שם לקוח", oLng("clname", "Client Name")
                            If sTableName = "OJDT" Then
                                m_sSortBy = DocNumCol
                            Else
                                m_sSortBy = CardNameCol
                            End If
                        Case Else
                            If sTableName = "OJDT" Then
                                m_sSortBy = DocNumCol
                            Else
                                m_sSortBy = CardCodeCol
                            End If
                    End Select


                    ' Any key other than the document number gets the document number as a
                    ' tie-breaker in the same direction. For example, Date on OSCL with m_sOrderBy
                    ' "DESC" gives "CreateDate" DESC,"DocNum" DESC.
                    If m_sSortBy = DocNumCol Then
                        sOrderBy = """" & m_sSortBy & """ " & m_sOrderBy
                    Else
                        sOrderBy = """" & m_sSortBy & """ " & m_sOrderBy & ",""" & DocNumCol & """ " & m_sOrderBy
                    End If


                End If

                ' Check3 selects the right-join form. That form keeps every row of the business
                ' table even when no attachment row matches, so documents with no files are listed
                ' too.
                oChkWithoutFiles = oForm.Items.Item("Check3").Specific
                If sTableName = "OJDT" Then
                    sJoinTable = TargetCompanyDB & "." & sJournalTable
                Else
                    sJoinTable = TargetCompanyDB & "." & sTableName
                End If

                ' The same sOrderBy drives row_number() for the "#" column and the final ORDER BY,
                ' so the numbering follows the shown order. Column aliases come from oLng so the
                ' headers follow the language, and oConfig(sTableName) supplies a fixed document
                ' type text for every row.
                If sTableName = "OJDT" Then
                    If oChkWithoutFiles.Checked Then
                        sHanaQry = "SELECT CAST(row_number() over (ORDER BY " & sOrderBy & ") AS nvarchar(10)) ""#"", ""PATH"" """ & oLng("Path", "Path") & """, """ & sJournalTable & """.""" & DocDateCol & """ """ & oLng("Date", "Date") & """, ""DESCRIPTION"" """ & _
                       oLng("Description", "Description") & """, ""REMARKS"" """ & oLng("Remarks", "Remarks") & """ , """ & sJournalTable & """.""" & DocNumCol & """ """ & oLng("docnum", "Document Number") & """, N'" & oConfig(sTableName) & "' """ & oLng("doctype", "Document Type") & """ , """ & sJournalTable & """.""" & CardCodeCol & """ """ & oLng("client", "Client Number") & """, """ & CardNameCol & """ " & """" & oLng("clname", "Client Name") & """ FROM " & TargetCompanyDB & ".OCRD , " & m_sSyletorDB & "." & _
                         m_sTableName & " Right Join " & sJoinTable & " ON DocNumber LIKE """ & oConfig.TableNameToItemName(sTableName) & """ AND DocTable LIKE N'" & sTableName & "' "

                        ' In the right-join form, sAddStr goes into the ON clause here. The
                        ' general step further down appends it again after the WHERE.
                        If sAddStr <> "" Then
                            sHanaQry = sHanaQry + "AND " + sAddStr
                        End If

                    Else

                        ' Without Check3, the tables are listed with commas and the join
                        ' conditions sit in WHERE, so only documents with a matching attachment
                        ' row appear. For OJDT, OCRD is tied to JDT1 on the partner code here.
                        sHanaQry = "SELECT CAST(row_number() over (ORDER BY " & sOrderBy & ") AS nvarchar(10)) ""#"", ""PATH"" """ & oLng("Path", "Path") & """, """ & sJournalTable & """.""" & DocDateCol & """ """ & oLng("Date", "Date") & """, ""DESCRIPTION"" """ & _
                        oLng("Description", "Description") & """, ""REMARKS"" """ & oLng("Remarks", "Remarks") & """ ,""" & sJournalTable & """.""" & oConfig.TableNameToItemName(sTableName) & """ """ & oLng("docnum", "Document Number") & """ , N'" & oConfig(sTableName) & "' """ & oLng("doctype", "Document Type") & """, """ & sJournalTable & """.""" & CardCodeCol & """ """ & oLng("client", "Client Number") & """, """ & CardNameCol & """ " & """" & oLng("clname", "Client Name") & """ FROM " & m_sSyletorDB & "." & _
                           m_sTableName & ", " & TargetCompanyDB & "." & sJournalTable & "  , " & TargetCompanyDB & ".OCRD WHERE """ & sJournalTable & """.""" & CardCodeCol & """ = ""CardCode"" And DocNumber LIKE """ & oConfig.TableNameToItemName(sTableName) & """ And DocTable LIKE N'" & sTableName & "'"
                    End If
                Else

                    If oChkWithoutFiles.Checked Then
                        sHanaQry = "SELECT CAST(row_number() over (ORDER BY " & sOrderBy & ") AS nvarchar(10)) ""#"", ""PATH"" """ & oLng("Path", "Path") & """, """ & DocDateCol & """ """ & oLng("Date", "Date") & """, ""DESCRIPTION"" """ & _
                          oLng("Description", "Description") & """, ""REMARKS"" """ & oLng("Remarks", "Remarks") & """ , """ & DocNumCol & """ """ & oLng("docnum", "Document Number") & """, N'" & oConfig(sTableName) & "' """ & oLng("doctype", "Document Type") & """ , """ & CardCodeCol & """ """ & oLng("client", "Client Number") & """, """ & _
                          sTableName & """.""" & CardNameCol & """ " & """" & oLng("clname", "Client Name") & """ FROM " & m_sSyletorDB & "." & _
                          m_sTableName & " Right Join " & sJoinTable & " ON DocNumber LIKE """ & oConfig.TableNameToItemName(sTableName) & """ And DocTable Like N'" & sTableName & "' "
                        If sAddStr <> "" Then
                            sHanaQry = sHanaQry + "AND " + sAddStr
                        End If
                    Else
                        sHanaQry = "SELECT CAST(row_number() over (ORDER BY " & sOrderBy & ") As nvarchar(10)) ""#"", ""PATH"" """ & oLng("Path", "Path") & """, """ & DocDateCol & """ """ & oLng("Date", "Date") & """, ""DESCRIPTION"" """ & _
                        oLng("Description", "Description") & """, ""REMARKS"" """ & oLng("Remarks", "Remarks") & """ ,""" & oConfig.TableNameToItemName(sTableName) & """ """ & oLng("docnum", "Document Number") & """ , N'" & oConfig(sTableName) & "' """ & oLng("doctype", "Document Type") & """ , """ & CardCodeCol & """ """ & oLng("client", "Client Number") & """, """ & _
                         sTableName & """.""" & CardNameCol & """ " & """" & oLng("clname", "Client Name") & """ FROM " & m_sSyletorDB & "." & _
                            m_sTableName & " , " & TargetCompanyDB & "." & sTableName & " WHERE DocNumber LIKE """ & oConfig.TableNameToItemName(sTableName) & """ And DocTable LIKE N'" & sTableName & "'"
                    End If

                End If

                ' The right-join queries start their WHERE here, so the conditions added below do
                ' not land in the join's ON clause.
                If oChkWithoutFiles.Checked Then
                    ' For journal entries, this WHERE also ties OCRD to the JDT1 partner column,
                    ' which the right-join FROM leaves unlinked.
                    If sTableName = "OJDT" Then
                        sHanaQry = sHanaQry + " WHERE ""CardCode"" = ""ShortName"""
                    Else
                        ' "1 = 1" lets every condition added afterwards begin with AND.
                        sHanaQry = sHanaQry + " WHERE 1 = 1"
                    End If
                End If

                oChkAllClients = oForm.Items.Item("Check2").Specific

                ' The client list applies only when the all-clients box (Check2) is unchecked and
                ' enabled. Each code is matched with LIKE after its quotes are doubled. For
                ' example, {"C1","O'B"} gives AND ("CardCode" Like N'C1' OR "CardCode" Like
                ' N'O''B'). A % or _ inside a code acts as a wildcard.
                If oChkAllClients.Checked = False And oForm.Items.Item("Check2").Enabled = True Then
                    sHanaQry = sHanaQry & " AND ("

                    For l As Long = 0 To aClientCode.Length - 1
                        Dim sTmpClientCode As String = aClientCode(l)
                        sTmpClientCode = sTmpClientCode.Replace("'", "''")
                        sHanaQry = sHanaQry & """" & CardCodeCol & """ Like N'" & sTmpClientCode & "'"
                        If l < (aClientCode.Length - 1) Then
                            sHanaQry = sHanaQry + " OR "
                        Else
                            sHanaQry = sHanaQry + ")"
                        End If
                    Next

                End If

                ' This appends sAddStr after the WHERE in all four query forms.
                If sAddStr <> "" Then
                    sHanaQry = sHanaQry + " AND " + sAddStr
                End If

                BuildColumns(True)

                oDataTable.Rows.Clear()

                Dim sExtFilter As String = ""
                ' sFltr is split on ; , . and * with empty pieces dropped, so "*.pdf;*.doc" yields
                ' pdf and doc. That becomes (UPPER(Path) LIKE '%.PDF' OR UPPER(Path) LIKE
                ' '%.DOC'), and a match on any one extension is enough.
                If sFltr.Length > 0 Then
                    Dim aExt() As String = sFltr.Split(New String() {";", ",", ".", "*"}, StringSplitOptions.RemoveEmptyEntries)
                    Dim bFirst As Boolean = True
                    For Each sExt As String In aExt
                        If bFirst Then
                            sExtFilter = sExtFilter & " UPPER(Path) LIKE '%." & sExt.ToUpper.Replace("'", "''") & "'"
                            bFirst = False
                        Else
                            sExtFilter = sExtFilter & " OR UPPER(Path) LIKE '%." & sExt.ToUpper.Replace("'", "''") & "'"
                        End If

                    Next sExt
                End If

                If sExtFilter.Length > 0 Then sHanaQry = sHanaQry & " AND (" & sExtFilter & ")"

                ' OSCL compares the "status" column. OCLG compares "Closed", where "C" maps to 'Y'
                ' and any other value maps to 'N'. Every other table compares "DocStatus".
                If sDocStatus <> "0" Then
                    If sTableName = "OSCL" Then
                        sHanaQry = sHanaQry + " AND ""status"" like '" + sDocStatus.Replace("'", "''") + "'"
                    ElseIf sTableName = "OCLG" Then
                        If sDocStatus = "C" Then
                            sHanaQry = sHanaQry + " AND ""Closed"" like 'Y'"
                        Else
                            sHanaQry = sHanaQry + " AND ""Closed"" like 'N'"
                        End If
                    Else
                        sHanaQry = sHanaQry + " AND ""DocStatus"" like '" + sDocStatus.Replace("'", "''") + "'"
                    End If
                End If

                ' Sorting by sOrderBy here matches the row_number() order, so "#" runs 1, 2, 3
                ' down the grid.
                sHanaQry = sHanaQry & " ORDER BY " & sOrderBy & ""

                conn = New Odbc.OdbcConnection(SAPConnectionString)
                conn.Open()
                oDataTable.ExecuteQuery(sHanaQry)
                conn.Close()

                oGrid.AutoResizeColumns()
            Catch ex As Exception
                ' The log entry carries the query as far as it was built, so the failing SQL can
                ' be seen. The user gets the message on the status bar.
                Globals.LogInfo("ClientRepForm::FillHanaTable: " & ex.Message & ControlChars.NewLine & "SQL Query : " & sHanaQry)
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, CType(5, SAPbouiCOM.BoMessageTime), True)
            Finally
                Globals.Cleanup(reader, comm, conn)
            End Try

        End Sub


    End Class
End Namespace
