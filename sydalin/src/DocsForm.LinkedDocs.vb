' Builds SQL text that gathers rows of a custom document table for every document linked to a
' starting document. Links are followed forward through target links (GetTarget) and backward
' through base links (GetBase). Each method reads the distinct linked type and entry pairs from
' the document's line table and emits a UNION SELECT fragment for each linked document. It then
' calls itself on that document and appends the fragments it returns. The bSQL flag selects
' SqlClient with dbo-qualified names, or ODBC with quoted, schema-qualified upper-case names; both
' read SAPConnectionString and oAppSBO. IsDraft separately checks a form's status combo.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Threading.Thread


Namespace sydalin
Partial Friend Class DocsForm


#Region "Fields"


#End Region

#Region "Properties"

#End Region

#Region "Methods"


    ''' <summary>
    ''' Returns a string of zero or more " UNION SELECT ..." fragments, one for each forward-linked
    ''' document reachable from sDocEntry in header table sTabName, deepest links included. Because
    ''' the string starts with " UNION", it can only be appended after a SELECT over the same custom
    ''' table, never run alone. With no targets the result is an empty string.
    ''' </summary>
    Private Function GetTarget(ByVal sDocEntry As String, ByVal sTabName As String, ByVal sSyletorTable As String) As String
        Dim Targets As String
        Dim sSyletorQuery As String = ""
        Dim sQuery As String = ""

        Dim sLineTable As Object
        ' The line table name is the header name minus its first character plus "1", so "OINV"
        ' gives "INV1". This runs outside the Try, so an empty sTabName throws to the caller
        ' instead of being logged.
        sLineTable = sTabName.Substring(1) & "1"

        If bSQL = True Then
            Dim sLinkedTable As String
            Dim oConnection As SqlConnection = Nothing
            Dim oCommand As SqlCommand = Nothing
            Dim oDataReader As SqlDataReader = Nothing
            Try
                With Me
                    oConnection = New SqlConnection(SAPConnectionString)
                    oConnection.Open()
                    ' DISTINCT collapses many lines pointing at the same target document into one
                    ' row, so each linked document yields one fragment and one recursive call.
                    ' TargetType > 0 drops lines that were never copied forward.
                    sQuery = "SELECT DISTINCT " & sLineTable & ".TrgetEntry, " & sLineTable & ".TargetType FROM " & sLineTable & "," & sTabName & " WHERE " & sLineTable & ".DocEntry = " & sTabName & ".DocEntry AND " & sTabName & ".DocEntry = @DocEntry AND  " & sLineTable & ".TargetType >0"
                    Write2Log("DocsForm::GetTarget: SQL Query : " & sQuery)
                    oCommand = New SqlCommand(sQuery, oConnection)
                    ' A Nothing entry is sent as an empty string rather than DBNull.
                    oCommand.Parameters.AddWithValue("@DocEntry", If(sDocEntry, ""))
                    ' CloseConnection ties the connection's lifetime to the reader. While this
                    ' reader is still open, each recursive call opens its own connection, so a
                    ' chain of n documents holds up to n connections at once.
                    oDataReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)
                    Dim RecCount As Long = 1
                    While (oDataReader.Read)

                        Dim sLinkedEntry As String = oDataReader.Item("TrgetEntry")
                        Dim sTargetType As String = oDataReader.Item("TargetType")
                        ' Turns the numeric object type into the header table name used both for
                        ' the join and for the DocTable filter. Any code not listed hits Continue
                        ' While, so that line adds no fragment and no recursion.
                        Select Case sTargetType
                            Case "13" 'A/R Invoice
                                sTargetType = "OINV"
                            Case "14" 'A/R Credit Memos 
                                sTargetType = "ORIN"
                            Case "15" 'Delivery
                                sTargetType = "ODLN"
                            Case "16" 'Returns
                                sTargetType = "ORDN"
                            Case "17" 'Sales Orders
                                sTargetType = "ORDR"
                            Case "18" 'A/P Invoice
                                sTargetType = "OPCH"
                            Case "19" 'A/P Credit Memos
                                sTargetType = "ORPC"
                            Case "20" 'Goods Receipt PO
                                sTargetType = "OPDN"
                            Case "21" 'Goods Returns
                                sTargetType = "ORPD"
                            Case "22" 'Purchase Orders
                                sTargetType = "OPOR"
                            Case "23" 'Sales Quotations
                                sTargetType = "OQUT"
                            Case "540000006" 'Purchase Quotations
                                sTargetType = "OPQT"
                            Case "1470000113" 'Purchase Request
                                sTargetType = "OPRQ"
                            Case Else
                                Continue While
                        End Select
                        ' Three-part name, so the header table resolves in the company database
                        ' even when the connection's current database differs.
                        sLinkedTable = oAppSBO.Company.DatabaseName & ".dbo." & sTargetType

                        ' Matches custom rows to the linked header by document number and
                        ' restricts them by DocTable. This stops rows of another document type
                        ' that shares the same number. DocNum is cast to varchar(10) because
                        ' DocNumber is compared as text.
                        sSyletorQuery = sSyletorQuery & " UNION SELECT " & sSyletorTable & ".* FROM " & sSyletorTable & "," & sLinkedTable & " WHERE DocNumber = cast(DocNum as varchar(10)) And DocEntry = " & sLinkedEntry & " AND DocTable = N'" & sTargetType & "' "

                        ' Depth first: a fragment is always followed by the fragments of that
                        ' document's own targets. For example, for an order delivered and then
                        ' invoiced, the result is the delivery fragment, then the invoice
                        ' fragment.
                        Targets = GetTarget(sLinkedEntry, sTargetType, sSyletorTable)

                        If Targets.Length > 0 Then
                            sSyletorQuery = sSyletorQuery & Targets
                        End If
                    End While
                    oDataReader.Close()
                    ' Empties the connection pool for this connection string after each call.
                    SqlConnection.ClearPool(oConnection)
                End With
            Catch ex As Exception
                ' On any failure the error and the last query are logged, and the fragments
                ' gathered so far are still returned. Since fragments are appended whole, the
                ' partial string remains a sequence of complete UNION clauses.
                LogInfo("Error in sub DocsForm::GetTarget: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
            Finally
                Cleanup(oDataReader, oCommand, oConnection)
            End Try
        Else
            Dim sLinkedTable As String
            Dim oConnection As OdbcConnection = Nothing
            Dim oCommand As OdbcCommand = Nothing
            Dim oDataReader As OdbcDataReader = Nothing
            Try
                With Me
                    oConnection = New OdbcConnection(SAPConnectionString)
                    oConnection.Open()
                    ' Upper-cased because it is used inside double-quoted identifiers, which are
                    ' case-sensitive in this branch.
                    Dim sSBOCompanyName As String = oAppSBO.Company.DatabaseName.ToUpper
                    ' Same lookup as the SqlClient branch. Here every identifier is quoted and
                    ' both tables are qualified with the company schema, and the entry is bound to
                    ' the positional "?" marker.
                    sQuery = "SELECT DISTINCT """ & sLineTable & """.""TrgetEntry"",""" & sLineTable & """.""TargetType"" FROM """ & sSBOCompanyName & """.""" & sLineTable & """,""" & sSBOCompanyName & """.""" & sTabName & """ WHERE """ & sLineTable & """.""DocEntry"" = """ & sTabName & """.""DocEntry"" AND """ & sTabName & """.""DocEntry"" = ? AND ""TargetType"" >0"
                    LogInfo("DocsForm::GetTarget: SQL Query : " & sQuery)
                    oCommand = New OdbcCommand(sQuery, oConnection)
                    oCommand.Parameters.AddWithValue("?", If(sDocEntry, ""))
                    oDataReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)
                    Dim RecCount As Long = 1
                    While (oDataReader.Read)

                        Dim sLinkedEntry As String = oDataReader.Item("TrgetEntry")
                        Dim sTargetType As String = oDataReader.Item("TargetType")
                        ' This branch maps only codes 13 through 23. Rows with any other type
                        ' code, including the two longer codes handled in the SqlClient branch,
                        ' are skipped here.
                        Select Case sTargetType
                            Case "13" 'A/R Invoice
                                sTargetType = "OINV"
                            Case "14" 'A/R Credit Memos 
                                sTargetType = "ORIN"
                            Case "15" 'Delivery
                                sTargetType = "ODLN"
                            Case "16" 'Returns
                                sTargetType = "ORDN"
                            Case "17" 'Sales Orders
                                sTargetType = "ORDR"
                            Case "18" 'A/P Invoice
                                sTargetType = "OPCH"
                            Case "19" 'A/P Credit Memos
                                sTargetType = "ORPC"
                            Case "20" 'Goods Receipt PO
                                sTargetType = "OPDN"
                            Case "21" 'Goods Returns
                                sTargetType = "ORPD"
                            Case "22" 'Purchase Orders
                                sTargetType = "OPOR"
                            Case "23" 'Sales Quotations
                                sTargetType = "OQUT"
                            Case Else
                                Continue While
                        End Select
                        ' Builds a quoted "SCHEMA"."TABLE" name from the upper-cased company
                        ' database and the mapped header table.
                        sLinkedTable = """" & oAppSBO.Company.DatabaseName.ToUpper() & """.""" & sTargetType & """"
                        ' The custom table is qualified with sSyletorDB only on HANA. In the SQL
                        ' Server branch it resolves in the connection's current database.
                        sSyletorQuery = sSyletorQuery & " UNION SELECT " & sSyletorTable & ".* FROM """ & sSyletorDB.ToUpper & """.""" & sSyletorTable & """," & sLinkedTable & " WHERE ""DOCNUMBER"" = ""DocNum"" And ""DocEntry"" = " & sLinkedEntry & " AND ""DOCTABLE"" = N'" & sTargetType & "' "

                        Targets = GetTarget(sLinkedEntry, sTargetType, sSyletorTable)

                        If Targets.Length > 0 Then
                            sSyletorQuery = sSyletorQuery & Targets
                        End If
                    End While
                    oDataReader.Close()
                End With
            Catch ex As Exception
                LogInfo("Error in sub DocsForm::GetTarget: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
            Finally
                Cleanup(oDataReader, oCommand, oConnection)
            End Try
        End If
        ' Returns the accumulated fragments, or an empty string if nothing was linked or the query
        ' failed before the first row.
        Return sSyletorQuery
    End Function

    ''' <summary>
    ''' Mirror of GetTarget that walks backward through BaseType and BaseEntry on the line table. It
    ''' returns UNION fragments for every source document, its sources, and so on. The same
    ''' line-table naming rule, DISTINCT de-duplication, skipping of unmapped codes and error
    ''' handling apply.
    ''' </summary>
    Private Function GetBase(ByVal sDocEntry As String, ByVal sTabName As String, ByVal sSyletorTable As String) As String
        Dim Bases As String
        Dim sSyletorQuery As String = ""
        Dim sQuery As String = ""

        Dim sLineTable As Object
        sLineTable = sTabName.Substring(1) & "1"

        If bSQL = True Then
            Dim sLinkedTable As Object
            Dim oConnection As SqlConnection = Nothing
            Dim oCommand As SqlCommand = Nothing
            Dim oDataReader As SqlDataReader = Nothing
            Try
                With Me
                    oConnection = New SqlConnection(SAPConnectionString)
                    oConnection.Open()
                    ' BaseType > 0 keeps only lines that were copied from another document.
                    ' DISTINCT gives one row per source document even when many lines came from
                    ' it.
                    sQuery = "SELECT DISTINCT   " & sLineTable & ".BaseType,  " & sLineTable & ".BaseEntry FROM " & sLineTable & "," & sTabName & " WHERE " & sLineTable & ".DocEntry = " & sTabName & ".DocEntry AND " & sTabName & ".DocEntry = @DocEntry AND  " & sLineTable & ".BaseType >0"
                    oCommand = New SqlCommand(sQuery, oConnection)
                    oCommand.Parameters.AddWithValue("@DocEntry", If(sDocEntry, ""))
                    Write2Log("DocsForm::GetBase: SQL Query : " & sQuery)
                    oDataReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)
                    Dim RecCount As Long = 1
                    While (oDataReader.Read)

                        Dim sLinkedEntry As String = oDataReader.Item("BaseEntry")
                        Dim sBaseType As String = oDataReader.Item("BaseType")
                        ' Maps the base object code to its header table name. Unlisted codes go to
                        ' Continue While and are ignored.
                        Select Case sBaseType
                            Case "13" 'A/R Invoice
                                sBaseType = "OINV"
                            Case "14" 'A/R Credit Memos 
                                sBaseType = "ORIN"
                            Case "15" 'Delivery
                                sBaseType = "ODLN"
                            Case "16" 'Returns
                                sBaseType = "ORDN"
                            Case "17" 'Sales Orders
                                sBaseType = "ORDR"
                            Case "18" 'A/P Invoice
                                sBaseType = "OPCH"
                            Case "19" 'A/P Credit Memos
                                sBaseType = "ORPC"
                            Case "20" 'Goods Receipt PO
                                sBaseType = "OPDN"
                            Case "21" 'Goods Returns
                                sBaseType = "ORPD"
                            Case "22" 'Purchase Orders
                                sBaseType = "OPOR"
                            Case "23" 'Sales Quotations
                                sBaseType = "OQUT"
                            Case "540000006" 'Purchase Quotations
                                sBaseType = "OPQT"
                            Case "1470000113" 'Purchase Request
                                sBaseType = "OPRQ"
                            Case Else
                                Continue While
                        End Select
                        sLinkedTable = oAppSBO.Company.DatabaseName & ".dbo." & sBaseType
                        ' The fragment joins the custom table to the source document's header by
                        ' number and limits it to rows tagged with that table name.
                        sSyletorQuery = sSyletorQuery & " UNION SELECT " & sSyletorTable & ".* FROM " & sSyletorTable & "," & sLinkedTable & " WHERE DocNumber = cast(DocNum as varchar(10)) And DocEntry = " & sLinkedEntry & " AND DocTable = N'" & sBaseType & "' "

                        ' Recursing on the source document appends its own bases after this
                        ' fragment. For example, for an invoice based on a delivery based on an
                        ' order, the result is the delivery fragment, then the order fragment.
                        Bases = GetBase(sLinkedEntry, sBaseType, sSyletorTable)
                        If Bases.Length > 0 Then
                            sSyletorQuery = sSyletorQuery & Bases
                        End If
                    End While
                    oDataReader.Close()
                    ' As in GetTarget, the pool for this connection string is cleared before
                    ' returning.
                    SqlConnection.ClearPool(oConnection)
                End With
            Catch ex As Exception
                LogInfo("Error in sub DocsForm::GetBase: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
            Finally
                Cleanup(oDataReader, oCommand, oConnection)
            End Try

        Else
            Dim sLinkedTable As String
            Dim oConnection As OdbcConnection = Nothing
            Dim oCommand As OdbcCommand = Nothing
            Dim oDataReader As OdbcDataReader = Nothing
            Try
                With Me
                    oConnection = New OdbcConnection(SAPConnectionString)
                    oConnection.Open()
                    Dim sSBOCompanyName As String = oAppSBO.Company.DatabaseName.ToUpper
                    ' Unlike the GetTarget ODBC query, the BaseType filter here is qualified with
                    ' the line table name.
                    sQuery = "SELECT DISTINCT """ & sLineTable & """.""BaseType"",""" & sLineTable & """.""BaseEntry"" FROM """ & sSBOCompanyName & """.""" & sLineTable & """,""" & sSBOCompanyName & """.""" & sTabName & """ WHERE """ & sLineTable & """.""DocEntry"" = """ & sTabName & """.""DocEntry"" AND """ & sTabName & """.""DocEntry"" = ? AND """ & sLineTable & """.""BaseType"" >0"
                    LogInfo("DocsForm::GetBase: SQL Query : " & sQuery)
                    oCommand = New OdbcCommand(sQuery, oConnection)
                    oCommand.Parameters.AddWithValue("?", If(sDocEntry, ""))

                    oDataReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)
                    Dim RecCount As Long = 1
                    While (oDataReader.Read)

                        Dim sLinkedEntry As String = oDataReader.Item("BaseEntry")
                        Dim sBaseType As String = oDataReader.Item("BaseType")
                        ' Only codes 13 through 23 are mapped in this branch; all other base types
                        ' are skipped.
                        Select Case sBaseType
                            Case "13" 'A/R Invoice
                                sBaseType = "OINV"
                            Case "14" 'A/R Credit Memos 
                                sBaseType = "ORIN"
                            Case "15" 'Delivery
                                sBaseType = "ODLN"
                            Case "16" 'Returns
                                sBaseType = "ORDN"
                            Case "17" 'Sales Orders
                                sBaseType = "ORDR"
                            Case "18" 'A/P Invoice
                                sBaseType = "OPCH"
                            Case "19" 'A/P Credit Memos
                                sBaseType = "ORPC"
                            Case "20" 'Goods Receipt PO
                                sBaseType = "OPDN"
                            Case "21" 'Goods Returns
                                sBaseType = "ORPD"
                            Case "22" 'Purchase Orders
                                sBaseType = "OPOR"
                            Case "23" 'Sales Quotations
                                sBaseType = "OQUT"
                            Case Else
                                Continue While
                        End Select
                        sLinkedTable = """" & oAppSBO.Company.DatabaseName.ToUpper() & """.""" & sBaseType & """"

                        ' The custom table is qualified with the upper-cased sSyletorDB schema.
                        ' DOCNUMBER is compared to DocNum without a cast.
                        sSyletorQuery = sSyletorQuery & " UNION SELECT " & sSyletorTable & ".* FROM """ & sSyletorDB.ToUpper & """.""" & sSyletorTable & """," & sLinkedTable & " WHERE ""DOCNUMBER"" = ""DocNum"" And ""DocEntry"" = " & sLinkedEntry & " AND ""DOCTABLE"" = N'" & sBaseType & "' "

                        ' Same depth-first append as the SqlClient branch. Each nested call opens
                        ' its own ODBC connection while this reader stays open.
                        Bases = GetBase(sLinkedEntry, sBaseType, sSyletorTable)

                        If Bases.Length > 0 Then
                            sSyletorQuery = sSyletorQuery & Bases
                        End If
                    End While
                    oDataReader.Close()
                End With
            Catch ex As Exception
                LogInfo("Error in sub DocsForm::GetBase: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
            Finally
                Cleanup(oDataReader, oCommand, oConnection)
            End Try
        End If
        ' Empty when the document has no mapped base links.
        Return sSyletorQuery
    End Function

    ''' <summary>
    ''' Only the five listed form types are checked. Any other form returns False without touching
    ''' its items. For a listed type, the form must contain item "81", and that item must be a combo
    ''' box with a selection; otherwise the call throws.
    ''' </summary>
    Public Function IsDraft(ByVal oForm As SAPbouiCOM.Form) As Boolean
        Dim bIsDraft As Boolean = False
        If oForm.TypeEx = "139" _
            Or oForm.TypeEx = "143" _
            Or oForm.TypeEx = "141" _
            Or oForm.TypeEx = "181" _
            Or oForm.TypeEx = "179" Then
            Dim oItem As SAPbouiCOM.Item
            Dim oCombo As SAPbouiCOM.ComboBox
            Dim sSelected As String
            oItem = oForm.Items.Item("81")
            oCombo = oItem.Specific
            ' The check compares the value of the selected valid value, not its description.
            sSelected = oCombo.Selected.Value
            ' Only the value "6" counts as draft; every other selection leaves the result False.
            If sSelected = "6" Then
                bIsDraft = True
            End If
        End If
        Return bIsDraft
    End Function

#End Region

End Class
End Namespace
