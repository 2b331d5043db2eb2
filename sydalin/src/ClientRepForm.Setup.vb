' Sets up a report form in the SAP Business One UI: the constructor stores the application,
' configuration, two connection strings and a backend flag, then calls Show, which works out a
' date pattern from the company's OADM settings before loading and displaying the form. Each
' database read picks SqlClient when bSQL is True and ODBC otherwise; the ODBC queries qualify
' tables with the upper-cased, double-quoted company database name. bSQL must be assigned before
' Show runs, since GetDateFormat and FillStatusCombo branch on it. Failures are written to the
' status bar and log instead of being rethrown.
Option Explicit On

Imports System.Globalization
Imports System.Threading
Imports System.Data.SqlClient

Namespace sydalin
Partial Friend Class ClientRepForm
    ''' <summary>
    ''' Connection string for the reporting database; kept separate from SAPConnectionString, which
    ''' every query in this file uses.
    ''' </summary>
    Private ConnectionString As String = ""
    Private SAPConnectionString As String = ""

    ''' <summary>
    ''' Built per company by the constructor, e.g. company database "DEMO" gives "ScanDocs_DEMO".
    ''' </summary>
    Dim m_sTableName As String = ""
    Dim m_sSortBy As String = ""
    ''' <summary>
    ''' Sort direction defaults to ascending until other code changes it.
    ''' </summary>
    Dim m_sOrderBy As String = "ASC"
    ''' <summary>
    ''' Selects the backend for every query here: True means SqlClient, False means ODBC with quoted
    ''' schema names.
    ''' </summary>
    Dim bSQL As Boolean = False

    Private oPrintLock As New Object

    Public Sub New(ByRef app As SAPbouiCOM.Application, ByRef parent As SAPbouiCOM.Form, ByRef oCfg As SyletorInterfaceConfig, _
                                                        ByRef oSBO As SBOHandler, _
                                                        ByVal sConStr As String, _
                                                        ByVal sSAPConStr As String, _
                                                        ByVal sSyletorDB As String, _
                                                        ByVal SQL As Boolean)
        ' Any failure in the assignments below jumps to ErrorHandler, so Show is skipped and the
        ' form is not displayed.
        On Error GoTo ErrorHandler
        oAppSBO = app
        oLng = oSBO.TransLang
        oConfig = oCfg
        oConfigTable = oSBO.ConfigTab
        ConnectionString = sConStr
        SAPConnectionString = sSAPConStr
        oHandler = oSBO
        m_sTableName = "ScanDocs_" & oAppSBO.Company.DatabaseName
        ' On SQL Server the name becomes a three-part prefix, e.g. "Syl" gives "[Syl].dbo."; the
        ' ODBC path below replaces it with the bare upper-cased name, "SYL".
        m_sSyletorDB = "[" & sSyletorDB & "]." & "dbo."
        ' Must be set before Show, because the queries Show triggers read this flag.
        bSQL = SQL
        If bSQL = False Then
            m_sSyletorDB = sSyletorDB.ToUpper()
        End If
        Show()
        Exit Sub
ErrorHandler:
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Globals.LogInfo("Error in sub RepForm::New: " & Err.Description)
    End Sub
    Public Sub Show()
        Dim FunctionName As String
        On Error GoTo ErrorHandler
        ' The date pattern is resolved first, so it is already set when LoadRegular is called.
        sDateFormat = GetDateFormat()
        ' FunctionName records the step in progress so the log line names which call failed.
        FunctionName = "LoadRegular"
        LoadRegular()
        FunctionName = "oForm.Visible = True"
        oForm.Visible = True
        Exit Sub
ErrorHandler:
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Globals.LogInfo("Error in sub ClientRepForm::Show: " & FunctionName & " : " & Err.Description)
    End Sub

    ''' <summary>
    ''' Registers two multi-select choose-from-list objects on the form, both created from one
    ''' shared creation-params object.
    ''' </summary>
    Private Sub AddChooseFromList()
        Try
            Dim oCFLs As SAPbouiCOM.ChooseFromListCollection

            oCFLs = oForm.ChooseFromLists

            Dim oCFL As SAPbouiCOM.ChooseFromList
            Dim oCons As SAPbouiCOM.Conditions
            Dim oCon As SAPbouiCOM.Condition

            Dim oCFLCreationParams As SAPbouiCOM.ChooseFromListCreationParams
            oCFLCreationParams = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_ChooseFromListCreationParams)

            oCFLCreationParams.MultiSelection = True
            oCFLCreationParams.ObjectType = "2"
            oCFLCreationParams.UniqueID = "CFL1"
            oCFL = oCFLs.Add(oCFLCreationParams)

            oCons = oCFL.GetConditions()
            oCon = oCons.Add()
            ' Only CFL1 gets this CardType-not-equal-"*" condition; the params object is reused
            ' for CFL2 with a new ID and no conditions set here.
            oCon.Alias = "CardType"
            oCon.Operation = SAPbouiCOM.BoConditionOperation.co_NOT_EQUAL
            oCon.CondVal = "*"
            oCFL.SetConditions(oCons)
            oCFLCreationParams.UniqueID = "CFL2"
            oCFL = oCFLs.Add(oCFLCreationParams)

        Catch ex As Exception
            MsgBox.Show("ClientRepForm::AddChooseFromList : " & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the date format code from OADM and turns it into a .NET format pattern, e.g. code "1"
    ''' with separator "." gives "dd.MM.yyyy". Returns String.Empty when no row is read or the query
    ''' fails; a code outside 0–5 is returned unchanged, and with several rows the last one wins.
    ''' </summary>
    Private Function GetDateFormat() As String
        Dim sSQL As String
        Dim strResult As String = String.Empty
        Dim sDateSep As Object
        sSQL = ""
        If bSQL = True Then
            Dim oDR As SqlDataReader = Nothing
            Dim oCmd As SqlCommand = Nothing
            Dim oConn As SqlConnection = Nothing
            Try
                sSQL = "SELECT [DateFormat],[DateSep] FROM [OADM]"
                oConn = New SqlConnection(SAPConnectionString)
                oConn.Open()
                oCmd = New SqlCommand(sSQL, oConn)
                oDR = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
                ' Sets the calling thread's culture to he-IL as a side effect that lasts after
                ' this function returns.
                Thread.CurrentThread.CurrentCulture = New CultureInfo("he-IL")
                While oDR.Read()
                    strResult = oDR("DateFormat")
                    sDateSep = oDR("DateSep")
                    Select Case strResult
                        Case "0"
                            strResult = "dd" & sDateSep & "MM" & sDateSep & "yy"
                        Case "1"
                            strResult = "dd" & sDateSep & "MM" & sDateSep & "yyyy"
                        Case "2"
                            strResult = "MM" & sDateSep & "dd" & sDateSep & "yy"
                        Case "3"
                            strResult = "MM" & sDateSep & "dd" & sDateSep & "yyyy"
                        Case "4"
                            strResult = "yyyy" & sDateSep & "MM" & sDateSep & "dd"
                        Case "5"
                            strResult = "dd" & sDateSep & "MMMM" & sDateSep & "yyyy"
                    End Select
                End While
                oDR.Close()
                ' Clears the pooled connections for this connection string, so the next query
                ' opens a fresh physical connection.
                SqlConnection.ClearPool(oConn)
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Globals.LogInfo("Error in sub RepForm::GetDataFormat: " & ex.Message & vbNewLine & "SQL Query : " & sSQL)
            Finally
                'call the cleanup method
                Globals.Cleanup(oDR, oCmd, oConn)
            End Try
        Else
            Dim oDR As Data.Odbc.OdbcDataReader = Nothing
            Dim oCmd As Data.Odbc.OdbcCommand = Nothing
            Dim oConn As Data.Odbc.OdbcConnection = Nothing
            Try
                ' Embedded double quotes in the database name are doubled, so the name stays one
                ' quoted identifier.
                sSQL = "SELECT ""DateFormat"" FROM """ & oAppSBO.Company.DatabaseName.ToUpper().Replace("""", """""") & """.""OADM"""
                oConn = New System.Data.Odbc.OdbcConnection(SAPConnectionString)
                oConn.Open()
                oCmd = New System.Data.Odbc.OdbcCommand(sSQL, oConn)
                oDR = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
                Thread.CurrentThread.CurrentCulture = New CultureInfo("he-IL")
                ' This branch reads no DateSep column and always uses "/", e.g. code "3" gives
                ' "MM/dd/yyyy".
                While oDR.Read()
                    strResult = oDR("DateFormat")
                    Select Case strResult
                        Case "0"
                            strResult = "dd/MM/yy"
                        Case "1"
                            strResult = "dd/MM/yyyy"
                        Case "2"
                            strResult = "MM/dd/yy"
                        Case "3"
                            strResult = "MM/dd/yyyy"
                        Case "4"
                            strResult = "yyyy/MM/dd"
                        Case "5"
                            strResult = "dd/MMMM/yyyy"
                    End Select
                End While
                oDR.Close()
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Globals.LogInfo("Error in sub RepForm::GetDataFormat: " & ex.Message & vbNewLine & "SQL Query : " & sSQL)
            Finally
                'call the cleanup method
                Globals.Cleanup(oDR, oCmd, oConn)
            End Try
        End If
        Return strResult
    End Function
    ''' <summary>
    ''' Fills the combo with an "All" entry valued "0" followed by one entry per OSCS row, its Name
    ''' as value and StatusID as description.
    ''' </summary>
    Private Sub FillStatusCombo(ByVal oComboBox As SAPbouiCOM.ComboBox)
        Dim sSQL As String = ""
        If bSQL = True Then
            Dim oConn As SqlConnection = Nothing
            Dim oCmd As SqlCommand = Nothing
            Dim oDR As SqlDataReader = Nothing
            Try
                sSQL = "SELECT * FROM OSCS"
                oConn = New SqlConnection(SAPConnectionString)
                oConn.Open()
                oCmd = New SqlCommand(sSQL, oConn)
                oDR = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
                ' "All" is added only after the reader opens, so a failed connection or query
                ' leaves the combo without it; a failure while reading keeps the entries added so
                ' far.
                oComboBox.ValidValues.Add(oLng.Item("all", "All"), "0")
                While oDR.Read()
                    oComboBox.ValidValues.Add(oDR("Name"), oDR("StatusID"))
                End While
                oDR.Close()
                SqlConnection.ClearPool(oConn)
            Catch oEx As Exception
                Globals.LogInfo("Error in sub ClientRepForm::FillStatusCombo: " & oEx.Message & vbNewLine & "SQL Query : " & sSQL)
                oAppSBO.SetStatusBarMessage("Error : " & oEx.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Finally
                'call the cleanup method
                Globals.Cleanup(oDR, oCmd, oConn)
            End Try
        Else
            Dim oConn As System.Data.Odbc.OdbcConnection = Nothing
            Dim oCmd As System.Data.Odbc.OdbcCommand = Nothing
            Dim oDR As System.Data.Odbc.OdbcDataReader = Nothing
            Try
                ' Same quoting as in GetDateFormat: the upper-cased company database name serves
                ' as the schema.
                sSQL = "SELECT * FROM """ & oAppSBO.Company.DatabaseName.ToUpper().Replace("""", """""") & """.""OSCS"""
                oConn = New System.Data.Odbc.OdbcConnection(SAPConnectionString)
                oConn.Open()
                oCmd = New System.Data.Odbc.OdbcCommand(sSQL, oConn)
                oDR = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
                oComboBox.ValidValues.Add(oLng.Item("all", "All"), "0")
                While oDR.Read()
                    oComboBox.ValidValues.Add(oDR("Name"), oDR("StatusID"))
                End While
                oDR.Close()
            Catch oEx As Exception
                Globals.LogInfo("Error in sub ClientRepForm::FillStatusCombo: " & oEx.Message & vbNewLine & "SQL Query : " & sSQL)
                oAppSBO.SetStatusBarMessage("Error : " & oEx.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Finally
                'call the cleanup method
                Globals.Cleanup(oDR, oCmd, oConn)
            End Try

        End If
    End Sub

End Class
End Namespace
