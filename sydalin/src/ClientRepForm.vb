' Backs a SAP Business One client report form: it builds a one-column grid where client codes are
' picked through a choose-from-list, reads a per-database INI setting to decide whether a form is
' enabled, and checks whether the OPQT table exists. FormEnabled sits on INIRead, which wraps the
' Win32 profile API. IsOPQTExists picks a SQL Server or ODBC query by the bSQL flag.
' BuildClientsGrid needs oForm, oGridClients and oLng set before it runs.
Imports SAPbouiCOM

Namespace sydalin
Partial Friend Class ClientRepForm
    Private WithEvents oAppSBO As SAPbouiCOM.Application
    Private WithEvents oForm As SAPbouiCOM.Form
    Private oGrid As SAPbouiCOM.Grid
    Private oConfig As SyletorInterfaceConfig
    Private oConfigTable As ConfigTable
    Private oLng As TransTable
    Private oDataTable As SAPbouiCOM.DataTable
    Private sDateFormat As String
    Private m_sSyletorDB As String
    ''' <summary>
    ''' Bound to oDTClients by BuildClientsGrid, so it must already reference the form's grid.
    ''' </summary>
    Private oGridClients As SAPbouiCOM.Grid
    Private oDTClients As SAPbouiCOM.DataTable

    Private oHandler As SBOHandler
    Private trd As System.Threading.Thread
    ''' <summary>
    ''' ANSI profile reader; returns how many characters it copied into the caller's buffer, not
    ''' counting the terminating null.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias _
              "GetPrivateProfileStringA" (ByVal lpApplicationName As String, _
              ByVal lpKeyName As String, ByVal lpDefault As String, _
              ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Private Sub BuildClientsGrid()
        On Error GoTo L0
        Dim strSQL As String = ""
        Dim oGridColumn As SAPbouiCOM.GridColumn
        Dim oCol As SAPbouiCOM.DataColumn
        Dim oItem As Item
        Dim oEditText As EditTextColumn

        ' Adding a second table named "Clients" fails, so a repeat call jumps to the error
        ' handler.
        oDTClients = oForm.DataSources.DataTables.Add("Clients")

        oCol = oDTClients.Columns.Add("CardCode", BoFieldsType.ft_AlphaNumeric, 254)

        oGridClients.DataTable = oDTClients
        oItem = oForm.Items.Item("grClients")

        oGridClients.RowHeaders.Width = 20

        oGridColumn = oGridClients.Columns.Item("CardCode")
        oGridColumn.TitleObject.Caption = oLng.Item("client", "Client")
        ' A 300-pixel grid item gives a 260-pixel column.
        oGridColumn.Width = oItem.Width - 40
        oGridColumn.Type = BoGridColumnType.gct_EditText

        ' This cast relies on the column type having just been set to gct_EditText.
        oEditText = oGridClients.Columns.Item("CardCode")
        oEditText.ChooseFromListUID = "CFL1"
        oEditText.ChooseFromListAlias = "CardCode"


        ' Seeds one empty row so there is a cell to open the choose-from-list from.
        oDTClients.Rows.Add()
        oDTClients.Columns.Item("CardCode").Cells.Item(0).Value = ""

        Exit Sub
L0:
        ' strSQL is never filled in this method, so the log line carries only the error text.
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, BoMessageTime.bmt_Medium, True)
        Globals.LogInfo("Error in sub RepForm::BuildDocTypesGrid: " + strSQL + " : " + Err.Description)
    End Sub

    Private Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal DefaultValue As String) As String
        Dim strLine As String, intLen As Integer

        ' The 1024-character buffer caps the value; longer entries come back cut short.
        strLine = Space(1024)
        intLen = GetPrivateProfileString(SectionName, KeyName, DefaultValue, strLine, Len(strLine), INIPath)
        If intLen > 0 Then
            Dim s() As String = strLine.Split(vbNullChar)

            ' Keeps only the returned length, dropping the null and padding; a stored "1" gives
            ' intLen 1 and returns "1".
            INIRead = strLine.Substring(0, intLen)
        Else
            ' With an empty default, a missing key and an empty value both end here as "".
            INIRead = ""
        End If

    End Function

    Private Function FormEnabled(ByVal sFormID As String) As Boolean
        Dim sDBName As String = oAppSBO.Company.DatabaseName
        Dim sRet As String
        Dim sIniFile As String

        sIniFile = System.Windows.Forms.Application.StartupPath + "\smadardb.ini"
        sRet = INIRead(sIniFile, sDBName, sFormID, "")

        ' Only an exact "0" disables; a missing key, an empty value or any other text counts as
        ' enabled.
        Return (sRet <> "0")

    End Function

    Private Function IsOPQTExists() As Boolean
        Dim IsExists As Boolean = False
        Dim sSQL As String = ""

        If bSQL Then
            Dim oCmd As SqlClient.SqlCommand = Nothing
            Dim oConn As SqlClient.SqlConnection = Nothing
            Dim oRdr As SqlClient.SqlDataReader = Nothing

            Try
                sSQL = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME =N'OPQT' AND TABLE_TYPE = N'BASE TABLE'"
                oConn = New SqlClient.SqlConnection(SAPConnectionString)
                oConn.Open()
                oCmd = New SqlClient.SqlCommand(sSQL, oConn)
                ' CloseConnection ties the connection's life to the reader; HasRows is true once
                ' one matching table row exists.
                oRdr = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
                IsExists = oRdr.HasRows
                oConn.Close()
                ' Empties the SqlClient pool for this connection string; the ODBC branch has no
                ' such step.
                SqlClient.SqlConnection.ClearPool(oConn)
            Catch e As Exception
                oAppSBO.SetStatusBarMessage("Error : " & e.Message, BoMessageTime.bmt_Medium, True)
                Globals.LogInfo("Error in sub ClientRepForm::IsOPQTExists: " & e.Message + vbCrLf + "SQL Query : " + sSQL)
                ' Finally still runs after this Return; callers cannot tell a query error from a
                ' missing table.
                Return False
            Finally
                Globals.Cleanup(oRdr, oCmd, oConn)
            End Try
        Else
            Dim oCmd As Odbc.OdbcCommand = Nothing
            Dim oConn As Odbc.OdbcConnection = Nothing
            Dim oRdr As Odbc.OdbcDataReader = Nothing

            Try
                ' Row-store and column-store tables both count as existing.
                sSQL = "SELECT TABLE_NAME  FROM ""SYS"".""M_TABLES"" WHERE TABLE_TYPE IN ('ROW', 'COLUMN') AND TABLE_NAME = 'OPQT'"
                oConn = New Odbc.OdbcConnection(SAPConnectionString)
                oConn.Open()
                oCmd = New Odbc.OdbcCommand(sSQL, oConn)
                oRdr = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
                IsExists = oRdr.HasRows
                oConn.Close()
            Catch e As Exception
                oAppSBO.SetStatusBarMessage("Error : " & e.Message, BoMessageTime.bmt_Medium, True)
                Globals.LogInfo("Error in sub ClientRepForm::IsOPQTExists: " & e.Message + vbCrLf + "SQL Query : " + sSQL)
                Return False
            Finally
                Globals.Cleanup(oRdr, oCmd, oConn)
            End Try
        End If

        Return IsExists
    End Function
End Class

End Namespace
