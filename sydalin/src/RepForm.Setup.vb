' Sets up the report form. The constructor stores the application, the configuration and both
' connection strings, and derives the scan-document table name and the Syletor database prefix for
' SQL Server or ODBC. It then calls Show. Show reads the company date format into sDateFormat,
' loads the form and makes it visible. GetDateFormat queries OADM through the provider that bSQL
' selects and maps its numeric code to a .NET date pattern, reporting failures to the status bar
' and LogInfo.
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms

Namespace sydalin
Partial Friend Class RepForm

    Private ConnectionString As String = ""
    Private SAPConnectionString As String = ""

    Private m_sTableName As String = ""
    Private m_sSortBy As String = ""
    ''' <summary>
    ''' Chooses SqlClient (True) or ODBC (False) for every query in this file, and the name style
    ''' used for the table and the prefix.
    ''' </summary>
    Private bSQL As Boolean = False

    Public Sub New(ByRef app As SAPbouiCOM.Application, ByRef parent As SAPbouiCOM.Form, ByRef oCfg As SyletorInterfaceConfig, _
                   ByRef oSBO As SBOHandler, ByVal sConStr As String, ByVal sSAPConStr As String, sSyletorDB As String, ByVal SQL As Boolean)

        On Error GoTo ErrorHandler
        oAppSBO = app
        oLng = oSBO.TransLang
        oConfig = oCfg
        oConfigTable = oSBO.ConfigTab
        ConnectionString = sConStr
        SAPConnectionString = sSAPConStr
        ' Built per company. For example, database DEMO gives "ScanDocs_DEMO".
        m_sTableName = "ScanDocs_" & oAppSBO.Company.DatabaseName
        ' Wraps the name so that a table name can be appended directly. For example, "X" becomes
        ' "[X].dbo.".
        m_sSyletorDB = "[" & sSyletorDB & "].dbo."
        bSQL = SQL
        ' Over ODBC the names are upper-cased, and the Syletor prefix becomes the bare upper-case
        ' name, without the brackets and ".dbo." that the SQL Server path uses.
        If Not SQL Then
            m_sTableName = m_sTableName.ToUpper()
            m_sSyletorDB = sSyletorDB.ToUpper()
        End If
        ' The form opens as part of construction. If an earlier step raises an error, control
        ' jumps to the handler and Show is never reached.
        Show()
        Exit Sub
ErrorHandler:
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Dim sMsg As String = "Error in sub RepForm::New: " & Err.Description
        Call LogInfo(sMsg)

    End Sub

    Public Sub Show()
        On Error GoTo ErrorHandler
        ' Step_ holds the name of the step last started, so the logged error says where Show
        ' failed.
        Dim Step_ = "GetDateFormat"
        sDateFormat = GetDateFormat()
        Step_ = "LoadRegular"
        LoadRegular()
        Step_ = "oForm.Visible = True"
        oForm.Visible = True
        Exit Sub
ErrorHandler:
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Dim sMsg As String = "Error in sub RepForm::Show: " & Step_ & " : " & Err.Description
        Call LogInfo(sMsg)

    End Sub

    ''' <summary>
    ''' Returns an empty string when the query fails or yields no row. A code outside 0–5 is
    ''' returned unchanged as the raw value.
    ''' </summary>
    Private Function GetDateFormat() As String

        GetDateFormat = String.Empty
        Dim sSQLQuery As String = ""
        If bSQL Then

            Dim oConnection As SqlClient.SqlConnection = Nothing
            Dim oCmd As SqlClient.SqlCommand = Nothing
            Dim oReader As SqlClient.SqlDataReader = Nothing

            Try
                sSQLQuery = "SELECT [DateFormat],[DateSep] FROM " & "[OADM]"

                oConnection = New SqlClient.SqlConnection(SAPConnectionString)
                oConnection.Open()
                oCmd = New SqlClient.SqlCommand(sSQLQuery, oConnection)
                ' CloseConnection makes closing the reader also close the connection.
                oReader = oCmd.ExecuteReader(CommandBehavior.CloseConnection)

                ' Changes the culture of the calling thread, so all later formatting and parsing
                ' on that thread is affected, not only this method.
                Dim newCul As CultureInfo = New CultureInfo("he-IL")
                Thread.CurrentThread.CurrentCulture = newCul

                ' If several rows come back, the last row's values win.
                While oReader.Read()
                    GetDateFormat = oReader("DateFormat")
                    Dim TempDateSep = oReader("DateSep")
                    Select Case GetDateFormat
                        ' The separator comes from DateSep. For example, code "1" with separator
                        ' "." yields "dd.MM.yyyy".
                        Case "0" : GetDateFormat = "dd" & TempDateSep & "MM" & TempDateSep & "yy"
                        Case "1" : GetDateFormat = "dd" & TempDateSep & "MM" & TempDateSep & "yyyy"
                        Case "2" : GetDateFormat = "MM" & TempDateSep & "dd" & TempDateSep & "yy"
                        Case "3" : GetDateFormat = "MM" & TempDateSep & "dd" & TempDateSep & "yyyy"
                        Case "4" : GetDateFormat = "yyyy" & TempDateSep & "MM" & TempDateSep & "dd"
                        Case "5" : GetDateFormat = "dd" & TempDateSep & "MMMM" & TempDateSep & "yyyy"
                    End Select
                End While
                oReader.Close()
                ' Empties the connection pool tied to this connection.
                SqlClient.SqlConnection.ClearPool(oConnection)
            Catch ex As Exception
                Dim sMsg As String = "Error in sub RepForm::GetDataFormat: " & ex.Message & vbCrLf & "SQL Query : " & sSQLQuery
                Call LogInfo(sMsg)
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Finally
                ' Runs in Finally, so the reader, command and connection are released on success
                ' and on error alike.
                Cleanup(oReader, oCmd, oConnection)

            End Try


        Else

            Dim oConnection As Odbc.OdbcConnection = Nothing
            Dim oCmd As Odbc.OdbcCommand = Nothing
            Dim oReader As Odbc.OdbcDataReader = Nothing

            Try
                ' Addresses OADM under the upper-cased company schema, doubling any embedded
                ' quote. For example, DEMO gives "DEMO"."OADM".
                sSQLQuery = "SELECT ""DateFormat"" FROM " & """" & oAppSBO.Company.DatabaseName.ToUpper().Replace("""", """""") & """.""OADM"""

                oConnection = New Odbc.OdbcConnection(SAPConnectionString)
                oConnection.Open()
                oCmd = New Odbc.OdbcCommand(sSQLQuery, oConnection)
                oReader = oCmd.ExecuteReader(CommandBehavior.CloseConnection)

                Dim newCul As CultureInfo = New CultureInfo("he-IL")
                Thread.CurrentThread.CurrentCulture = newCul

                While oReader.Read()
                    GetDateFormat = oReader("DateFormat")
                    Select Case GetDateFormat
                        ' This path reads no separator and always uses "/". For example, code "3"
                        ' gives "MM/dd/yyyy".
                        Case "0" : GetDateFormat = "dd/MM/yy"
                        Case "1" : GetDateFormat = "dd/MM/yyyy"
                        Case "2" : GetDateFormat = "MM/dd/yy"
                        Case "3" : GetDateFormat = "MM/dd/yyyy"
                        Case "4" : GetDateFormat = "yyyy/MM/dd"
                        Case "5" : GetDateFormat = "dd/MMMM/yyyy"
                    End Select
                End While
                oReader.Close()

            Catch ex As Exception
                Dim sMsg As String = "Error in sub RepForm::GetDataFormat: " & ex.Message & vbCrLf & "SQL Query : " & sSQLQuery
                Call LogInfo(sMsg)
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Finally
                Cleanup(oReader, oCmd, oConnection)

            End Try

        End If

    End Function

End Class
End Namespace
