Imports System.Data.SqlClient
Imports System.Data.Odbc

Namespace sydalin
Partial Friend Class RepForm

#Region "Variables"

    'cell that should be used for sorting
    '----------------


    ''Optimization Indicator
#End Region

#Region "Properties"
#End Region


#Region "Method"

    ''' <summary>
    ''' Returns True as soon as one line of the invoice numbered sDocNum has a base value with a
    ''' delivery scan, meaning a scan row with DocTable ODLN whose DocNumber matches the line's
    ''' BaseEntry or BaseRef. An unknown invoice, lines with no scanned base, or any error all give
    ''' False. When bSQL is set, the SQL Server branch returns on every path, so the ODBC code after
    ''' it runs only when bSQL is False.
    ''' </summary>
    Private Function DeliveryHasScans(ByVal sDocNum As String) As Boolean
        Dim sBaseField As String = ".BaseEntry"
        ' The config value "Y" selects BaseEntry, and any other value selects BaseRef. The leading
        ' dot lets the name be appended straight to a table name, as in INV1.BaseEntry.
        If oConfigTable.BaseEntry("") <> "Y" Then
            sBaseField = ".BaseRef"
        End If

        Dim sQuery As String = ""

        If bSQL Then
            Dim oConn As SqlConnection = Nothing
            Dim oCmd As SqlCommand = Nothing
            Dim oReader As SqlDataReader = Nothing
            Try
                ' The tables are unqualified, so they resolve in the default database of the SAP
                ' connection string. Column 0 is the base value that each scan lookup matches on.
                sQuery = "SELECT INV1" & sBaseField & ", OINV.DocEntry, INV1.DocEntry   FROM INV1,OINV WHERE OINV.DocNum= @DocNum AND OINV.DocEntry=INV1.DocEntry"
                oConn = New SqlConnection(SAPConnectionString)
                oConn.Open()
                oCmd = New SqlCommand(sQuery, oConn)
                oCmd.Parameters.AddWithValue("@DocNum", sDocNum)
                oReader = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
                While oReader.Read()
                    Dim oScanConn As SqlConnection = Nothing
                    Dim oScanCmd As SqlCommand = Nothing
                    Dim oScanReader As SqlDataReader = Nothing
                    Dim sScanQuery As String = ""
                    Try
                        ' Scan rows are read through ConnectionString, not the SAP connection. A
                        ' fresh connection is opened for each invoice line, and CloseConnection
                        ' shuts it again when its reader closes.
                        oScanConn = New SqlConnection(ConnectionString)
                        oScanConn.Open()
                        sScanQuery = "SELECT * FROM [" & m_sTableName & "] WHERE DocNumber LIKE @DocNumber and DocTable LIKE N'ODLN'"
                        oScanCmd = New SqlCommand(sScanQuery, oScanConn)
                        oScanCmd.Parameters.AddWithValue("@DocNumber", oReader(0).ToString())
                        oScanReader = oScanCmd.ExecuteReader(CommandBehavior.CloseConnection)
                        ' Only the presence of a row matters, so nothing is read. Both readers are
                        ' closed before the early return, and the Finally blocks still run Cleanup
                        ' on both sets of objects.
                        If oScanReader.HasRows Then
                            oScanReader.Close()
                            oReader.Close()
                            SqlConnection.ClearPool(oScanConn)
                            SqlConnection.ClearPool(oConn)
                            Return True
                        End If
                        oScanReader.Close()
                        SqlConnection.ClearPool(oScanConn)
                    Catch ex As Exception
                        oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        Globals.LogInfo("Error in sub RepForm::DeliveryHasScans: " & ex.Message & vbCrLf & "SQL Query : " & sScanQuery)
                        ' A failure on any one line ends the whole check with False, and the
                        ' remaining lines are not tried.
                        Return False
                    Finally
                        Globals.Cleanup(oScanReader, oScanCmd, oScanConn)
                    End Try
                End While
                oReader.Close()
                SqlConnection.ClearPool(oConn)
                ' This point is reached when no line matched, including when the invoice has no
                ' lines at all.
                Return False
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Globals.LogInfo("Error in sub RepForm::DeliveryHasScans: " & ex.Message & vbCrLf & "SQL Query : " & sQuery)
                Return False
            Finally
                Globals.Cleanup(oReader, oCmd, oConn)
            End Try
        End If

        Dim oHanaConn As OdbcConnection = Nothing
        Dim oHanaCmd As OdbcCommand = Nothing
        Dim oHanaReader As OdbcDataReader = Nothing
        Try
            ' Mid(sBaseField, 2) drops the leading dot, so ".BaseEntry" becomes "BaseEntry" inside
            ' the quoted identifier. ODBC binds parameters by position to each "?", so the
            ' "@DocNum" name is not used for matching.
            sQuery = "SELECT T.""" & Mid(sBaseField, 2) & """, T1.""DocEntry"" as ""oinv"", T.""DocEntry"" as ""inv1""  FROM """ & oAppSBO.Company.DatabaseName.ToUpper() & """.""INV1"" AS T,""" & oAppSBO.Company.DatabaseName.ToUpper() & """.""OINV"" AS T1 WHERE T1.""DocNum"" = ? AND T1.""DocEntry"" = T.""DocEntry"""
            oHanaConn = New OdbcConnection(SAPConnectionString)
            oHanaConn.Open()
            oHanaCmd = New OdbcCommand(sQuery, oHanaConn)
            oHanaCmd.Parameters.AddWithValue("@DocNum", sDocNum)
            oHanaReader = oHanaCmd.ExecuteReader(CommandBehavior.CloseConnection)
            While oHanaReader.Read()
                Dim oScanConn As OdbcConnection = Nothing
                Dim oScanCmd As OdbcCommand = Nothing
                Dim oScanReader As OdbcDataReader = Nothing
                Dim sScanQuery As String = ""
                Try
                    oScanConn = New OdbcConnection(ConnectionString)
                    oScanConn.Open()
                    sScanQuery = "SELECT * FROM """ & m_sTableName.ToUpper() & """ WHERE ""DocNumber"" LIKE ? and ""DocTable"" LIKE 'ODLN'"
                    oScanCmd = New OdbcCommand(sScanQuery, oScanConn)
                    oScanCmd.Parameters.AddWithValue("@DocNumber", oHanaReader(0).ToString())
                    oScanReader = oScanCmd.ExecuteReader(CommandBehavior.CloseConnection)
                    ' Unlike the SQL Server branch, this path does not clear the connection pools.
                    If oScanReader.HasRows Then
                        oScanReader.Close()
                        oHanaReader.Close()
                        Return True
                    End If
                    oScanReader.Close()
                Catch ex As Exception
                    oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    Globals.LogInfo("Error in sub RepForm::DeliveryHasScans: " & ex.Message & vbCrLf & "SQL Query : " & sScanQuery)
                    Return False
                Finally
                    Globals.Cleanup(oScanReader, oScanCmd, oScanConn)
                End Try
            End While
            oHanaReader.Close()
            Return False
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Globals.LogInfo("Error in sub RepForm::DeliveryHasScans: " & ex.Message & vbCrLf & "SQL Query : " & sQuery)
            Return False
        Finally
            Globals.Cleanup(oHanaReader, oHanaCmd, oHanaConn)
        End Try
    End Function

    ''' <summary>
    ''' Lists the documents of sTableName that have no scan rows for that table, in a grid on SQL
    ''' Server. When sTableName is OINV and check3 is ticked, it also drops invoices whose lines'
    ''' base delivery has ODLN scans. The list can be narrowed by user and status and is sorted by
    ''' m_sSortBy. The query goes to oDataTable.ExecuteQuery first; if that throws, the same query
    ''' is read through SqlClient and the cells are filled one at a time.
    ''' </summary>
    Private Sub FillTableWithShipCode(ByVal sTableName As String, ByVal asFieldsName() As String, ByVal sAddStr As String, ByVal sDocStatus As String, ByVal sUserID As String)
        Dim lRow As Long
        Dim sQuery As String = ""
        lRow = 0
        Dim oReader As SqlDataReader
        Dim oCmd As SqlCommand
        Dim oConn As SqlConnection = Nothing
        oCmd = Nothing
        oReader = Nothing
        Dim sField As String
        Dim sValue As String
        Dim dtValue As DateTime

        Try
            Dim sBaseField As String = ".BaseEntry"
            If oConfigTable.BaseEntry("") <> "Y" Then
                sBaseField = ".BaseRef"
            End If

            ' A user id of "0" or "" means no user filter. Long.Parse throws on non-numeric text,
            ' which the outer Catch handles. Re-formatting the number puts only the plain number
            ' into the SQL: " 42 " becomes "42".
            If Not sUserID = "0" And Not sUserID = "" Then
                Dim sUserSign As String = Long.Parse(sUserID, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
                If sAddStr <> "" Then
                    sAddStr = sAddStr & " AND UserSign = " & sUserSign
                Else
                    sAddStr = " UserSign = " & sUserSign
                End If
            End If

            ' A status of "0" means no status filter. Single quotes are doubled so the value stays
            ' inside the literal: O'X becomes N'O''X'.
            If sDocStatus <> "0" Then
                If sAddStr <> "" Then
                    sAddStr = sAddStr & " AND DocStatus like N'" & Replace(sDocStatus, "'", "''") & "' "
                Else
                    sAddStr = " DocStatus like N'" & Replace(sDocStatus, "'", "''") & "' "
                End If
            End If

            ' The filter is appended after the NOT EXISTS clauses, so it needs a leading AND.
            ' Example: user 5 and status C give " AND  UserSign = 5 AND DocStatus like N'C' ". Any
            ' sAddStr passed in must therefore be a bare condition.
            If sAddStr <> "" Then
                sAddStr = " AND " & sAddStr
            End If

            ' The bracketed company database qualifies the OSLP and OSHP lookups and, in the
            ' second query, the document table itself.
            Dim sDbPrefix As String = "[" & oAppSBO.Company.DatabaseName & "].dbo."

            ' m_sSortBy is a field, so a sort column chosen on one call is kept for the next. Its
            ' first value is the first field name, and it is inserted unquoted into both the
            ' window function and the ORDER BY.
            If m_sSortBy = "" Then
                m_sSortBy = asFieldsName(0)
            End If

            ' If the form has no check3 item, Item throws and the outer Catch reports the failure.
            Dim oCheck As SAPbouiCOM.CheckBox = CType(oForm.Items.Item("check3").Specific, SAPbouiCOM.CheckBox)

            If sTableName = "OINV" And oCheck.Checked Then
                ' Joining INV1 yields one row per invoice line, and DISTINCT folds these back to
                ' one per invoice. DENSE_RANK gives the duplicate rows the same Row value, which
                ' lets DISTINCT merge them; ROW_NUMBER would number each duplicate differently.
                ' The second NOT EXISTS compares DocNumber with the line's base column under
                ' DATABASE_DEFAULT collation, because the two tables are in different databases. A
                ' SlpCode or TrnspCode of -1 shows as an empty name.
                sQuery = "SELECT DISTINCT CAST(DENSE_RANK() OVER (ORDER BY " & m_sSortBy & " ASC) AS INT) AS Row, tbl.DocNum As [" & oLng("DocNum", "DocNum") & _
                    "], tbl.DocDate As [" & oLng("DocDate", "DocDate") & _
                    "], tbl.CardName As [" & oLng("CardName", "CardName") & _
                    "], tbl.CardCode As [" & oLng("CardCode", "CardCode") & _
                    "], N'" & oLng("SlpName", "SlpName") & _
                    "' = CASE tbl.SlpCode WHEN -1 THEN '' ELSE (SELECT slp.SlpName FROM " & sDbPrefix & _
                    "OSLP as slp WHERE slp.SlpCode = tbl.SlpCode) END, N'" & oLng("TrnspName", "TrnspName") & _
                    "' = CASE tbl.TrnspCode WHEN -1 THEN '' ELSE (SELECT shp.TrnspName FROM " & sDbPrefix & _
                    "OSHP as shp WHERE shp.TrnspCode = tbl.TrnspCode) END,  tbl.Address As [" & oLng("Address", "Address") & _
                    "], tbl.Comments  As [" & oLng("Comments", "Comments") & _
                    "] FROM INV1 INNER JOIN  OINV AS tbl ON INV1.DocEntry = tbl.DocEntry CROSS JOIN " & m_sSyletorDB & "[" & m_sTableName & _
                    "] WHERE (NOT EXISTS  (SELECT     Code, DocNumber, DocTable, Remarks, Description, Path, Date, Time, UserName, Type, Manual  FROM " & m_sSyletorDB & "[" & m_sTableName & _
                    "] AS ScanDocs_SBODemoHE_1  WHERE      (DocNumber LIKE tbl.DocNum) AND (DocTable = N'OINV'))) AND (NOT EXISTS (SELECT     Code, DocNumber, DocTable, Remarks, Description, Path, Date, Time, UserName, Type, Manual  FROM " & m_sSyletorDB & "[" & m_sTableName & _
                    "] AS ScanDocs_SBODemoHE_1  WHERE      (DocNumber COLLATE DATABASE_DEFAULT LIKE INV1" & sBaseField & _
                    ") AND (DocTable = N'ODLN'))) " & sAddStr
            Else
                ' Excludes any document that has a scan row under the same DocTable. The column
                ' aliases are the oLng translations, with the raw field name used as the fallback
                ' text.
                sQuery = "SELECT DISTINCT CAST(ROW_NUMBER() OVER (ORDER BY " & m_sSortBy & " ASC) AS INT) AS Row, DocNum As [" & oLng("DocNum", "DocNum") & _
                    "], DocDate As [" & oLng("DocDate", "DocDate") & _
                    "], CardName As [" & oLng("CardName", "CardName") & _
                    "], tbl.CardCode As [" & oLng("CardCode", "CardCode") & _
                    "], N'" & oLng("SlpName", "SlpName") & _
                    "' = CASE tbl.SlpCode WHEN -1 THEN '' ELSE (SELECT slp.SlpName FROM " & sDbPrefix & _
                    "OSLP as slp WHERE slp.SlpCode = tbl.SlpCode) END, N'" & oLng("TrnspName", "TrnspName") & _
                    "' = CASE tbl.TrnspCode WHEN -1 THEN '' ELSE (SELECT shp.TrnspName FROM " & sDbPrefix & _
                    "OSHP as shp WHERE shp.TrnspCode = tbl.TrnspCode) END, Address As [" & oLng("Address", "Address") & _
                    "], Comments As [" & oLng("Comments", "Comments") & _
                    "] FROM " & sDbPrefix & sTableName & _
                    " AS tbl WHERE (NOT EXISTS(SELECT * FROM " & m_sSyletorDB & "[" & m_sTableName & _
                    "] WHERE (DocNumber LIKE tbl.DocNum) AND (DocTable=N'" & sTableName & _
                    "'))) " & sAddStr
            End If

            BuildColumns(sTableName, asFieldsName, False)
            oDataTable.Rows.Clear()

            ' Because of the default set above, this is skipped only when the first field name is
            ' itself empty.
            If m_sSortBy <> "" Then
                sQuery = sQuery & " ORDER BY " & m_sSortBy
            End If

            Globals.LogInfo("Query in sub RepForm::FillTableWithShipCode: " & sQuery)

            ' In the fallback, reader columns are looked up by their translated aliases,
            ' oLng(sField, sField), while grid columns are addressed by the raw field names.
            Try
                oDataTable.ExecuteQuery(sQuery)
            Catch exQuery As Exception
                BuildColumns(sTableName, asFieldsName, False)
                oConn = New SqlConnection(SAPConnectionString)
                oConn.Open()
                oCmd = New SqlCommand(sQuery, oConn)
                oReader = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
                lRow = 0
                ' Freezing stops redraws while rows are added. The outer Catch unfreezes the form
                ' if filling fails partway.
                oForm.Freeze(True)
                oDataTable.Rows.Clear()
                While oReader.Read()
                    ' Rows.Add(1) appends one row, and lRow, counting from 0, is its index for
                    ' every cell written in this pass.
                    oDataTable.Rows.Add(1)
                    oDataTable.Columns.Item("Row").Cells.Item(CInt(lRow)).Value = oReader(oLng("Row", "Row"))
                    For Each sField In asFieldsName
                        If oReader.IsDBNull(oReader.GetOrdinal(oLng(sField, sField))) Then
                            sValue = String.Empty
                        Else
                            sValue = CStr(oReader(oLng(sField, sField)))
                        End If
                        ' Any field whose name contains "Date" is parsed with the current thread
                        ' culture, which GetDateFormat switches to he-IL. If parsing fails,
                        ' including for an empty value, TryParse sets dtValue to
                        ' DateTime.MinValue, and that is what the cell gets.
                        If InStr(sField, "Date") > 0 Then
                            DateTime.TryParse(sValue, dtValue)
                            oDataTable.Columns.Item(sField).Cells.Item(CInt(lRow)).Value = dtValue
                        Else
                            oDataTable.Columns.Item(sField).Cells.Item(CInt(lRow)).Value = sValue
                        End If
                    Next
                    lRow = lRow + 1
                End While
                oReader.Close()
                oForm.Freeze(False)
                oConn.Close()
            End Try

            oGrid.AutoResizeColumns()
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            ' lRow shows how many rows were filled before the failure.
            Globals.LogInfo("Error in sub RepForm::FillTableWithShipCode: " & ex.Message & " : " & sQuery & "; for row : " & CStr(lRow))
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same lists as FillTableWithShipCode using ODBC-style double-quoted identifiers.
    ''' There is no fallback here: if ExecuteQuery throws, the error is only shown on the status bar
    ''' and logged, and the grid keeps whatever the rows-cleared state left.
    ''' </summary>
    Private Sub FillHanaTableWithShipCode(ByVal sTableName As String, ByVal asFieldsName() As String, ByVal sAddStr As String, ByVal sDocStatus As String, ByVal sUserID As String)
        Dim sQuery As String = ""
        Try
            ' The quotes are part of the value, so appending it gives INV1."BaseEntry" in the
            ' query below.
            Dim sBaseField As String = ".""BaseEntry"""
            If oConfigTable.BaseEntry("") <> "Y" Then
                sBaseField = ".""BaseRef"""
            End If

            If Not sUserID = "0" And Not sUserID = "" Then
                Dim sUserSign As String = Long.Parse(sUserID, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
                If sAddStr <> "" Then
                    sAddStr = sAddStr & " AND ""UserSign"" = " & sUserSign
                Else
                    sAddStr = " ""UserSign"" = " & sUserSign
                End If
            End If

            If sDocStatus <> "0" Then
                If sAddStr <> "" Then
                    ' The doubled single quotes keep the status inside the literal, as in the SQL
                    ' Server version, but the literal has no N prefix here.
                    sAddStr = sAddStr & " AND ""DocStatus"" like '" & Replace(sDocStatus, "'", "''") & "' "
                Else
                    sAddStr = " ""DocStatus"" like '" & Replace(sDocStatus, "'", "''") & "' "
                End If
            End If

            If sAddStr <> "" Then
                sAddStr = " AND " & sAddStr
            End If

            ' The upper-cased company name qualifies tables unquoted, as in COMPANY.OSLP.
            Dim sDbName As String = oAppSBO.Company.DatabaseName.ToUpper()

            If m_sSortBy = "" Then
                m_sSortBy = asFieldsName(0)
            End If

            Dim oCheck As SAPbouiCOM.CheckBox = CType(oForm.Items.Item("check3").Specific, SAPbouiCOM.CheckBox)

            If sTableName = "OINV" And oCheck.Checked Then
                ' The columns are qualified with sTableName because the FROM clause has no alias;
                ' in this branch sTableName is always OINV. The Syletor prefix set for ODBC is the
                ' bare upper-case name, which is wrapped here as "PREFIX"."TABLE". Because
                ' m_sSortBy is quoted as an identifier, it must match the column name exactly.
                sQuery = "SELECT DISTINCT CAST(DENSE_RANK() OVER (ORDER BY """ & m_sSortBy & _
                    """ ASC) AS INT) ""Row"", ""DocNum"" """ & oLng("DocNum", "DocNum") & _
                    """, """ & sTableName & _
                    """.""DocDate"" """ & oLng("DocDate", "DocDate") & _
                    """, ""CardName"" """ & oLng("CardName", "CardName") & _
                    """, ""CardCode"" """ & oLng("CardCode", "CardCode") & _
                    """, CASE """ & sTableName & _
                    """.""SlpCode"" WHEN -1 THEN '' ELSE (SELECT ""OSLP"".""SlpName"" FROM " & sDbName & _
                    ".OSLP  WHERE ""OSLP"".""SlpCode"" = """ & sTableName & _
                    """.""SlpCode"") END """ & oLng("SlpName", "SlpName") & _
                    """, CASE """ & sTableName & _
                    """.""TrnspCode"" WHEN -1 THEN '' ELSE (SELECT ""OSHP"".""TrnspName"" FROM " & sDbName & _
                    ".OSHP WHERE ""OSHP"".""TrnspCode"" = """ & sTableName & _
                    """.""TrnspCode"") END """ & oLng("TrnspName", "TrnspName") & _
                    """,""" & sTableName & _
                    """.""Address"" """ & oLng("Address", "Address") & _
                    """, ""Comments""  """ & oLng("Comments", "Comments") & _
                    """ FROM " & sDbName & _
                    ".INV1 INNER JOIN " & sDbName & _
                    ".OINV ON ""INV1"".""DocEntry"" = ""OINV"".""DocEntry"" CROSS JOIN """ & m_sSyletorDB & _
                    """.""" & m_sTableName & _
                    """ WHERE (NOT EXISTS  (SELECT ""CODE"", ""DOCNUMBER"", ""DOCTABLE"", ""REMARKS"", ""DESCRIPTION"", ""PATH"", ""DATE"", ""TIME"", ""USERNAME"", ""TYPE"", ""MANUAL"" FROM """ & m_sSyletorDB & _
                    """.""" & m_sTableName & _
                    """  WHERE (""DOCNUMBER"" LIKE ""OINV"".""DocNum"") AND (""DOCTABLE"" = 'OINV'))) AND (NOT EXISTS (SELECT ""CODE"", ""DOCNUMBER"", ""DOCTABLE"", ""REMARKS"", ""DESCRIPTION"", ""PATH"", ""DATE"", ""TIME"", ""USERNAME"", ""TYPE"", ""MANUAL"" FROM """ & m_sSyletorDB & _
                    """.""" & m_sTableName & _
                    """  WHERE  (DocNumber LIKE INV1" & sBaseField & _
                    ") AND (DocTable = 'ODLN'))) " & sAddStr
            Else
                ' Unlike the invoice branch, this query has no line join, so there is no DISTINCT
                ' and ROW_NUMBER gives each document its own number.
                sQuery = "SELECT CAST(ROW_NUMBER() OVER (ORDER BY """ & m_sSortBy & _
                    """ ASC) AS INT) ""Row"", ""DocNum"" """ & oLng("DocNum", "DocNum") & _
                    """, ""DocDate"" """ & oLng("DocDate", "DocDate") & _
                    """, ""CardName"" """ & oLng("CardName", "CardName") & _
                    """, ""CardCode"" """ & oLng("CardCode", "CardCode") & _
                    """, CASE """ & sTableName & _
                    """.""SlpCode"" WHEN -1 THEN '' ELSE (SELECT ""OSLP"".""SlpName"" FROM " & sDbName & _
                    ".OSLP WHERE ""OSLP"".""SlpCode"" = """ & sTableName & _
                    """.""SlpCode"") END """ & oLng("SlpName", "SlpName") & _
                    """, CASE """ & sTableName & _
                    """.""TrnspCode"" WHEN -1 THEN '' ELSE (SELECT ""OSHP"".""TrnspName"" FROM " & sDbName & _
                    ".OSHP WHERE ""OSHP"".""TrnspCode""  = """ & sTableName & _
                    """.""TrnspCode"") END """ & oLng("TrnspName", "TrnspName") & _
                    """ , ""Address"" """ & oLng("Address", "Address") & _
                    """, ""Comments"" """ & oLng("Comments", "Comments") & _
                    """ FROM " & sDbName & "." & sTableName & _
                    " WHERE (NOT EXISTS(SELECT * FROM " & m_sSyletorDB & "." & m_sTableName & _
                    " WHERE (DocNumber LIKE """ & sTableName & _
                    """.""DocNum"") AND (DocTable=N'" & sTableName & _
                    "'))) " & sAddStr
            End If

            BuildColumns(sTableName, asFieldsName, False)
            oDataTable.Rows.Clear()

            If m_sSortBy <> "" Then
                ' The sort column is quoted here as well, so it must be an exact column name.
                sQuery = sQuery & " ORDER BY """ & m_sSortBy & """"
            End If

            Globals.LogInfo("Query in sub RepForm::FillHanaTableWithShipCode: " & sQuery)
            oDataTable.ExecuteQuery(sQuery)
            oGrid.AutoResizeColumns()
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Globals.LogInfo("Error in sub RepForm::FillHanaTableWithShipCode: " & ex.Message & " : " & sQuery)
        End Try
    End Sub

#End Region
End Class
End Namespace
