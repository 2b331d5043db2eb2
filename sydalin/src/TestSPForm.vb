Imports SAPbouiCOM
Imports System.Xml
Imports System.Text
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports System.io

Namespace sydalin
Friend Class TestSPForm
    ''' <summary>
    ''' Connection string rebuilt by FillSPList and LoadSP on every call, from whichever option
    ''' button is selected at that moment.
    ''' </summary>
    Private ConnectionString As String = ""
    ''' <summary>
    ''' GetDateFormat reads this as the connection string for both its SqlClient branch and its ODBC
    ''' branch.
    ''' </summary>
    Private SAPConnectionString As String = ""
    ''' <summary>
    ''' WithEvents lets App_ItemEvent receive item events for every form in the application; that
    ''' handler filters them down to the "TestSP" form.
    ''' </summary>
    Private WithEvents oAppSBO As SAPbouiCOM.Application = Nothing
    Private WithEvents oForm As SAPbouiCOM.Form = Nothing
    Private oConfig As SyletorInterfaceConfig = Nothing
    ''' <summary>
    ''' Database or schema that holds the procedures. The SQL branches quote it in brackets or pass
    ''' it to ChangeDatabase, and the ODBC branch binds it as the schema parameter.
    ''' </summary>
    Private m_sSyletorDB As String
    Private oHandler As SBOHandler
    ''' <summary>
    ''' Both connection-string builders overwrite this from the Common/DBType INI key. Every data
    ''' method then uses it to choose between SqlClient and ODBC, so the default True only holds
    ''' until the first builder runs.
    ''' </summary>
    Private m_bSQL As Boolean = True
    Private oDBDataSource As SAPbouiCOM.DBDataSource
    ''' <summary>
    ''' Set by DoModal from its argument.
    ''' </summary>
    Private fnTestSPDelegate As TestSPDelegate
    Private oGrid As SAPbouiCOM.Grid = Nothing
    Private oDataTable As SAPbouiCOM.DataTable
    ''' <summary>
    ''' When True, the ODBC connection strings name the HDBODBC driver; otherwise they name
    ''' HDBODBC32.
    ''' </summary>
    Private m_b64 As Boolean = False

#Region " Initialization "
    ''' <summary>
    ''' Stores the application, database name and driver flag, then builds and shows the form
    ''' through Show. Any failure goes to the status bar and the log, and the object is left partly
    ''' initialised.
    ''' </summary>
    Public Sub New(ByRef app As SAPbouiCOM.Application, ByRef parent As SAPbouiCOM.Form, ByVal sSyletorDB As String, ByVal b64 As Boolean)
        On Error GoTo L0
        oAppSBO = app
        m_sSyletorDB = sSyletorDB
        m_b64 = b64
        Show()
        Exit Sub
L0:
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        LogInfo("Error in sub RepForm::New: " & Err.Description)
    End Sub

    Public Sub Show()
        On Error GoTo L0
        ' sStep records the current stage so the log line names the step that failed.
        Dim sStep As String = "LoadRegular"
        LoadRegular()
        sStep = "oForm.Visible = True"
        oForm.Visible = True
        Exit Sub
L0:
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        LogInfo("Error in sub TestQuery::Show: " & sStep & " : " & Err.Description)
    End Sub

    ''' <summary>
    ''' ANSI Win32 INI reader. It copies the value into the caller's preallocated string and returns
    ''' the number of characters copied, not counting the terminator.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32

    ''' <summary>
    ''' Builds the whole form in code: a fixed-border 700x500 window with Run and Cancel buttons,
    ''' two grouped option buttons, a procedure combo and a multi-line text box. It ends by filling
    ''' the combo.
    ''' </summary>
    Private Sub LoadRegular()
        Dim iIndex As Integer = 0
        Dim sStep As String = ""
        Try
            sStep = "Search for oForm"

            'Check to see if the oForm exists
            For iIndex = 0 To oAppSBO.Forms.Count - 1
                If oAppSBO.Forms.Item(iIndex).UniqueID = "TestSP" Then
                    Exit Sub
                End If
            Next

            sStep = "Add a new form oForm"

            'Create the oForm
            Dim aFormCreationParams As SAPbouiCOM.FormCreationParams = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
            aFormCreationParams.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Fixed
            aFormCreationParams.UniqueID = "TestSP"
            aFormCreationParams.FormType = "TestSP"

            ' Forms.Item throws when no form has this UID, and the Catch then creates the form
            ' from the parameters above.
            Try
                oForm = oAppSBO.Forms.Item("TestSP")
            Catch
                oForm = oAppSBO.Forms.AddEx(aFormCreationParams)
            End Try

            KillObject(aFormCreationParams)
            ' The single-character SAP and SYLETOR sources back the option buttons, and SP holds
            ' the combo's selected value, up to 30 characters.
            oForm.DataSources.UserDataSources.Add("Query", BoDataType.dt_LONG_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("SAP", BoDataType.dt_SHORT_TEXT, 1)
            oForm.DataSources.UserDataSources.Add("SYLETOR", BoDataType.dt_SHORT_TEXT, 1)
            oForm.DataSources.UserDataSources.Add("SP", BoDataType.dt_SHORT_TEXT, 30)

            sStep = "Set the oForm properties"

            oForm.Title = "Test Stored Procedures"
            oForm.Width = 700
            oForm.Height = 500

            Dim oItem As SAPbouiCOM.Item
            Dim oButton As SAPbouiCOM.Button
            Dim oCombo As SAPbouiCOM.ComboBox

            sStep = "Adding an Cancel button"
            ' App_ItemEvent recognises Cancel only by the UID "2", so this UID and that handler
            ' must change together.
            oItem = oForm.Items.Add("2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            ' Right-aligned: the left edge is ClientWidth - 30 - 65 and the top is 30 above the
            ' client bottom.
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "Run"

            oButton = oItem.Specific
            oButton.Caption = "Cancel"

            sStep = "Adding an Run button"
            oItem = oForm.Items.Add("Run", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            ' Placed left of Cancel. With client width W, Cancel starts at W-95 and Run starts at
            ' W-30-130-20 = W-180, ending at W-115, which leaves a 20-pixel gap.
            oItem.Left = oForm.ClientWidth - 30 - (2 * oItem.Width) - 20
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "2"

            oButton = oItem.Specific
            oButton.Caption = "Run"

            ' option buttons      
            Dim cTop As Long = 15
            ' Row spacing: with cTop 15, the option buttons sit at 15, the combo at 44 and the
            ' text box at 73.
            Dim cTopNext As Long = 29
            Dim oOptionBtn As SAPbouiCOM.OptionBtn
            Dim oEditText As SAPbouiCOM.EditText

            sStep = "Adding SQL Option Button"
            oItem = oForm.Items.Add("SAP", SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON)
            oItem.Width = 100
            ' The SAP button starts at W-250; the SYLETOR button below starts at W-115, so the two
            ' sit side by side at the top right.
            oItem.Left = oForm.ClientWidth - 120 - 30 - oItem.Width
            oItem.Top = cTop
            oItem.Height = 19
            oOptionBtn = oItem.Specific
            ' Binding to the "SAP" user data source lets the grouped buttons share a selection
            ' state.
            oOptionBtn.DataBind.SetBound(True, "", "SAP")
            oOptionBtn.Caption = "SAP"

            sStep = "Adding HANA Option Button"
            oItem = oForm.Items.Add("SYLETOR", SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON)
            oItem.Width = 100
            oItem.Left = oForm.ClientWidth - 15 - oItem.Width
            oItem.Top = cTop
            oItem.Height = 19
            oOptionBtn = oItem.Specific
            oOptionBtn.DataBind.SetBound(True, "", "SYLETOR")
            oOptionBtn.Caption = "SYLETOR"
            ' Grouping makes the two buttons mutually exclusive. SYLETOR is selected by default,
            ' so the FillSPList call at the end of this method goes through BuildConnectionString.
            oOptionBtn.GroupWith("SAP")
            oOptionBtn.Selected = True

            sStep = "Adding SPComboBox"
            ' FillSPList adds the combo's values, and a selection raises et_COMBO_SELECT, which
            ' App_ItemEvent routes to LoadSP.
            oItem = oForm.Items.Add("cmbSP", SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX)
            oItem.Width = 150
            oItem.Left = 15
            oItem.Top = cTop + cTopNext
            oItem.Height = 19

            oCombo = oItem.Specific
            oCombo.DataBind.SetBound(True, "", "SP")

            sStep = "Adding Query TextBox"
            ' Holds the procedure text: LoadSP writes into it, and the Run handler gives it focus.
            oItem = oForm.Items.Add("Query", SAPbouiCOM.BoFormItemTypes.it_EXTEDIT)
            oItem.Width = 655
            oItem.Left = 15
            oItem.Top = cTop + 2 * cTopNext
            oItem.Height = 180

            oEditText = oItem.Specific

            ' Must run after the option buttons and combo exist, because FillSPList looks them up
            ' by UID.
            FillSPList()

        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            LogInfo("Error in sub RepForm::LoadRegular: " & sStep & " : " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Helpers"
    ''' <summary>
    ''' Decodes Base64, DES-decrypts it with a fixed key prefix and IV, and returns UTF-8 text. On
    ''' any exception it returns the exception message instead of throwing, and the callers then use
    ''' that text as the password.
    ''' </summary>
    Private Function Decrypt(ByVal stringToDecrypt As String) As String
        Dim sEncryptionKey As String = "<ENCRYPTION_KEY>"
        ' This allocation is replaced when FromBase64String returns its own array.
        Dim byteInput() As Byte = New Byte(stringToDecrypt.Length) {}
        Try
            ' DES needs exactly 8 key bytes. Left takes 8 characters, which gives 8 bytes only
            ' when every one of them is a single byte in UTF-8.
            Dim key() As Byte = System.Text.Encoding.UTF8.GetBytes(Left(sEncryptionKey, 8))
            Dim des As New DESCryptoServiceProvider
            byteInput = Convert.FromBase64String(stringToDecrypt)
            Dim ms As New MemoryStream
            Dim IV() As Byte = New Byte() {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
            ' Write mode: ciphertext written into cs comes out as plaintext in ms.
            Dim cs As New CryptoStream(ms, des.CreateDecryptor(key, IV), CryptoStreamMode.Write)

            cs.Write(byteInput, 0, byteInput.Length)
            ' FlushFinalBlock decrypts the last block and strips its padding; without it the tail
            ' of the text would be missing from ms.
            cs.FlushFinalBlock()
            Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
            Return encoding.GetString(ms.ToArray)

        Catch e As Exception
            Return e.Message
        End Try

    End Function

    ''' <summary>
    ''' Reads into a 1024-space buffer and returns the first Level characters. Because the API
    ''' copies DefaultValue when the key is missing, a non-empty default still gives Level &gt; 0
    ''' and is returned; only an empty result gives "".
    ''' </summary>
    Private Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal DefaultValue As String) As String
        Dim Temp As String = Space(1024)
        Dim Level As Integer = GetPrivateProfileString(SectionName, KeyName, DefaultValue, Temp, Temp.Length, INIPath)

        If (Level > 0) Then
            Dim as1() = Temp.Split(New Char() {Chr(0)})
            Return Temp.Substring(0, Level)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Reads server, catalog, user and encrypted password from the INI section named after the
    ''' current company database. It also sets m_bSQL, then formats either a SqlClient string or an
    ''' ODBC string.
    ''' </summary>
    Private Function BuildSAPConnectionString() As String
        Dim sFileName As String = System.Windows.Forms.Application.StartupPath + "\smadardb.ini"
        Dim server As String = ""
        Dim password As String = ""

        Dim CompanyDB As String = oAppSBO.Company.DatabaseName
        Dim sDBType As String = INIRead(sFileName, "Common", "DBType", "SQL")
        ' The comparison is exact and case-sensitive, so "sql" or a blank value selects the ODBC
        ' branch.
        m_bSQL = (sDBType = "SQL")

        server = INIRead(sFileName, CompanyDB, "DataSource", "")

        Dim catalog As String = INIRead(sFileName, CompanyDB, "InitialCatalog", "")
        Dim userid As String = INIRead(sFileName, CompanyDB, "UserID", "")
        password = INIRead(sFileName, CompanyDB, "Password", "")
        password = Decrypt(password)

        Dim sScon As String = ""

        If (m_bSQL) Then
            sScon = "Data Source=" & server & ";Initial Catalog=" & catalog & ";Persist Security Info=True;User ID=" & userid & ";Password=" + password
        Else
            If m_b64 Then
                sScon = "DRIVER={HDBODBC};SERVERNODE=" & server & ";UID=" & userid & ";PWD=" & password
            Else
                sScon = "DRIVER={HDBODBC32};SERVERNODE=" & server & ";UID=" & userid & ";PWD=" & password
            End If
        End If

        Return sScon
    End Function

    ''' <summary>
    ''' Like BuildSAPConnectionString, but it reads the [Connection] section. When bCreateDB is
    ''' True, the SQL string leaves Initial Catalog blank so the login's default database is used.
    ''' </summary>
    Private Function BuildConnectionString(Optional ByVal bCreateDB As Boolean = False) As String
        Dim sFileName As String = System.Windows.Forms.Application.StartupPath + "\smadardb.ini"
        Dim server As String = ""
        Dim password As String = ""

        Dim sSection As String = "Connection"

        Dim sDBType As String = INIRead(sFileName, "Common", "DBType", "SQL")
        m_bSQL = (sDBType = "SQL")

        server = INIRead(sFileName, sSection, "DataSource", "")

        ' Fallback example: if [Connection] has no DataSource and the company database is ABC,
        ' every key is read from [Connection_ABC] instead.
        If (server = "") Then
            sSection = "Connection_" & oAppSBO.Company.DatabaseName
            server = INIRead(sFileName, sSection, "DataSource", "")
        End If

        Dim catalog As String = INIRead(sFileName, sSection, "InitialCatalog", "")
        Dim userid As String = INIRead(sFileName, sSection, "UserID", "")
        password = INIRead(sFileName, sSection, "Password", "")
        password = Decrypt(password)
        Dim sScon As String

        If (m_bSQL) Then
            If bCreateDB = False Then
                sScon = "Data Source=" & server & ";Initial Catalog=" & catalog & ";Persist Security Info=True;User ID=" & userid & ";Password=" + password
            Else
                sScon = "Data Source=" & server & ";Initial Catalog= ;Persist Security Info=True;User ID=" & userid & ";Password=" + password
            End If
        Else
            If m_b64 Then
                sScon = "DRIVER={HDBODBC};SERVERNODE=" & server & ";UID=" & userid & ";PWD=" & password
            Else
                sScon = "DRIVER={HDBODBC32};SERVERNODE=" & server & ";UID=" & userid & ";PWD=" & password
            End If
        End If

        Return sScon
    End Function

    ''' <summary>
    ''' Exposes whatever window is in the foreground as an IWin32Window, so it can be passed
    ''' wherever WinForms expects an owner.
    ''' </summary>
    Public Class ActiveWindow
        Implements IWin32Window
        ''' <summary>
        ''' The private constructor makes the shared _window the only instance.
        ''' </summary>
        Private Sub New()
        End Sub

        Private Declare Function GetForegroundWindow Lib "user32.dll" () As Integer

        Private Shared _window As New ActiveWindow

        Public Shared ReadOnly Property Active() As IWin32Window
            Get
                Return _window
            End Get
        End Property

        Public ReadOnly Property Handle() As System.IntPtr Implements IWin32Window.Handle
            Get
                ' Queried on every read, so the handle follows the foreground window as it
                ' changes.
                Dim x As IntPtr = New IntPtr(GetForegroundWindow())
                Return x
            End Get
        End Property
    End Class

    Public Class FormData
        Public TableName As String
        Public ControlKey As String
        Public DocumentNumber As String

        Public ReadOnly Property IsFilled() As Boolean
            Get
                ' And evaluates both sides, so a Nothing TableName or ControlKey throws
                ' NullReferenceException rather than returning False.
                Return TableName.Length > 0 And ControlKey.Length > 0
            End Get
        End Property
    End Class
#End Region

    ''' <summary>
    ''' Reads the company's DateFormat code from OADM and maps codes 0 to 5 to a .NET format string.
    ''' The SQL branch inserts DateSep, so code 1 with "." gives dd.MM.yyyy; the ODBC branch always
    ''' uses "/". An unmapped code is returned as read, and no rows gives "".
    ''' </summary>
    Private Function GetDateFormat() As String
        Dim sDateFormat As String = String.Empty
        Dim sQuery As String = ""
        Dim sDateSep As Object

        If (m_bSQL) Then
            Dim oConn As SqlClient.SqlConnection = Nothing
            Dim oCmd As SqlClient.SqlCommand = Nothing
            Dim oRdr As SqlClient.SqlDataReader = Nothing
            Try
                sQuery = "SELECT [DateFormat],[DateSep] FROM [OADM]"
                oConn = New SqlClient.SqlConnection(SAPConnectionString)
                oConn.Open()
                oCmd = New SqlClient.SqlCommand(sQuery, oConn)
                oRdr = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
                ' Changes the culture of the calling thread for everything that runs on it
                ' afterwards, not just this method.
                Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("he-IL")

                While oRdr.Read
                    sDateFormat = oRdr.Item("DateFormat")
                    sDateSep = oRdr.Item("DateSep")
                    ' If OADM returns several rows, the last row read decides the result.
                    Select Case sDateFormat
                        Case "0"
                            sDateFormat = "dd" & sDateSep & "MM" & sDateSep & "yy"
                        Case "1"
                            sDateFormat = "dd" & sDateSep & "MM" & sDateSep & "yyyy"
                        Case "2"
                            sDateFormat = "MM" & sDateSep & "dd" & sDateSep & "yy"
                        Case "3"
                            sDateFormat = "MM" & sDateSep & "dd" & sDateSep & "yyyy"
                        Case "4"
                            sDateFormat = "yyyy" & sDateSep & "MM" & sDateSep & "dd"
                        Case "5"
                            sDateFormat = "dd" & sDateSep & "MMMM" & sDateSep & "yyyy"
                    End Select
                End While
                oRdr.Close()
                ' ClearPool drops the pooled connections for this string, so the next Open builds
                ' a fresh physical connection.
                SqlClient.SqlConnection.ClearPool(oConn)
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                LogInfo("Error in sub TestQueryForm::GetDateFormat: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
            Finally
                Cleanup(oRdr, oCmd, oConn)
            End Try
        Else
            Dim oConn As Odbc.OdbcConnection = Nothing
            Dim oCmd As Odbc.OdbcCommand = Nothing
            Dim oRdr As Odbc.OdbcDataReader = Nothing
            Try
                ' The company database name is upper-cased and double-quoted so it is used as the
                ' schema qualifier for OADM.
                sQuery = "SELECT ""DateFormat"" FROM """ & oAppSBO.Company.DatabaseName.ToUpper & """.""OADM"""
                oConn = New Odbc.OdbcConnection(SAPConnectionString)
                oConn.Open()
                oCmd = New Odbc.OdbcCommand(sQuery, oConn)
                oRdr = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
                Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("he-IL")
                While oRdr.Read
                    sDateFormat = oRdr.Item("DateFormat")
                    Select Case sDateFormat
                        Case "0"
                            sDateFormat = "dd/MM/yy"
                        Case "1"
                            sDateFormat = "dd/MM/yyyy"
                        Case "2"
                            sDateFormat = "MM/dd/yy"
                        Case "3"
                            sDateFormat = "MM/dd/yyyy"
                        Case "4"
                            sDateFormat = "yyyy/MM/dd"
                        Case "5"
                            sDateFormat = "dd/MMMM/yyyy"
                    End Select
                End While
                oRdr.Close()
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                LogInfo("Error in sub TestQueryForm::GetDateFormat: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
            Finally
                Cleanup(oRdr, oCmd, oConn)
            End Try
        End If
        Return sDateFormat
    End Function

#Region "SP List Combobox"
    ''' <summary>
    ''' Builds ConnectionString from the selected option, then adds one combo value per procedure,
    ''' with the name as the value and a running index from 1 as the description. Existing values
    ''' are not cleared first, and errors are only logged, leaving whatever was added.
    ''' </summary>
    Private Sub FillSPList()
        Dim oCombo As SAPbouiCOM.ComboBox = oForm.Items.Item("cmbSP").Specific
        Dim oSAP As SAPbouiCOM.OptionBtn = oForm.Items.Item("SAP").Specific
        Dim bSap As Boolean = oSAP.Selected

        If bSap Then
            ConnectionString = BuildSAPConnectionString()
        Else
            ConnectionString = BuildConnectionString()
        End If

        Dim sQuery As String = ""
        If m_bSQL Then
            Dim oCon As SqlClient.SqlConnection = Nothing
            Dim oCmd As SqlClient.SqlCommand = Nothing
            Dim oRdr As SqlClient.SqlDataReader = Nothing

            Try
                oCon = New SqlClient.SqlConnection(ConnectionString)
                oCon.Open()
                ' Doubling "]" keeps the name a single bracketed identifier; for example, a]b
                ' becomes [a]]b].
                sQuery = "select * from [" & Replace(m_sSyletorDB, "]", "]]") & "].information_schema.routines where routine_type = 'Procedure'"
                oCmd = New SqlClient.SqlCommand(sQuery, oCon)
                oRdr = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim ix As Integer = 1
                While oRdr.Read()
                    oCombo.ValidValues.Add(oRdr("SPECIFIC_NAME"), ix.ToString)
                    ix = ix + 1
                End While

                oRdr.Close()
                SqlClient.SqlConnection.ClearPool(oCon)
            Catch ex As Exception
                LogInfo("Error in sub TestSP::FillSPList: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
            Finally
                Cleanup(oRdr, oCmd, oCon)
            End Try

        Else
            Dim oCon As Odbc.OdbcConnection = Nothing
            Dim oCmd As Odbc.OdbcCommand = Nothing
            Dim oRdr As Odbc.OdbcDataReader = Nothing

            Try
                oCon = New Odbc.OdbcConnection(ConnectionString)
                oCon.Open()
                ' ODBC binds "?" placeholders by position, so the parameter name "@schema" has no
                ' effect. A Nothing database name is sent as "".
                sQuery = "SELECT PROCEDURE_NAME FROM PROCEDURES WHERE SCHEMA_NAME = ?"
                oCmd = New Odbc.OdbcCommand(sQuery, oCon)
                oCmd.Parameters.AddWithValue("@schema", If(m_sSyletorDB, ""))
                oRdr = oCmd.ExecuteReader(CommandBehavior.CloseConnection)

                Dim iCol As Integer = 0
                Dim iRow As Integer = 0
                Dim bBlank As Boolean = False

                If oDataTable IsNot Nothing Then oDataTable.Rows.Clear()
                Do While oRdr.Read
                    iRow = iRow + 1
                    oCombo.ValidValues.Add(oRdr("PROCEDURE_NAME").ToString, iRow.ToString)
                Loop
                oRdr.Close()
            Catch ex As Exception
                LogInfo("Error in sub TestSP::FillSPList: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
            Finally
                Cleanup(oRdr, oCmd, oCon)
            End Try
        End If
    End Sub
#End Region

#Region "LoadSp"
    ''' <summary>
    ''' In the SQL branch it loads the selected procedure's definition into the text box, rewritten
    ''' from CREATE to ALTER. In the ODBC branch it executes the current text-box content and closes
    ''' the reader without changing the box.
    ''' </summary>
    Private Sub LoadSP()
        Dim oCombo As SAPbouiCOM.ComboBox = oForm.Items.Item("cmbSP").Specific
        Dim sSPName As String = oCombo.Selected.Value
        Dim oEditText As SAPbouiCOM.EditText = oForm.Items.Item("Query").Specific
        Dim oSAP As SAPbouiCOM.OptionBtn = oForm.Items.Item("SAP").Specific

        Dim bSap As Boolean = oSAP.Selected

        If bSap Then
            ConnectionString = BuildSAPConnectionString()
        Else
            ConnectionString = BuildConnectionString()
        End If

        Dim sText As String = ""
        Dim sQuery As String = ""
        If m_bSQL Then
            Dim oConn As SqlClient.SqlConnection = Nothing
            Dim oCmd As SqlClient.SqlCommand = Nothing
            Dim oRdr As SqlClient.SqlDataReader = Nothing

            Try
                oConn = New SqlClient.SqlConnection(ConnectionString)
                oConn.Open()
                ' Switching database makes OBJECT_ID resolve the name inside m_sSyletorDB rather
                ' than the login's default database.
                oConn.ChangeDatabase(m_sSyletorDB)

                sQuery = "SELECT OBJECT_DEFINITION (OBJECT_ID(@name)) text"
                oCmd = New SqlClient.SqlCommand(sQuery, oConn)
                ' The name is qualified with dbo, so MyProc is looked up as dbo.MyProc. An unknown
                ' name yields NULL, whose ToString is "".
                oCmd.Parameters.AddWithValue("@name", "dbo." & sSPName)
                oRdr = oCmd.ExecuteReader

                If oRdr.Read And (oRdr.Item("text").ToString.Length > 0) Then
                    sText = sText + oRdr.Item("text").ToString
                    ' Replaces every case-sensitive occurrence, including any inside the body or
                    ' comments, so "CREATE PROCEDURE" becomes "ALTER PROCEDURE".
                    sText = sText.Replace("CREATE", "ALTER")
                End If

                ' Assigned even when empty, so the previous procedure's text is cleared.
                oEditText.Value = sText
                oRdr.Close()
                SqlClient.SqlConnection.ClearPool(oConn)

            Catch ex As Exception
                LogInfo("Error in sub TestSPForm::LoadSPd: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
            Finally
                Cleanup(oRdr, oCmd, oConn)
            End Try
        Else

            Dim oConn As Odbc.OdbcConnection = Nothing
            Dim oCmd As Odbc.OdbcCommand = Nothing
            Dim oRdr As Odbc.OdbcDataReader = Nothing

            Try
                oConn = New Odbc.OdbcConnection(ConnectionString)
                oConn.Open()

                sQuery = oEditText.Value
                oCmd = New Odbc.OdbcCommand(sQuery, oConn)
                oRdr = oCmd.ExecuteReader(CommandBehavior.CloseConnection)

                oRdr.Close()

            Catch ex As Exception
                LogInfo("Error in sub TestQueryForm::FillGrid: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
            Finally
                Cleanup(oRdr, oCmd, oConn)
            End Try
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Handles only after-action events on the form "TestSP". Run focuses the text box and
    ''' activates menu "772", Cancel closes the form, and any combo selection reloads the procedure
    ''' text.
    ''' </summary>
    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent
        Dim sStep As String = ""

        Try
            ' Events with a negative FormType are ignored before any other check.
            If pVal.FormType < 0 Then Exit Sub
            If pVal.Before_Action = True Then
                Exit Sub
            End If

            If FormUID <> "TestSP" Then
                Exit Sub
            End If


            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    sStep = "TestQueryForm et_CLICK"
                    Select Case pVal.ItemUID
                        Case "Run"
                            Dim oEditText As SAPbouiCOM.EditText = oForm.Items.Item("Query").Specific
                            ' Focus moves to Query first, so that item is active when the menu
                            ' item below is activated.
                            oForm.Items.Item("Query").Click(BoCellClickType.ct_Regular)
                            oAppSBO.ActivateMenuItem("772")
                            BubbleEvent = False
                        Case "2"
                            sStep = "Cancel PRESSED"
                            oForm.Close()
                            BubbleEvent = False
                    End Select
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    ' Fires for a combo selection anywhere on this form; cmbSP is the only combo
                    ' that LoadRegular adds.
                    LoadSP()
                    BubbleEvent = False

            End Select
            BubbleEvent = False
            Exit Sub
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            LogInfo("Error in sub TestQueryForm::App_ItemEvent: " & sStep & " : " & ex.Message)
        End Try
    End Sub

    Public Delegate Sub TestSPDelegate()

    ''' <summary>
    ''' Stores the callback, then shows the form and brings it to the front. It returns at once
    ''' rather than waiting for the form to close.
    ''' </summary>
    Public Sub DoModal(ByVal TestSPFunc As TestSPDelegate)
        fnTestSPDelegate = TestSPFunc

        oForm.Visible = True
        oForm.Select()
    End Sub

End Class
End Namespace
