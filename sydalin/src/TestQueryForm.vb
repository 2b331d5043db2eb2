Imports System
Imports System.Globalization
Imports SAPbouiCOM
Imports System.Xml
Imports System.Windows.Forms
Imports System.Threading
Imports System.Text
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Runtime.InteropServices
Imports System.IO


Namespace sydalin
''' <summary>
''' Hosts a SAP Business One form, "TestQuery", where the user types SQL into a text box, picks SAP
''' or SYLETOR with two option buttons and clicks Run to see the result rows in a grid. The
''' constructor stores its dependencies and calls Show, which runs LoadRegular to build the form, or
''' to reuse one already open, and then makes it visible. App_ItemEvent watches every application
''' item event and routes Run clicks on this form to FillGrid and Cancel clicks to closing the form.
''' FillGrid builds a connection string from an INI file with a decrypted password and runs the
''' query through SqlClient or ODBC. Each connection builder resets the shared m_bSQL flag from the
''' INI DBType, and FillGrid then uses that flag to pick the provider.
''' </summary>
Class TestQueryForm

    ''' <summary>
    ''' Holds a table name, control key and document number; IsFilled is true only when both
    ''' TableName and ControlKey are non-empty, and because And evaluates both operands, both fields
    ''' must be set before IsFilled is read.
    ''' </summary>
    Public Class FormData
        Public Overloads ReadOnly Property IsFilled() As Boolean
            Get
                Return TableName.Length > 0 And ControlKey.Length > 0
            End Get
        End Property
        Public TableName As String
        Public ControlKey As String
        Public DocumentNumber As String
    End Class

    ''' <summary>
    ''' Exposes the current foreground window as an IWin32Window so it can be passed as an owner to
    ''' Windows Forms dialogs; the private constructor and shared instance make it a single reusable
    ''' object.
    ''' </summary>
    Public Class ActiveWindow
        Implements IWin32Window
        Private Declare Function GetForegroundWindow Lib "user32.dll" () As Integer

        Private Shared _window As New ActiveWindow

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Active() As IWin32Window
            Get
                Return _window
            End Get
        End Property

        Public ReadOnly Property Handle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
            Get
                ' Calls GetForegroundWindow on every read, so the handle reflects whichever window
                ' is in front at that moment rather than when the object was created.
                Return New IntPtr(GetForegroundWindow)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Rebuilt on every Run by FillGrid from the option the user selected.
    ''' </summary>
    Private ConnectionString As String = ""
    ''' <summary>
    ''' Connection string read by GetDateFormat for both the SqlClient and ODBC paths.
    ''' </summary>
    Private SAPConnectionString As String = ""

    ''' <summary>
    ''' Declared WithEvents so App_ItemEvent receives item events for all forms; the handler filters
    ''' them by form UID.
    ''' </summary>
    Private WithEvents oAppSBO As SAPbouiCOM.Application = Nothing
    Private WithEvents oForm As SAPbouiCOM.Form = Nothing

    Private oConfig As SyletorInterfaceConfig = Nothing

    Private m_sSyletorDB As String
    Private oHandler As SBOHandler

    ''' <summary>
    ''' True selects SqlClient and false selects the HANA ODBC driver; each call to
    ''' BuildConnectionString or BuildSAPConnectionString overwrites it from the INI DBType key.
    ''' </summary>
    Private m_bSQL As Boolean = True


    Private oDBDataSource As SAPbouiCOM.DBDataSource
    Private oGrid As SAPbouiCOM.Grid = Nothing

    ''' <summary>
    ''' The data table named "Grid" that feeds oGrid; it is picked up from an existing form in
    ''' LoadRegular or created on the first Run.
    ''' </summary>
    Private oDataTable As SAPbouiCOM.DataTable

    ''' <summary>
    ''' Chooses between the HDBODBC and HDBODBC32 driver names when a HANA connection string is
    ''' built.
    ''' </summary>
    Private m_b64 As Boolean = False

    ''' <summary>
    ''' Errors are written to the status bar and the log instead of being thrown, so construction
    ''' can finish without a visible form.
    ''' </summary>
    Public Sub New(ByRef app As SAPbouiCOM.Application, ByRef parent As SAPbouiCOM.Form, ByRef oCfg As SyletorInterfaceConfig, ByRef oSBO As SBOHandler, ByVal sSyletorDB As String, ByVal b64 As Boolean)

        On Error GoTo errHandler

        oAppSBO = app
        oConfig = oCfg
        oHandler = oSBO
        m_sSyletorDB = sSyletorDB
        m_b64 = b64

        Show()
        Exit Sub

errHandler:

        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        LogInfo("Error in sub RepForm::New: " & Err.Description)

    End Sub

    Public Sub Show()
        ' sFuncName records the step in progress so the log line names where the failure happened.
        On Error GoTo errHandler
        Dim sFuncName As String

        sFuncName = "LoadRegular"
        LoadRegular()

        sFuncName = "oForm.Visible = True"
        oForm.Visible = True
        Exit Sub
errHandler:

        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        LogInfo("Error in sub TestQuery::Show: " & sFuncName & " : " & Err.Description)
    End Sub

    ''' <summary>
    ''' If a form with UniqueID "TestQuery" is already open, this rebinds oGrid and oDataTable to it
    ''' and returns without adding items, so the controls are created only once per form.
    ''' </summary>
    Private Sub LoadRegular()

        Dim sFuncName As String = ""
        Dim i As Integer
        Dim dTop As Long, dHeight As Long
        Dim oItem As SAPbouiCOM.Item
        Dim oButton As SAPbouiCOM.Button
        Dim oFormCreationParams As FormCreationParams
        Dim oOptionBtn As OptionBtn

        Try
            sFuncName = "Search for oForm"
            For i = 0 To oAppSBO.Forms.Count - 1
                If oAppSBO.Forms.Item(i).UniqueID = "TestQuery" Then
                    oForm = oAppSBO.Forms.Item(i)
                    oGrid = oForm.Items.Item("Grid").Specific
                    ' The form has no data table until Run has been clicked at least once, so
                    ' oDataTable stays unset in that case.
                    If oForm.DataSources.DataTables.Count > 0 Then oDataTable = oForm.DataSources.DataTables.Item("Grid")
                    Exit Sub
                End If
            Next

            sFuncName = "Add a new form oForm"
            oFormCreationParams = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
            oFormCreationParams.BorderStyle = 4
            oFormCreationParams.UniqueID = "TestQuery"
            oFormCreationParams.FormType = "TestQuery"

            Try
                ' A lookup by key raises when the form is absent, and the Catch then creates it
                ' from the creation params.
                oForm = oAppSBO.Forms.Item("TestQuery")
            Catch

                oForm = oAppSBO.Forms.AddEx(oFormCreationParams)
            End Try

            ' The params object is passed to KillObject only after the form exists, because AddEx
            ' needs it.
            KillObject(oFormCreationParams)

            ' One-character user data sources that the SAP and SYLETOR option buttons are bound
            ' to.
            oForm.DataSources.UserDataSources.Add("SAP", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
            oForm.DataSources.UserDataSources.Add("SYLETOR", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)

            sFuncName = "Set the oForm properties"
            oForm.Title = "Test Query"
            oForm.Width = 700
            oForm.Height = 500

            sFuncName = "Adding an Cancel button"
            oItem = oForm.Items.Add("2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            ' Places Cancel 30 pixels in from the right and bottom edges; with a client width W,
            ' its left edge is W - 95.
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "Run"

            oButton = oItem.Specific
            oButton.Caption = "Cancel"

            sFuncName = "Adding an Run button"
            oItem = oForm.Items.Add("Run", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            ' Run sits left of Cancel: W - 30 - 130 - 20 = W - 180, so its right edge at W - 115
            ' leaves a 20-pixel gap before Cancel.
            oItem.Left = oForm.ClientWidth - 30 - (2 * oItem.Width) - 20

            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "2"

            oButton = oItem.Specific
            oButton.Caption = "Run"

            ' Vertical layout: the option buttons sit at 15, the query box at 15 + 29 = 44, and
            ' the grid at 44 + 180 + 10 = 234, ending at 414.
            dTop = 15
            dHeight = 29

            sFuncName = "Adding SQL Option Button"
            oItem = oForm.Items.Add("SAP", SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON)
            oItem.Width = 100
            ' The SAP button spans W - 250 to W - 150, and SYLETOR starts at W - 115, giving a
            ' 35-pixel gap between the two.
            oItem.Left = oForm.ClientWidth - 120 - 30 - oItem.Width
            oItem.Top = dTop
            oItem.Height = 19

            oOptionBtn = oItem.Specific
            oOptionBtn.DataBind.SetBound(True, "", "SAP")
            oOptionBtn.Caption = "SAP"

            sFuncName = "Adding HANA Option Button"
            oItem = oForm.Items.Add("SYLETOR", SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON)
            oItem.Width = 100
            oItem.Left = oForm.ClientWidth - 15 - oItem.Width
            oItem.Top = dTop
            oItem.Height = 19
            oOptionBtn = oItem.Specific
            oOptionBtn.DataBind.SetBound(True, "", "SYLETOR")

            oOptionBtn.Caption = "SYLETOR"
            ' Grouping makes the two buttons mutually exclusive; SYLETOR starts selected, so Run
            ' uses BuildConnectionString unless the user switches to SAP.
            oOptionBtn.GroupWith("SAP")
            oOptionBtn.Selected = True


            sFuncName = "Adding Query TextBox"
            ' Multi-line edit whose Value is executed as-is by FillGrid.
            oItem = oForm.Items.Add("Query", SAPbouiCOM.BoFormItemTypes.it_EXTEDIT)
            oItem.Width = 655
            oItem.Left = 15
            oItem.Top = dTop + dHeight
            oItem.Height = 180

            sFuncName = "Adding Grid"
            oItem = oForm.Items.Add("Grid", SAPbouiCOM.BoFormItemTypes.it_GRID)
            oItem.Width = 655
            oItem.Left = 15
            oItem.Top = dTop + dHeight + 180 + 10
            oItem.Height = 180

            oGrid = oForm.Items.Item("Grid").Specific

        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            LogInfo("Error in sub RepForm::LoadRegular: " & sFuncName & " : " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Base64-decodes the input, decrypts it with DES using the UTF-8 bytes of the key's first
    ''' eight characters and a fixed eight-byte IV, writes through a CryptoStream into a
    ''' MemoryStream, then decodes the plaintext as UTF-8; FlushFinalBlock removes the padding.
    ''' </summary>
    Private Function Decrypt(ByVal stringToDecrypt As String) As String
        Dim key As String = "<ENCRYPTION_KEY>"
        Dim inputByteArray(stringToDecrypt.Length) As Byte

        Try

            Dim byKey() As Byte = System.Text.Encoding.UTF8.GetBytes(Left(key, 8))
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider

            inputByteArray = Convert.FromBase64String(stringToDecrypt)

            Dim ms As New System.IO.MemoryStream
            Dim cs As New System.Security.Cryptography.CryptoStream(ms, des.CreateDecryptor(byKey, _
                                    New Byte() {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}), _
                                        System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
            Decrypt = encoding.GetString(ms.ToArray)

        Catch ex As Exception

            Decrypt = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reads one INI value into a 1024-character buffer; the API returns the number of characters
    ''' copied and only that prefix is kept, so longer values are cut. For example, a missing DBType
    ''' key with default "SQL" gives L = 3 and returns "SQL".
    ''' </summary>
    Private Function INIRead(ByVal INIPath As String, ByVal SectionName As String, _
                    ByVal KeyName As String, ByVal DefaultValue As String) As String

        Dim ret As String = Space(1024)
        Dim L As Integer = GetPrivateProfileString(SectionName, KeyName, DefaultValue, _
                                                   ret, ret.Length, INIPath)

        ' When the key is missing and the default is empty, L is 0 and the function returns an
        ' empty string.
        If L > 0 Then
            Dim temp() As String = ret.Split(Chr(0))
            INIRead = ret.Substring(0, L)
        Else
            INIRead = ""
        End If

    End Function

    ''' <summary>
    ''' Binds to the ANSI variant of the API, so strings are marshalled as ANSI.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" _
        (ByVal lpApplicationName As String, ByVal lpKeyName As String, _
         ByVal lpDefault As String, ByVal lpReturnedString As String, _
         ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Reads the connection settings from the INI section named after the current company database,
    ''' such as a section headed by the company's database name, and rebuilds m_bSQL as a side
    ''' effect that FillGrid relies on.
    ''' </summary>
    Private Function BuildSAPConnectionString() As String

        Dim sDBType As String
        Dim Server As String
        Dim DatabaseName As String
        Dim UserID As String
        Dim Password As String
        Dim INIPath As String = System.Windows.Forms.Application.StartupPath + "\smadardb.ini"
        Dim Syletor As String = oAppSBO.Company.DatabaseName

        sDBType = INIRead(INIPath, "Common", "DBType", "SQL")
        ' The match is exact and case-sensitive: only "SQL", or a missing key, selects SqlClient,
        ' and any other value selects ODBC.
        m_bSQL = (sDBType = "SQL")
        Server = INIRead(INIPath, Syletor, "DataSource", "")
        DatabaseName = INIRead(INIPath, Syletor, "InitialCatalog", "")
        UserID = INIRead(INIPath, Syletor, "UserID", "")
        Password = INIRead(INIPath, Syletor, "Password", "")
        Password = Decrypt(Password)


        BuildSAPConnectionString = ""

        If m_bSQL Then
            BuildSAPConnectionString = "Data Source=" & Server & ";Initial Catalog=" & DatabaseName & ";Persist Security Info=True;User ID=" & UserID & ";Password=" & Password

        Else
            ' The HANA strings carry only server, user and password, so the InitialCatalog value
            ' read above is not used on this path.
            If m_b64 Then
                BuildSAPConnectionString = "DRIVER={HDBODBC};SERVERNODE=" & Server & ";UID=" & UserID & ";PWD=" & Password
            Else
                BuildSAPConnectionString = "DRIVER={HDBODBC32};SERVERNODE=" & Server & ";UID=" & UserID & ";PWD=" & Password
            End If
        End If

    End Function

    ''' <summary>
    ''' Tries the fixed "Connection" section first and falls back to "Connection_" plus the company
    ''' database name only when that section has no DataSource; all later keys are then read from
    ''' whichever section supplied the server.
    ''' </summary>
    Private Function BuildConnectionString(Optional ByVal bCreateDB As Boolean = False) As String

        Dim sDBType As String
        Dim Server As String
        Dim DatabaseName As String
        Dim UserID As String
        Dim Password As String
        Dim INIPath As String = System.Windows.Forms.Application.StartupPath + "\smadardb.ini"
        Dim Connection As String = "Connection"

        sDBType = INIRead(INIPath, "Common", "DBType", "SQL")
        m_bSQL = (sDBType = "SQL")
        Server = INIRead(INIPath, Connection, "DataSource", "")

        If Server = "" Then
            Connection = "Connection_" & oAppSBO.Company.DatabaseName
            Server = INIRead(INIPath, Connection, "DataSource", "")
        End If

        DatabaseName = INIRead(INIPath, Connection, "InitialCatalog", "")
        UserID = INIRead(INIPath, Connection, "UserID", "")
        Password = INIRead(INIPath, Connection, "Password", "")
        Password = Decrypt(Password)

        If m_bSQL Then
            If Not bCreateDB Then
                BuildConnectionString = "Data Source=" & Server & ";Initial Catalog=" & DatabaseName & ";Persist Security Info=True;User ID=" & UserID & ";Password=" & Password

            Else
                ' With bCreateDB set, Initial Catalog is left blank, so the SQL Server connection
                ' is not tied to a particular database.
                BuildConnectionString = "Data Source=" & Server & ";Initial Catalog= ;Persist Security Info=True;User ID=" & UserID & ";Password=" & Password
            End If
        Else
            If m_b64 Then
                BuildConnectionString = "DRIVER={HDBODBC};SERVERNODE=" & Server & ";UID=" & UserID & ";PWD=" & Password
            Else
                BuildConnectionString = "DRIVER={HDBODBC32};SERVERNODE=" & Server & ";UID=" & UserID & ";PWD=" & Password
            End If
        End If

    End Function

    ''' <summary>
    ''' Reads DateFormat and DateSep from OADM and turns format codes 0 to 5 into .NET date
    ''' patterns; an unknown code is returned unchanged, and no rows or an error returns whatever
    ''' sDF held, starting as an empty string.
    ''' </summary>
    Private Function GetDateFormat() As String

        Dim sDF As String = String.Empty
        Dim sSQL As String
        Dim sDS As Object

        sSQL = ""

        If (m_bSQL) Then

            Dim oConn As SqlConnection
            Dim oCmd As SqlCommand
            Dim oReader As SqlDataReader

            oConn = Nothing
            oCmd = Nothing
            oReader = Nothing

            Try

                sSQL = "SELECT [DateFormat],[DateSep] FROM [OADM]"

                oConn = New SqlConnection(SAPConnectionString)

                oConn.Open()

                oCmd = New SqlCommand(sSQL, oConn)

                oReader = oCmd.ExecuteReader(CommandBehavior.CloseConnection)

                ' Switches the calling thread's culture to he-IL, and the change remains in effect
                ' after this function returns.
                Thread.CurrentThread.CurrentCulture = New CultureInfo("he-IL")

                While oReader.Read

                    sDF = oReader.Item("DateFormat")
                    sDS = oReader.Item("DateSep")


                    ' Example: DateFormat "3" with DateSep "." gives "MM.dd.yyyy"; if there are
                    ' several rows, the last one read wins.
                    Select Case sDF

                        Case "0"
                            sDF = "dd" & sDS & "MM" & sDS & "yy"
                        Case "1"
                            sDF = "dd" & sDS & "MM" & sDS & "yyyy"
                        Case "2"
                            sDF = "MM" & sDS & "dd" & sDS & "yy"
                        Case "3"
                            sDF = "MM" & sDS & "dd" & sDS & "yyyy"
                        Case "4"
                            sDF = "yyyy" & sDS & "MM" & sDS & "dd"
                        Case "5"
                            sDF = "dd" & sDS & "MMMM" & sDS & "yyyy"

                    End Select
                End While


                oReader.Close()

                ' Clears the pool for this connection string so no pooled connection is left open
                ' after the read.
                SqlConnection.ClearPool(oConn)

            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                LogInfo("Error in sub TestQueryForm::GetDateFormat: " & ex.Message & vbNewLine & "SQL Query : " & sSQL)
            Finally
                ' Cleanup runs in Finally, so the reader, command and connection are handed to it
                ' on both success and failure.
                Cleanup(oReader, oCmd, oConn)
            End Try
        Else

            Dim oConn As OdbcConnection
            Dim oCmd As OdbcCommand
            Dim oReader As OdbcDataReader

            oConn = Nothing
            oCmd = Nothing
            oReader = Nothing

            Try

                ' Builds "SCHEMA"."OADM" from the uppercased company database name and doubles any
                ' embedded quote; for example, sbodemo becomes "SBODEMO"."OADM".
                sSQL = "SELECT " & ControlChars.Quote & "DateFormat" & ControlChars.Quote & " FROM " & ControlChars.Quote & oAppSBO.Company.DatabaseName.ToUpper.Replace(ControlChars.Quote, ControlChars.Quote & ControlChars.Quote) & ControlChars.Quote _
                & "." & ControlChars.Quote & "OADM" & ControlChars.Quote


                oConn = New OdbcConnection(SAPConnectionString)

                oConn.Open()

                oCmd = New OdbcCommand(sSQL, oConn)

                oReader = oCmd.ExecuteReader(CommandBehavior.CloseConnection)

                Thread.CurrentThread.CurrentCulture = New CultureInfo("he-IL")

                While oReader.Read

                    sDF = oReader.Item("DateFormat")
                    Select Case sDF

                        ' This path reads no separator and always builds the pattern with "/".
                        Case "0"
                            sDF = "dd/MM/yy"
                        Case "1"
                            sDF = "dd/MM/yyyy"
                        Case "2"
                            sDF = "MM/dd/yy"
                        Case "3"
                            sDF = "MM/dd/yyyy"
                        Case "4"
                            sDF = "yyyy/MM/dd"
                        Case "5"
                            sDF = "dd/MMMM/yyyy"

                    End Select
                End While


                oReader.Close()


            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                LogInfo("Error in sub TestQueryForm::GetDateFormat: " & ex.Message & vbNewLine & "SQL Query : " & sSQL)
            Finally
                Cleanup(oReader, oCmd, oConn)
            End Try
        End If

        Return sDF

    End Function


    ''' <summary>
    ''' Picks the connection source from the option buttons, runs the query text through SqlClient
    ''' or ODBC according to m_bSQL, builds the grid columns from the first result row, and copies
    ''' every value into the shared data table. When the query returns no rows, no columns are
    ''' added, the grid is not rebound and the count shown is 0.
    ''' </summary>
    Private Sub FillGrid()
        Dim bIsSAP As Boolean
        Dim oDC As SAPbouiCOM.DataColumn


        Dim oEdit As SAPbouiCOM.EditText
        oEdit = oForm.Items.Item("Query").Specific
        Dim sQuery As String = ""
        Dim oOption As SAPbouiCOM.OptionBtn = oForm.Items.Item("SAP").Specific
        bIsSAP = oOption.Selected


        ' Building either connection string also resets m_bSQL, so the provider comes from the INI
        ' DBType while the option button only chooses which section is read.
        If bIsSAP Then
            ConnectionString = BuildSAPConnectionString()
        Else
            ConnectionString = BuildConnectionString()
        End If


        ' The "Grid" data table is created once per form and then reused, with its contents
        ' cleared on each run.
        If oForm.DataSources.DataTables.Count = 0 Then
            oDataTable = oForm.DataSources.DataTables.Add("Grid")
        End If

        oDataTable.Clear()

        If m_bSQL Then

            Dim cnAdd As SqlClient.SqlConnection = Nothing
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim reader As SqlClient.SqlDataReader = Nothing


            Try

                cnAdd = New System.Data.SqlClient.SqlConnection(ConnectionString)
                cnAdd.Open()


                sQuery = oEdit.Value

                cmd = New System.Data.SqlClient.SqlCommand(sQuery, cnAdd)
                reader = cmd.ExecuteReader(CommandBehavior.CloseConnection)


                Dim rowCnt As Integer = 0
                Dim iCol As Integer = 0
                Dim bAdded As Boolean = False

                oDataTable.Rows.Clear()

                While reader.Read()


                    ' Column setup waits for the first row so the reader's field names can be
                    ' used; every column is alphanumeric with length 254, whatever the source
                    ' type.
                    If Not bAdded Then

                        For iCol = 0 To reader.FieldCount - 1

                            oDC = oDataTable.Columns.Add(reader.GetName(iCol), SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
                        Next

                        ' The grid is bound only after the columns exist, so grid columns can then
                        ' be looked up by the reader's field names.
                        oGrid.DataTable = oDataTable

                        Dim oGridColumn As SAPbouiCOM.GridColumn
                        For iCol = 0 To reader.FieldCount - 1
                            oGridColumn = oGrid.Columns.Item(reader.GetName(iCol))
                            oGridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
                            oGridColumn.TitleObject.Caption = reader.GetName(iCol)
                            oGridColumn.Visible = True

                        Next

                        bAdded = True

                    End If

                    ' Appends one empty row; rowCnt equals that row's zero-based index when the
                    ' cells are filled.
                    oDataTable.Rows.Add(1)
                    For iCol = 0 To reader.FieldCount - 1
                        ' A per-cell Try means a value that cannot be stored is logged with its
                        ' column and row, and the remaining cells are still filled.
                        Try
                            oDataTable.Columns.Item(reader.GetName(iCol)).Cells.Item(rowCnt).Value = reader.GetValue(iCol)
                        Catch ex2 As Exception
                            oAppSBO.SetStatusBarMessage("Error : " & ex2.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            LogInfo("Error in sub TestQueryForm::FillGrid: column " & reader.GetName(iCol) & " row " & rowCnt.ToString & " : " & ex2.Message)
                        End Try

                    Next
                    rowCnt = rowCnt + 1
                End While
                reader.Close()

                ' Clears the connection pool for this string once the reader has been closed.
                SqlClient.SqlConnection.ClearPool(cnAdd)

                ' The number shown is the count of rows read into the grid, not a count reported
                ' by the database.
                MsgBox.Show(rowCnt.ToString & " RecordsAffected")

            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                LogInfo("Error in sub TestQueryForm::FillGrid: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
            Finally
                ' Runs on success and on failure, so reader, command and connection always reach
                ' Cleanup.
                Cleanup(reader, cmd, cnAdd)
            End Try


        Else


            Dim cnAdd As OdbcConnection = Nothing
            Dim cmd As OdbcCommand = Nothing
            Dim reader As OdbcDataReader = Nothing


            Try
                cnAdd = New OdbcConnection(ConnectionString)
                cnAdd.Open()

                sQuery = oEdit.Value

                cmd = New OdbcCommand(sQuery, cnAdd)
                reader = cmd.ExecuteReader(CommandBehavior.CloseConnection)


                Dim rowCnt As Integer = 0
                Dim iCol As Integer = 0
                Dim bAdded As Boolean = False


                ' Mirrors the SqlClient path with ODBC types; this branch does not clear a
                ' connection pool afterwards.
                oDataTable.Rows.Clear()
                While reader.Read()


                    If Not bAdded Then

                        For iCol = 0 To reader.FieldCount - 1

                            oDC = oDataTable.Columns.Add(reader.GetName(iCol), SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
                        Next

                        oGrid.DataTable = oDataTable

                        Dim oGridColumn As SAPbouiCOM.GridColumn
                        For iCol = 0 To reader.FieldCount - 1
                            oGridColumn = oGrid.Columns.Item(reader.GetName(iCol))
                            oGridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
                            oGridColumn.TitleObject.Caption = reader.GetName(iCol)
                            oGridColumn.Visible = True

                        Next

                        bAdded = True


                    End If

                    oDataTable.Rows.Add(1)
                    For iCol = 0 To reader.FieldCount - 1
                        Try
                            oDataTable.Columns.Item(reader.GetName(iCol)).Cells.Item(rowCnt).Value = reader.GetValue(iCol)
                        Catch ex2 As Exception
                            oAppSBO.SetStatusBarMessage("Error : " & ex2.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            LogInfo("Error in sub TestQueryForm::FillGrid: column " & reader.GetName(iCol) & " row " & rowCnt.ToString & " : " & ex2.Message)
                        End Try

                    Next
                    rowCnt = rowCnt + 1
                End While
                reader.Close()

                MsgBox.Show(rowCnt.ToString & " RecordsAffected")

            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                LogInfo("Error in sub TestQueryForm::FillGrid: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
            Finally
                Cleanup(reader, cmd, cnAdd)
            End Try

        End If


    End Sub

    ''' <summary>
    ''' Receives item events for every form, ignores negative form types, the before-action phase
    ''' and any form other than "TestQuery", then acts on clicks after the default processing has
    ''' run: Run executes FillGrid and item "2" closes the form.
    ''' </summary>
    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent
        Dim sFuncName As String = ""

        Try
            If (pVal.FormType < 0) Then Exit Sub
            If pVal.Before_Action Then Exit Sub

            If (FormUID <> "TestQuery") Then Exit Sub

            Select Case pVal.EventType

                Case SAPbouiCOM.BoEventTypes.et_CLICK


                    sFuncName = "TestQueryForm et_CLICK"
                    Select Case pVal.ItemUID

                        Case "Run"
                            FillGrid()

                        Case "2"
                            sFuncName = "Cancel PRESSED"
                            oForm.Close()
                    End Select

            End Select


        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            LogInfo("Error in sub TestQueryForm::App_ItemEvent: " & sFuncName & " : " & ex.Message)
        End Try

    End Sub


End Class
End Namespace
