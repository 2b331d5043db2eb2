' Builds and shows a document-list form tied to a host form, and turns the key of a record open in
' another form into a database entry key. The constructor stores the application, configuration
' and connection strings in fields, then calls Show, which loads the form, fills it through
' GetDataFromDataSource and makes it visible. FindDataByConfig reads the configuration row for the
' other form's type and collects the identifier from the configured controls. It passes number,
' table and document date to GetDocEntry, which calls GetDateFormat to parse that date with the
' company's format. Each query method branches on bSQL between SqlClient with bracketed names and
' ODBC with quoted upper-case schema names, opening and cleaning up its own connection on every
' call.
Imports System.Globalization
Imports System.Data.SqlClient

Namespace sydalin
Partial Class DocsForm
    Private ERROR_FILE_NOT_FOUND As Integer = 2
    Private ERROR_ACCESS_DENIED As Integer = 5
    ''' <summary>
    ''' Both connection strings come from the constructor; SAPConnectionString is the one every
    ''' query method in this file opens.
    ''' </summary>
    Private ConnectionString As String = ""
    ''' <summary>
    ''' Chooses the SqlClient branch (True) or the ODBC branch (False) in every query method; the
    ''' constructor always overwrites this default.
    ''' </summary>
    Private bSQL As Boolean = True
    Private SAPConnectionString As String = ""
    Private sTableName As String = ""
    Private bOrderDesc As Boolean = False
    Private sLastDoc As String = ""
    Private bLinks As Boolean = False

    ''' <summary>
    ''' Every shared field is assigned before Show is called, because Show and the helpers it
    ''' reaches read oAppSBO, oConfig and the connection strings. Calling Show earlier would run
    ''' them against empty fields.
    ''' </summary>
    Sub New(ByRef app As SAPbouiCOM.Application, ByRef parent As SAPbouiCOM.Form, ByRef oCfg As SyletorInterfaceConfig, ByRef oSBO As SBOHandler, sConStr As String, sSAPConStr As String, sSDB As String,
            SQL As Boolean)

        oAppSBO = app
        oConfig = oCfg
        oCompany = oAppSBO.Company
        oRelatedForm = parent
        oLng = oSBO.TransLang
        oConfigTable = oSBO.ConfigTab
        oHandler = oSBO
        ' The name joins a fixed prefix with the company database name, e.g. database "DEMO" gives
        ' "ScanDocs_DEMO".
        sTableName = "ScanDocs_" & oAppSBO.Company.DatabaseName
        sSyletorDB = sSDB
        bSQL = SQL
        ConnectionString = sConStr
        SAPConnectionString = sSAPConStr
        Show(parent)
    End Sub

    ''' <summary>
    ''' Show can be called again with a new parent to rebind and reload the list. sFuncName records
    ''' the step in progress, so the log names where a failure happened. On any error the form is
    ''' not made visible and nothing is rethrown.
    ''' </summary>
    Public Sub Show(ByRef parent As SAPbouiCOM.Form)
        Dim sFuncName As String = ""
        On Error GoTo L0
        oRelatedForm = parent
        sFuncName = "LoadRegular"
        LoadRegular()

        sFuncName = "GetDataFromDataSource()"
        GetDataFromDataSource("")

        sFuncName = "oForm.Visible = True"
        oForm.Visible = True
        Exit Sub
L0:
        ' The error goes both to the status bar for the user and to the log with the failing step.
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Dim stSql As String = "Error in sub DocsForm::Show: " & sFuncName & " : " & Err.Description
        Globals.LogInfo(stSql)
    End Sub

    ''' <summary>
    ''' Only form types "150" and "134" are translated; any other type returns the input unchanged.
    ''' For those two it returns DocEntry of the row in OITM ("150") or OCRD ("134") whose code
    ''' equals the value. It returns "" when no row matches or the query fails, because sDocEntry is
    ''' still "" then.
    ''' </summary>
    Private Function ReplaceCardId(sOldID As String, sTabType As String) As String
        Dim sDocEntry As String = ""
        If sTabType <> "150" And sTabType <> "134" Then Return sOldID
        ' Single quotes are doubled so the value can sit inside the N'...' literal, e.g. O'Neil
        ' becomes O''Neil.
        sOldID = sOldID.Replace("'", "''")
        Dim sSQL As String = ""

        If bSQL Then
            Dim rec As SqlDataReader = Nothing
            Dim Cmd As SqlCommand = Nothing
            Dim Con As SqlConnection = Nothing
            Try
                Con = New SqlConnection(SAPConnectionString)
                Con.Open()
                Dim sDB As String = "[" & oAppSBO.Company.DatabaseName & "].[dbo]"
                If sTabType = "150" Then
                    ' COLLATE DATABASE_DEFAULT makes the comparison use the database's default
                    ' collation.
                    sSQL = "SELECT DocEntry FROM " & sDB & ".[OITM] WHERE ItemCode COLLATE DATABASE_DEFAULT = N'" & sOldID & "'"
                Else
                    sSQL = "SELECT DocEntry FROM " & sDB & ".[OCRD] WHERE CardCode COLLATE DATABASE_DEFAULT = N'" & sOldID & "'"
                End If
                Dim stSql As String = "DocsForm::ReplaceCardId SQL Query : " & sSQL
                Globals.LogInfo(stSql)
                Cmd = New SqlCommand(sSQL, Con)
                ' With CloseConnection the connection closes when the reader closes. The early
                ' Return "" below still runs the Finally block, so Cleanup releases reader,
                ' command and connection.
                rec = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
                If Not rec.Read Then Return ""
                sDocEntry = rec("DocEntry")
                rec.Close()
                Con.Close()
                SqlConnection.ClearPool(Con)
            Catch ex As Exception
                Dim sEx As String = "Error in sub DocsForm::ReplaceCardId: " & ex.Message & vbNewLine & "SQL Query : " & sSQL
                Globals.LogInfo(sEx)
            Finally
                Globals.Cleanup(rec, Cmd, Con)
            End Try
        Else
            Dim rec As System.Data.Odbc.OdbcDataReader = Nothing
            Dim Cmd As System.Data.Odbc.OdbcCommand = Nothing
            Dim Con As System.Data.Odbc.OdbcConnection = Nothing
            Try
                Con = New System.Data.Odbc.OdbcConnection(SAPConnectionString)
                Con.Open()
                ' In the ODBC branch the schema name is upper-cased and double-quoted, because
                ' quoted identifiers are matched case-sensitively.
                Dim sDB As String = oAppSBO.Company.DatabaseName.ToUpper
                If sTabType = "150" Then
                    sSQL = "SELECT ""DocEntry"" FROM """ & sDB & """.""OITM"" WHERE ""ItemCode"" LIKE N'" & sOldID & "'"
                Else
                    sSQL = "SELECT ""DocEntry"" FROM """ & sDB & """.""OCRD"" WHERE ""CardCode"" LIKE N'" & sOldID & "'"
                End If
                Dim stSql As String = "DocsForm::ReplaceCardId SQL Query : " & sSQL
                Globals.LogInfo(stSql)
                Cmd = New System.Data.Odbc.OdbcCommand(sSQL, Con)
                rec = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
                If Not rec.Read Then Return ""
                sDocEntry = rec("DocEntry")
                rec.Close()
                Con.Close()
            Catch ex As Exception
                Dim sEx As String = "Error in sub DocsForm::ReplaceCardId: " & ex.Message & vbNewLine & "SQL Query : " & sSQL
                Globals.LogInfo(sEx)
            Finally
                Globals.Cleanup(rec, Cmd, Con)
            End Try
        End If
        Return sDocEntry
    End Function

    ''' <summary>
    ''' Returns Nothing when no configuration row exists for the form or when a configured key
    ''' control is not an edit field. Otherwise it returns key, table, date, number and entry. Form
    ''' type "385" picks its configuration from the selection in combo item "14" instead of from the
    ''' form type.
    ''' </summary>
    Private Function FindDataByConfig(ByRef oTabForm As SAPbouiCOM.Form, Optional bDraft As Boolean = False) As FormData
        Dim dr As DataRow = Nothing
        If oTabForm.TypeEx = "385" Then
            Dim bAccountCode As Boolean = False
            Dim fItem As SAPbouiCOM.Item
            Dim combo As SAPbouiCOM.ComboBox
            Dim validValue As SAPbouiCOM.ValidValue

            fItem = oTabForm.Items.Item("14")
            combo = DirectCast(fItem.Specific, SAPbouiCOM.ComboBox)
            validValue = combo.Selected
            ' Selected value "A" chooses the account-code variant of the configuration row.
            If validValue.Value = "A" Then
                bAccountCode = True
            End If
            dr = oConfig.Form2DanaBank(bAccountCode)
        Else
            dr = oConfig.Form2Data(oTabForm.TypeEx, bDraft)
        End If

        If dr Is Nothing Then Return Nothing

        Dim sControlIdKey As String = CStr(dr("IdItem"))
        Dim sIDField As String = ""

        Dim oControl As SAPbouiCOM.Item = Nothing
        ' With several keys, e.g. IdItem "4|8", the values of items "4" and "8" are joined as
        ' "1001|20|". This path does not go through ReplaceCardId.
        If sControlIdKey.Contains("|") Then 'its multi-key
            Dim keys() As String = Split(sControlIdKey, "|") 'get array
            If keys.Length = 0 Then 'yo security
                Dim field As SAPbouiCOM.Item = oTabForm.Items.Item("RecKey")
                If field IsNot Nothing Then
                    Dim text As SAPbouiCOM.EditText = DirectCast(field.Specific, SAPbouiCOM.EditText)
                    sIDField = text.Value
                End If
            Else
                For i As Integer = 0 To keys.Length - 1
                    oControl = oTabForm.Items.Item(keys(i))
                    If oControl.Type <> SAPbouiCOM.BoFormItemTypes.it_EDIT Then Return Nothing
                    sIDField = CStr(sIDField) + CStr(oControl.Specific.Value) + "|"
                Next
                ' Drops the trailing separator: "1001|20|" becomes "1001|20".
                sIDField = sIDField.Substring(0, sIDField.Length - 1)
            End If
        Else
            oControl = oTabForm.Items.Item(dr("IdItem"))
            If oControl.Type <> SAPbouiCOM.BoFormItemTypes.it_EDIT Then Return Nothing
            sIDField = oControl.Specific.Value
            ' A single key goes through ReplaceCardId, so for types "150" and "134" the code typed
            ' in the form becomes the row's DocEntry.
            sIDField = ReplaceCardId(sIDField, oTabForm.TypeEx)
        End If

        Dim Data As New FormData
        Data.ControlKey = CStr(dr("IdItem"))
        Data.TableName = CStr(dr("TableName"))
        Data.DocumentDate = ""
        ' The date comes from item "6" on form type "392" and from item "10" on every other type.
        ' A missing item or a non-edit item leaves DocumentDate as "".
        Try
            Dim fItem As SAPbouiCOM.Item
            If oTabForm.TypeEx = "392" Then
                fItem = oTabForm.Items.Item("6")
            Else
                fItem = oTabForm.Items.Item("10")
            End If
            If fItem.Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Then
                Data.DocumentDate = DirectCast(fItem.Specific, SAPbouiCOM.EditText).String
            End If
        Catch ex As Exception
            'Do nothing
        End Try

        ' For "385" the identifier is taken again from the last key control with dashes removed,
        ' e.g. "12-345" becomes "12345". For "229" the first-column value of the selected matrix
        ' row is used; if several rows are selected the last one wins, and if none is selected the
        ' earlier value stays.
        If oTabForm.TypeEx = "385" Then
            sIDField = Replace(oControl.Specific.Value, "-", "")
        ElseIf oTabForm.TypeEx = "229" Then
            Dim oItem As SAPbouiCOM.Item = oTabForm.Items.Item("8")
            Dim oMatrix As SAPbouiCOM.Matrix = oItem.Specific
            For i As Integer = 1 To oMatrix.Columns.Item(1).Cells.Count
                If oMatrix.IsRowSelected(i) Then
                    sIDField = oMatrix.Columns.Item(1).Cells.Item(i).Specific.Value
                End If
            Next
        End If
        Data.DocumentNumber = sIDField
        ' For drafts the entry is read from the DocEntry of the first DB data source on
        ' oRelatedForm, the parent passed to Show, rather than looked up in the database.
        If bDraft Then
            Data.DocumentEntry = oRelatedForm.DataSources.DBDataSources.Item(0).GetValue("DocEntry", 0)
        Else
            Data.DocumentEntry = GetDocEntry(Data.DocumentNumber, Data.TableName, Data.DocumentDate)
        End If
        Return Data
    End Function

    ''' <summary>
    ''' Re-queries the list with the clicked column's UID; Show passes "" for the initial load.
    ''' </summary>
    Private Sub SortByColumn(ColUID As String)
        GetDataFromDataSource(ColUID)
    End Sub

    ''' <summary>
    ''' Reads the company's date-format code and separator from OADM and maps codes "0" to "5" to
    ''' .NET patterns, e.g. code "1" with separator "." gives "dd.MM.yyyy". An unlisted code is
    ''' returned as read. No row or a failed query returns "", and with several rows the last one
    ''' wins.
    ''' </summary>
    Private Function GetDateFormat() As String
        Dim sErrDesc As String
        Dim sRet As String = String.Empty
        Dim sSQL As String = ""

        If bSQL Then
            Dim rec As SqlDataReader = Nothing
            Dim Cmd As SqlCommand = Nothing
            Dim Con As SqlConnection = Nothing
            Try
                Dim sDB As String = oAppSBO.Company.DatabaseName.ToUpper
                sSQL = "SELECT [DateFormat],[DateSep] FROM [" & sDB & "].[dbo].[OADM]"
                Con = New SqlConnection(SAPConnectionString)
                Con.Open()
                Cmd = New SqlCommand(sSQL, Con)
                rec = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim oCultureInfo As New Globalization.CultureInfo("he-IL")
                ' This switches the calling thread's culture to he-IL, and the change stays after
                ' the method returns. GetDocEntry parses with CultureInfo.CurrentCulture right
                ' after this call, so month names for the "MMMM" pattern (code "5") are read in
                ' that culture.
                System.Threading.Thread.CurrentThread.CurrentCulture = oCultureInfo
                Dim sSep As Object
                While rec.Read
                    sRet = rec("DateFormat")
                    sSep = rec("DateSep")
                    Select Case sRet
                        Case "0"
                            sRet = "dd" & sSep & "MM" & sSep & "yy"
                        Case "1"
                            sRet = "dd" & sSep & "MM" & sSep & "yyyy"
                        Case "2"
                            sRet = "MM" & sSep & "dd" & sSep & "yy"
                        Case "3"
                            sRet = "MM" & sSep & "dd" & sSep & "yyyy"
                        Case "4"
                            sRet = "yyyy" & sSep & "MM" & sSep & "dd"
                        Case "5"
                            sRet = "dd" & sSep & "MMMM" & sSep & "yyyy"
                    End Select
                End While
                rec.Close()
                SqlConnection.ClearPool(Con)
            Catch ex As Exception
                ' Unlike ReplaceCardId, a failure here is also shown on the status bar, and the
                ' method returns whatever sRet held.
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                sErrDesc = "Error in sub DocsForm::GetDataFormat: " & ex.Message & vbNewLine & "SQL Query : " & sSQL
                Globals.LogInfo(sErrDesc)
            Finally
                Globals.Cleanup(rec, Cmd, Con)
            End Try
        Else
            Dim rec As System.Data.Odbc.OdbcDataReader = Nothing
            Dim Cmd As System.Data.Odbc.OdbcCommand = Nothing
            Dim Con As System.Data.Odbc.OdbcConnection = Nothing

            Try
                ' The HANA query also reads the separator, which every pattern here uses.
                sSQL = "SELECT ""DateFormat"", ""DateSep"" FROM """ & oAppSBO.Company.DatabaseName.ToUpper & """.""OADM"""
                Con = New System.Data.Odbc.OdbcConnection(SAPConnectionString)
                Con.Open()
                Cmd = New System.Data.Odbc.OdbcCommand(sSQL, Con)
                rec = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim oCultureInfo As New Globalization.CultureInfo("he-IL")
                System.Threading.Thread.CurrentThread.CurrentCulture = oCultureInfo
                Dim sSep As Object
                While rec.Read
                    sRet = rec("DateFormat")
                    sSep = rec("DateSep")
                    Select Case sRet
                        Case "0"
                            sRet = "dd" & sSep & "MM" & sSep & "yy"
                        Case "1"
                            sRet = "dd" & sSep & "MM" & sSep & "yyyy"
                        Case "2"
                            sRet = "MM" & sSep & "dd" & sSep & "yy"
                        Case "3"
                            sRet = "MM" & sSep & "dd" & sSep & "yyyy"
                        Case "4"
                            sRet = "yyyy" & sSep & "MM" & sSep & "dd"
                        Case "5"
                            sRet = "dd" & sSep & "MMMM" & sSep & "yyyy"
                    End Select
                End While
                rec.Close()
            Catch ex As Exception
                sErrDesc = "Error in sub DocsForm::GetDataFormat: " & ex.Message & vbNewLine & "SQL Query : " & sSQL
                Globals.LogInfo(sErrDesc)
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Finally
                Globals.Cleanup(rec, Cmd, Con)
            End Try
        End If
        Return sRet
    End Function

    ''' <summary>
    ''' The table decides the query. Tables that IsTableA1 accepts are read as "@"-prefixed user
    ''' tables, returning U_Z_Code by Code. OJDT returns TransId by Number and RefDate; every other
    ''' table returns DocEntry by DocNum and DocDate. The document number is bound as a parameter,
    ''' Nothing is sent as "", and with several matching rows the last one read wins.
    ''' </summary>
    Private Function GetDocEntry(sDocNum As String, sTabName As String, sDocDate As String) As String
        Dim sDocEntry As String = ""
        Dim sDB As String = oAppSBO.Company.DatabaseName.ToUpper
        Dim sSQL As String = ""
        Dim sDateFormat As String = GetDateFormat()
        Dim oDate As DateTime
        ' The result of TryParseExact is not checked. For example "15.03.24" with "dd.MM.yy" gives
        ' 2024-03-15, written below as "2024-03-15". A failed parse leaves oDate at
        ' DateTime.MinValue, written as "0001-01-01", so the date filter then matches no row and
        ' "" is returned.
        Date.TryParseExact(sDocDate, sDateFormat, CultureInfo.CurrentCulture, DateTimeStyles.None, oDate) 'converting input date to datetime

        If bSQL Then
            Dim rec As SqlDataReader = Nothing
            Dim Cmd As SqlCommand = Nothing
            Dim Con As SqlConnection = Nothing
            Try
                Con = New SqlConnection(SAPConnectionString)
                Con.Open()
                If SBOHandler.IsTableA1(sTabName) Then
                    sSQL = "SELECT U_Z_Code FROM [" & sDB & "].[dbo].[@" & sTabName & "] WHERE Code = @DocNum"
                ElseIf sTabName = "OJDT" Then
                    ' Journal entries are matched on Number and RefDate, not on DocNum and
                    ' DocDate.
                    sSQL = "SELECT TransId FROM [" & sDB & "].[dbo].[" & sTabName & "] WHERE Number = @DocNum AND RefDate = N'" & oDate.ToString("yyyy-MM-dd") & "'"
                Else
                    sSQL = "SELECT DocEntry FROM [" & sDB & "].[dbo].[" & sTabName & "] WHERE DocNum = @DocNum AND DocDate = N'" & oDate.ToString("yyyy-MM-dd") & "'"
                End If
                Globals.Write2Log("DocsForm::GetDocEntry: SQL Query : " & sSQL)
                Cmd = New SqlCommand(sSQL, Con)
                Cmd.Parameters.AddWithValue("@DocNum", If(sDocNum, ""))
                rec = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim nRows As Long = 1
                While rec.Read
                    If SBOHandler.IsTableA1(sTabName) Then
                        sDocEntry = rec("U_Z_Code")
                    ElseIf sTabName = "OJDT" Then
                        sDocEntry = rec("TransId")
                    Else
                        sDocEntry = rec("DocEntry")
                    End If
                End While
                rec.Close()
                ' ClearPool empties the pool tied to this connection's connection string, so the
                ' next call opens a fresh physical connection.
                SqlConnection.ClearPool(Con)
            Catch Ex As Exception
                Dim sErrDesc = "Error in sub DocsForm::GetDocEntry: " & Ex.Message & vbNewLine & "SQL Query : " & sSQL
                Globals.LogInfo(sErrDesc)
            Finally
                Globals.Cleanup(rec, Cmd, Con)
            End Try
        Else
            Dim rec As System.Data.Odbc.OdbcDataReader = Nothing
            Dim Cmd As System.Data.Odbc.OdbcCommand = Nothing
            Dim Con As System.Data.Odbc.OdbcConnection = Nothing

            Try
                Con = New System.Data.Odbc.OdbcConnection(SAPConnectionString)
                Con.Open()
                ' The HANA query picks its table and columns by sTabName as the SQL query above
                ' does.
                If SBOHandler.IsTableA1(sTabName) Then
                    sSQL = "SELECT ""U_Z_Code"" FROM """ & sDB & """.""@" & sTabName & """ WHERE ""Code"" = ?"
                ElseIf sTabName = "OJDT" Then
                    sSQL = "SELECT ""TransId"" FROM """ & sDB & """.""" & sTabName & """ WHERE ""Number"" = ? AND ""RefDate"" = N'" & oDate.ToString("yyyy-MM-dd") & "'"
                Else
                    ' Here DocEntry and DocNum are qualified with the quoted table name, while
                    ' DocDate is not.
                    sSQL = "SELECT """ & sTabName & """.""DocEntry"" FROM """ & sDB & """.""" & sTabName & """ WHERE """ & sTabName & """.""DocNum"" = ? AND ""DocDate"" = N'" & oDate.ToString("yyyy-MM-dd") & "'"
                End If
                Dim stSql As String = "DocsForm::GetDocEntry: SQL Query : " & sSQL
                Globals.LogInfo(stSql)
                Cmd = New System.Data.Odbc.OdbcCommand(sSQL, Con)
                ' ODBC binds "?" markers by position, not by name, so this single parameter fills
                ' the only marker in each query.
                Cmd.Parameters.AddWithValue("DocNum", If(sDocNum, ""))
                rec = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim nRows As Long = 1
                ' Each query above selects only the key column.
                While rec.Read
                    sDocEntry = rec(0)
                End While
                rec.Close()
            Catch Ex As Exception
                Dim sErrDesc = "Error in sub DocsForm::GetTarget: " & Ex.Message & vbNewLine & "SQL Query : " & sSQL
                Globals.LogInfo(sErrDesc)
            Finally
                Globals.Cleanup(rec, Cmd, Con)
            End Try
        End If
        Return sDocEntry
    End Function
End Class
End Namespace
