' Builds and runs the SQL query behind the client report grid. FillTable picks the client, date
' and number columns for the chosen SAP Business One table and turns the sort setting into a
' column expression. It joins the form's file table (alias syletor) with the SAP table (alias
' sap), adds client, extra-condition, file-extension and status filters, and ends with ORDER BY.
' BuildColumns sets up the data table and grid captions before rows load. Rows come from the data
' table's ExecuteQuery, or, if that throws, from an ADO.NET reader copied cell by cell; errors are
' logged and shown in the status bar.
Namespace sydalin
Partial Friend Class ClientRepForm

    Partial Public Class ActiveWindow
        Implements System.Windows.Forms.IWin32Window
        ''' <summary>
        ''' Win32 import that returns the handle of the window that currently has the foreground,
        ''' declared here as an Integer.
        ''' </summary>
        <System.Runtime.InteropServices.DllImport("user32.dll", charset:=System.Runtime.InteropServices.CharSet.Ansi, exactspelling:=True, setlasterror:=True)> _
        Private Shared Function GetForegroundWindow() As Integer

        End Function
        ''' <summary>
        ''' The one shared instance; the private constructor below means no code outside this class
        ''' can create another.
        ''' </summary>
        Private Shared _window As ActiveWindow = New ActiveWindow()
        Private Sub New()

        End Sub


    End Class


#Region "Functions"

    ''' <summary>
    ''' sTableName is the SAP table code, sAddStr a raw SQL condition that may be empty, aClientCode
    ''' the client codes matched with LIKE, sDocStatus "0" for no status filter, and sFltr a list of
    ''' file extensions. The method rewrites the form fields m_sSortBy and m_sOrderBy as a side
    ''' effect.
    ''' </summary>
    Private Sub FillTable(ByVal sTableName As String, ByVal sAddStr As String, ByVal aClientCode() As String, ByVal sDocStatus As String, Optional ByVal sFltr As String = "")

        Dim sSQL As String = ""
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim cmd As SqlClient.SqlCommand = Nothing
        Dim reader As SqlClient.SqlDataReader = Nothing
        ' Records whether the form is frozen, so the outer Catch unfreezes it only when the reader
        ' loop failed partway through.
        Dim bFrozen As Boolean = False

        Try

            ' Qualifies SAP tables with the company database, so a company database named X gives
            ' "[X].dbo.".
            Dim PrefixDB As String = "[" & (oAppSBO.Company.DatabaseName & "].dbo.")

            ' Defaults are the marketing-document column names; the table checks below replace
            ' them where a table stores client, date or number elsewhere.
            Dim sCardName = "sap.CardName"
            Dim sCardCode = "sap.CardCode"
            Dim sDocDate = "sap.DocDate"
            Dim sDocNum = "sap.DocNum"
            Dim sJournalTable = ""
            ' Journal entries are read from their line table, where ShortName holds the client
            ' code, and the client name comes from OCRD (alias ref). UseNum picks TransId or
            ' Number as the document number.
            If sTableName = "OJDT" Then
                sCardName = "ref.CardName"
                If Not oConfigTable.UseNum = "Y" Then
                    sDocNum = "sap.TransId"
                Else
                    sDocNum = "sap.Number"
                End If
                sCardCode = "sap.ShortName"
                sDocDate = "sap.RefDate"
                sJournalTable = "JDT1"
            End If
            If sTableName = "OSCL" Then 'Complaints
                sCardName = "sap.custmrName"
                sCardCode = "sap.customer"
                sDocDate = "sap.CreateDate"
            End If
            If sTableName = "OCTR" Then
                sCardCode = "sap.CstmrCode"
                sCardName = "sap.CstmrName"
                sDocDate = "sap.StartDate"
                sDocNum = "sap.ContractID"
            End If
            If sTableName = "OIPF" Then
                ' Unfortunately in OIPF, there is no CardName, so we have to change from OCRD anyway:
                sCardName = "sap.SuppName"
            End If

            ' OCLG supplies only the code here, so both the client code and client name columns
            ' show CardCode.
            If sTableName = "OCLG" Then
                sCardName = "sap.CardCode"
                sCardCode = "sap.CardCode"
                sDocDate = "sap.CntctDate"
            End If

            If sTableName = "OOPR" Then
                sDocDate = "sap.OpenDate"
                sDocNum = "sap.OpprId"
            End If

            Dim sOrderByStr = ""

            ' Now set the field according to combo selection
            If m_sSortBy = "" Then

                ' With no sort chosen yet, the sort is ascending by document number for journals
                ' and by client code for every other table.
                If sTableName = "OJDT" Then
                    m_sSortBy = sDocNum
                Else
                    m_sSortBy = sCardCode
                End If
                m_sOrderBy = "ASC"
                sOrderByStr = m_sSortBy & " " & m_sOrderBy
            Else

                ' Each case matches a grid column title, in Hebrew or as oLng gives it. A title that
                ' matches nothing sorts by client code, or by document number for OJDT.
                Select Case m_sSortBy
                    Case "נתיב", oLng("Path", "Path")
                        m_sSortBy = "syletor.[Path]"
                    Case "תאריך", oLng("Date", "Date")
                        m_sSortBy = sDocDate
                    Case "תיאור", oLng("Description", "Description")
                        m_sSortBy = "syletor.[Description]"
                    Case "הערות", oLng("Remarks", "Remarks")
                        m_sSortBy = "syletor.[Remarks]"
                    Case "מספר", oLng("docnum", "Document Number")
                        m_sSortBy = sDocNum
                    Case "לקוח", oLng("client", "Client Number")
                        If sTableName = "OJDT" Then
                            m_sSortBy = sDocNum
                        Else
                            m_sSortBy = sCardCode
                        End If
                    Case "שם לקוח", oLng("clname", "Client Name")
                        If sTableName = "OJDT" Then
                            m_sSortBy = sDocNum
                        Else
                            m_sSortBy = sCardName
                        End If
                    Case Else
                        If sTableName = "OJDT" Then
                            m_sSortBy = sDocNum
                        Else
                            m_sSortBy = sCardCode
                        End If
                End Select

                ' Any value other than DESC, in any letter case, becomes ASC, so only those two
                ' words ever reach the SQL.
                If Not String.Equals(m_sOrderBy, "DESC", StringComparison.OrdinalIgnoreCase) Then
                    m_sOrderBy = "ASC"
                End If

                ' Any other sort column gets the document number as a tie-breaker. For example,
                ' sorting OINV by date descending gives "sap.DocDate DESC,sap.DocNum DESC".
                If m_sSortBy = sDocNum Then
                    sOrderByStr = m_sSortBy & " " & m_sOrderBy
                Else
                    sOrderByStr = m_sSortBy & " " & m_sOrderBy & "," & sDocNum & " " & m_sOrderBy
                End If

            End If

            ' When Check3 is checked, the queries below right-join the SAP rows, so documents with
            ' no matching syletor row still appear and ISNULL blanks their file columns.
            Dim oChkWithoutFiles As SAPbouiCOM.CheckBox = oForm.Items.Item("Check3").Specific

            ' When sAddStr is given, the SAP table is wrapped in a derived table filtered by it.
            ' The derived table keeps the alias sap, so every sap.* reference still works.
            Dim sJoinStr = ""
            If sTableName = "OJDT" Then
                sJoinStr = PrefixDB & sJournalTable & " as sap "
                If sAddStr <> "" Then
                    sJoinStr = "(SELECT * FROM " & PrefixDB & sJournalTable & " as sap WHERE " & sAddStr & ") as sap "
                End If
            Else
                sJoinStr = PrefixDB & sTableName & " as sap "
                If sAddStr <> "" Then
                    sJoinStr = "(SELECT * FROM " & PrefixDB & sTableName & " as sap WHERE " & sAddStr & ") as sap "
                End If
            End If
            If sTableName = "OJDT" Then
                If oChkWithoutFiles.Checked Then
                    ' Comma-joins OCRD with the right join. The row_number uses the same ordering
                    ' as the final ORDER BY, so # follows the displayed order.
                    sSQL = "SELECT convert(nvarchar(10), row_number() over (ORDER BY " & sOrderByStr & ")) as [#], ISNULL(syletor.[Path] ,N'') as [" & oLng("Path", "Path") & "], " & sDocDate & " as [" & oLng("Date", "Date") & "], ISNULL(syletor.[Description],N'') as [" & oLng("Description", "Description") & "], ISNULL(syletor.[Remarks],N'') as [" & oLng("Remarks", "Remarks") & "] , " & sDocNum & " as [" & oLng("docnum", "Document Number") & "], N'" & oConfig(sTableName) & "' as [" & oLng("doctype", "Document Type") & "] , " & sCardCode & " as [" & oLng("client", "Client Number") & "], " & sCardName & " as [" & oLng("clname", "Client Name") & "] FROM " & PrefixDB & "OCRD as ref , " & m_sSyletorDB & "[" & m_sTableName & "] as syletor Right Join " & sJoinStr & "ON syletor.DocNumber LIKE " & oConfig.TableNameToItemName(sTableName) & " AND syletor.DocTable LIKE N'" & sTableName & "' "
                Else
                    ' Reads JDT1 directly instead of sJoinStr, so sAddStr reaches this query only
                    ' through the AND added later. The number column here is the sap column named
                    ' by TableNameToItemName.
                    sSQL = "SELECT convert(nvarchar(10), row_number() over (ORDER BY " & sOrderByStr & ")) as [#], syletor.[Path] as [" & oLng("Path", "Path") & "], " & sDocDate & " as [" & oLng("Date", "Date") & "], syletor.[Description] as [" & oLng("Description", "Description") & "], syletor.[Remarks] as [" & oLng("Remarks", "Remarks") & "] ,sap." & oConfig.TableNameToItemName(sTableName) & " as [" & oLng("docnum", "Document Number") & "] , N'" & oConfig(sTableName) & "' as [" & oLng("doctype", "Document Type") & "] , " & sCardCode & " as [" & oLng("client", "Client Number") & "], " & sCardName & " as [" & oLng("clname", "Client Name") & "] FROM " & m_sSyletorDB & "[" & m_sTableName & "] as syletor, " & PrefixDB & sJournalTable & " as sap , " & PrefixDB & "OCRD as ref  WHERE sap.ShortName = ref.CardCode And syletor.DocNumber LIKE " & oConfig.TableNameToItemName(sTableName) & " And syletor.DocTable LIKE N'" & sTableName & "'"
                End If
            Else
                If oChkWithoutFiles.Checked Then
                    sSQL = "SELECT convert(nvarchar(10), row_number() over (ORDER BY " & sOrderByStr & ")) as [#], ISNULL(syletor.[Path] ,N'') as [" & oLng("Path", "Path") & "], " & sDocDate & " as [" & oLng("Date", "Date") & "], ISNULL(syletor.[Description],N'') as [" & oLng("Description", "Description") & "], ISNULL(syletor.[Remarks],N'') as [" & oLng("Remarks", "Remarks") & "] , " & sDocNum & " as [" & oLng("docnum", "Document Number") & "], N'" & oConfig(sTableName) & "' as [" & oLng("doctype", "Document Type") & "] , " & sCardCode & " as [" & oLng("client", "Client Number") & "], " & sCardName & " as [" & oLng("clname", "Client Name") & "] FROM " & m_sSyletorDB & "[" & m_sTableName & "] as syletor Right Join " & sJoinStr & "ON syletor.DocNumber LIKE " & oConfig.TableNameToItemName(sTableName) & " AND syletor.DocTable LIKE N'" & sTableName & "' "
                Else
                    sSQL = "SELECT convert(nvarchar(10), row_number() over (ORDER BY " & sOrderByStr & ")) as [#], syletor.[Path] as [" & oLng("Path", "Path") & "], " & sDocDate & " as [" & oLng("Date", "Date") & "], syletor.[Description] as [" & oLng("Description", "Description") & "], syletor.[Remarks] as [" & oLng("Remarks", "Remarks") & "] ,sap." & oConfig.TableNameToItemName(sTableName) & " as [" & oLng("docnum", "Document Number") & "] , N'" & oConfig(sTableName) & "' as [" & oLng("doctype", "Document Type") & "] , " & sCardCode & " as [" & oLng("client", "Client Number") & "], " & sCardName & " as [" & oLng("clname", "Client Name") & "] FROM " & m_sSyletorDB & "[" & m_sTableName & "] as syletor, " & PrefixDB & sTableName & " as sap WHERE syletor.DocNumber LIKE " & oConfig.TableNameToItemName(sTableName) & " And syletor.DocTable LIKE N'" & sTableName & "'"
                End If
            End If

            ' The right-join queries have no WHERE yet, so they start one here, and the conditions
            ' added below do not land in the join's ON clause. The inner-join ones already have a
            ' WHERE, so every condition continues it with AND.
            If oChkWithoutFiles.Checked Then
                If sTableName = "OJDT" Then
                    sSQL = sSQL & " WHERE ref.CardCode =  sap.ShortName"
                Else
                    ' "1 = 1" opens the WHERE so every following condition can start with AND.
                    sSQL = sSQL & " WHERE 1 = 1"
                End If
            End If

            Dim oChkAllClients As SAPbouiCOM.CheckBox = oForm.Items.Item("Check2").Specific
            ' Filters by client only when Check2 is unchecked and enabled. For codes {"C1", "C'2"}
            ' it appends " AND (sap.CardCode LIKE N'C1' OR sap.CardCode LIKE N'C''2')".
            If oChkAllClients.Checked = False And oForm.Items.Item("Check2").Enabled = True Then
                sSQL = sSQL & " AND ("

                For i As Long = 0 To aClientCode.Length - 1
                    Dim str As String = aClientCode(i)
                    ' Doubles single quotes so a code containing one stays inside its SQL string
                    ' literal.
                    str = str.Replace("'", "''")
                    sSQL = sSQL & sCardCode & " LIKE N'" & str & "'"
                    If i < aClientCode.Length - 1 Then
                        sSQL = sSQL & " OR "
                    Else
                        sSQL = sSQL & ")"
                    End If
                Next
            End If

            If sAddStr <> "" Then
                sSQL = sSQL & " AND " & sAddStr
            End If

            ' Resets the data table to the full column set, including client columns, before any
            ' rows are loaded.
            BuildColumns(True)

            oDataTable.Rows.Clear()

            Dim sPathStr As String = ""

            If sFltr.Length > 0 Then
                ' Splits on ; , . and *, so "*.pdf;doc" yields "pdf" and "doc", which become Path
                ' LIKE '%.pdf' OR Path LIKE '%.doc'.
                Dim aPath() As String = sFltr.Split(New String() {";", ",", ".", "*"}, StringSplitOptions.RemoveEmptyEntries)

                Dim bIsFirst As Boolean = True

                For Each oneStr In aPath

                    If bIsFirst Then
                        sPathStr = sPathStr & " syletor.Path LIKE '%." & oneStr.Replace("'", "''") & "'"
                        bIsFirst = False
                    Else
                        sPathStr = sPathStr & " OR syletor.Path LIKE '%." & oneStr.Replace("'", "''") & "'"
                    End If

                Next
            End If

            ' The parentheses keep the OR chain from binding to the ANDs before it.
            If sPathStr.Length > 0 Then
                sSQL = sSQL & " AND (" & sPathStr & ")"
            End If

            'מטפל במקרה של OSCL (פניות שירות)
            If sDocStatus <> "0" Then
                ' sDocStatus is not "0" here. OSCL is filtered on status, and OCLG maps "C" to
                ' Closed = Y and every other value to N.
                If sTableName = "OSCL" Then
                    'Complaints don't have closed field but they do have status
                    sSQL &= " AND status like N'" & sDocStatus.Replace("'", "''") & "'"
                ElseIf sTableName = "OCLG" Then
                    If sDocStatus = "C" Then
                        sSQL &= " AND Closed like N'Y'"
                    Else
                        sSQL &= " AND Closed like N'N'"
                    End If
                Else
                    ' Tables in this list get no status filter; all others are filtered on
                    ' DocStatus.
                    If (Not sTableName = "OJDT" And Not sTableName = "ORCT" And Not sTableName = "OCTR" And Not sTableName = "OOPR" And Not sTableName = "OVPM" And Not sTableName = "OSCL" And Not sTableName = "OCLG") Then
                        sSQL &= " AND DocStatus like N'" & sDocStatus.Replace("'", "''") & "'"
                    End If
                End If

            End If

            ' Uses the same ordering string as the row_number expression, so row numbers and row
            ' order agree.
            sSQL &= " ORDER BY " & sOrderByStr

            ' Opened before ExecuteQuery but used only by the fallback reader below.
            cn = New SqlClient.SqlConnection(SAPConnectionString)
            cn.Open()

            Try
                ' Fills oDataTable, which BuildColumns has already bound to the grid. Any
                ' exception sends the load down the reader path below.
                oDataTable.ExecuteQuery(sSQL)
            Catch exc As Exception

                ' Restores the fixed column layout before rows are copied in by hand.
                BuildColumns(True)

                cmd = New SqlClient.SqlCommand(sSQL, cn)
                ' CloseConnection makes closing the reader also close cn.
                reader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                Dim iRows As Long = 0

                ' Freezing the form stops the grid from redrawing while rows are added one by one.
                oForm.Freeze(True)
                bFrozen = True
                oDataTable.Rows.Clear()
                While reader.Read
                    oDataTable.Rows.Add(1)
                    ' Reader fields are looked up by the localized aliases used in the SELECT, and
                    ' data table columns by the fixed internal names from BuildColumns.
                    oDataTable.Columns("#").Cells(iRows).Value = reader("#").ToString
                    oDataTable.Columns("Path").Cells(iRows).Value = reader(oLng("Path", "Path"))
                    oDataTable.Columns("Date").Cells(iRows).Value = reader(oLng("Date", "Date"))
                    oDataTable.Columns("Description").Cells(iRows).Value = reader(oLng("Description", "Description"))
                    oDataTable.Columns("Remarks").Cells(iRows).Value = reader(oLng("Remarks", "Remarks"))
                    oDataTable.Columns("DocType").Cells(iRows).Value = reader(oLng("doctype", "Document Type"))
                    oDataTable.Columns("DocNum").Cells(iRows).Value = reader(oLng("docnum", "Document Number"))
                    oDataTable.Columns("CardCode").Cells(iRows).Value = reader(oLng("client", "Client Number"))
                    oDataTable.Columns("CardName").Cells(iRows).Value = reader(oLng("clname", "Client Name"))
                    iRows += 1
                End While

                reader.Close()
                oForm.Freeze(False)
                bFrozen = False

                LogInfo("ClientRepForm::FillTable: After execute query : " & iRows & " entries")
                cn.Close()
                ' Empties the connection pool for this connection string, so the pooled
                ' connections are not reused.
                SqlClient.SqlConnection.ClearPool(cn)

                oGrid.AutoResizeColumns()
            End Try

        Catch exx As Exception
            ' Unfreezes only if the failure happened between Freeze(True) and Freeze(False) in the
            ' reader loop.
            If bFrozen Then
                oForm.Freeze(False)
            End If
            LogInfo("Error in sub ClientRepForm::FillTable: " & exx.Message & vbNewLine & "SQL Query : " & sSQL)
            oAppSBO.SetStatusBarMessage("Error : " & exx.Message, 5, True)
        Finally
            ' Receives all three objects, which may still be Nothing if the failure came before
            ' they were created.
            Cleanup(reader, cmd, cn)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the data table with alphanumeric columns of length 254; bClient adds the client
    ''' code and name columns. It binds the table to the grid, then sets each column's type,
    ''' visibility and caption. oLng gets the column's UniqueID as its key and an English default.
    ''' </summary>
    Private Sub BuildColumns(ByVal bClient As Boolean)

        ' Any failure jumps to L0, which reports it and leaves the columns as far as they were
        ' built.
        On Error GoTo L0

        oDataTable.Clear()

        oDataTable.Columns.Add("#", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oDataTable.Columns.Add("Path", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oDataTable.Columns.Add("Date", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oDataTable.Columns.Add("Description", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oDataTable.Columns.Add("Remarks", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oDataTable.Columns.Add("DocNum", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oDataTable.Columns.Add("DocType", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        If bClient Then
            oDataTable.Columns.Add("CardCode", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
            oDataTable.Columns.Add("CardName", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        End If

        ' Binding must come before the Columns.Item lookups, because the grid's columns come from
        ' the data table.
        oGrid.DataTable = oDataTable

        Dim oColumn As SAPbouiCOM.GridColumn

        oColumn = oGrid.Columns.Item("Path")
        oColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oColumn.TitleObject.Caption = oLng(oColumn.UniqueID, "Path")
        oColumn.Visible = True

        oColumn = oGrid.Columns.Item("Date")
        oColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oColumn.TitleObject.Caption = oLng(oColumn.UniqueID, "Date")
        oColumn.Visible = True

        oColumn = oGrid.Columns.Item("Description")
        oColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oColumn.TitleObject.Caption = oLng(oColumn.UniqueID, "description")
        oColumn.Visible = True

        oColumn = oGrid.Columns.Item("Remarks")
        oColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oColumn.TitleObject.Caption = oLng(oColumn.UniqueID, "remarks")
        oColumn.Visible = True

        oColumn = oGrid.Columns.Item("DocNum")
        oColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oColumn.TitleObject.Caption = oLng(oColumn.UniqueID, "docnum")
        oColumn.Visible = True

        oColumn = oGrid.Columns.Item("DocType")
        oColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oColumn.TitleObject.Caption = oLng(oColumn.UniqueID, "doctype")
        oColumn.Visible = True


        If bClient Then
            oColumn = oGrid.Columns.Item("CardCode")
            oColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
            oColumn.TitleObject.Caption = oLng(oColumn.UniqueID, "client")
            oColumn.Visible = True

            oColumn = oGrid.Columns.Item("CardName")
            oColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
            oColumn.TitleObject.Caption = oLng(oColumn.UniqueID, "clname")
            oColumn.Visible = True
        End If

        ' The row-number column keeps a fixed "#" caption instead of a localized one.
        oColumn = oGrid.Columns.Item("#")
        oColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oColumn.TitleObject.Caption = "#"
        oColumn.Visible = True

        Exit Sub

L0:
        ' Shows the error in the status bar for about five seconds as an error message and also
        ' writes it to the log.
        oAppSBO.SetStatusBarMessage("Error : " & Err().Description, 5, True)
        LogInfo("Error in sub RepForm::BuildColumns: " & Err.Description)

    End Sub

#End Region

End Class
End Namespace
