' Shows a SAP Business One form that lists scanned-document records joined to one customer's
' business documents, with optional date-range and file-extension filters, and lets the user open,
' print or email the listed files. The constructor stores the connection settings and calls Show,
' which reads the company date format before LoadRegular builds or reuses the single "DocCol"
' form. App_ItemEvent drives the rest: a Perform click calls Perform (SqlClient) or PerformHana
' (ODBC), which join one SELECT per document type from FillDocsForTable* and BuildAddQuery*String
' into a UNION ALL loaded into the grid. bSQL, sDateFormat and the sort fields
' m_sSortBy/m_sOrderBy are shared by these methods and persist between runs.
Imports System.Globalization
Imports System.Reflection
Imports System.ComponentModel
Imports System.Data.SqlClient

Namespace sydalin
''' <summary>
''' One instance backs the form whose UniqueID is "DocCol". Because oAppSBO is declared WithEvents,
''' App_ItemEvent receives item events from every open form, so the handler filters on form and item
''' ids itself.
''' </summary>
Class DocColForm
    Dim ConnectionString As String = ""
    ''' <summary>
    ''' Used for every direct database call in this class. It is opened as a SqlConnection when bSQL
    ''' is True and as an OdbcConnection otherwise, so it must suit the back end that bSQL selects.
    ''' </summary>
    Dim SAPConnectionString As String = ""

    ''' <summary>
    ''' Set once in New; its ItemEvent reaches App_ItemEvent through the Handles clause.
    ''' </summary>
    Private WithEvents oAppSBO As SAPbouiCOM.Application = Nothing
    Private WithEvents oForm As SAPbouiCOM.Form = Nothing
    ''' <summary>
    ''' oGrid and oDataTable are found or created in LoadRegular. BuildColumns rebinds them before
    ''' each query, which makes oDataTable the grid's data table.
    ''' </summary>
    Private oGrid As SAPbouiCOM.Grid = Nothing

    Private oConfig As SyletorInterfaceConfig = Nothing
    Private oConfigTable As ConfigTable = Nothing
    Private oLng As TransTable = Nothing

    ''' <summary>
    ''' Name of the scan-record table: "ScanDocs_" plus the company database name, so database DB1
    ''' gives ScanDocs_DB1. FillDocsForTable* place it after m_sSyletorDB.
    ''' </summary>
    Private m_sTableName As String = ""
    Private oDataTable As SAPbouiCOM.DataTable
    ''' <summary>
    ''' A .NET exact-parse pattern that GetDateFormat builds from the company date settings. It must
    ''' be set before any date box is parsed, and Show ensures this by reading it before the form is
    ''' built.
    ''' </summary>
    Private sDateFormat As String

    ''' <summary>
    ''' Prefix for the scan table. On the SqlClient path it already ends in ".dbo." with the name in
    ''' brackets (docs gives [docs].dbo.), so the table follows directly. On the ODBC path it is the
    ''' upper-cased schema name, and FillDocsForTableHana adds the dot.
    ''' </summary>
    Private m_sSyletorDB As String

    Private oGridTypes As SAPbouiCOM.Grid = Nothing
    Private oDTDocTypes As SAPbouiCOM.DataTable

    ''' <summary>
    ''' Holds a column name quoted for the back end. Empty means no sort has been chosen yet;
    ''' FillDocsForTable* then fill in the document-type column with ASC and keep it here for later
    ''' runs.
    ''' </summary>
    Private m_sSortBy As String = "" 'name of column to order by query
    ''' <summary>
    ''' Flipped between ASC and DESC on each header double-click, so double-clicking the same header
    ''' twice reverses the order and then restores it.
    ''' </summary>
    Private m_sOrderBy As String = "ASC" 'asc/desc orderby string
    ''' <summary>
    ''' The SBOHandler passed to New; ThreadTask prints through it.
    ''' </summary>
    Private oHandler As SBOHandler
    ''' <summary>
    ''' Only the most recent print thread is kept. Each Print click replaces this reference while
    ''' earlier threads keep running.
    ''' </summary>
    Dim trd As System.Threading.Thread
    ''' <summary>
    ''' True selects SqlClient and bracket-quoted T-SQL. False selects ODBC with double-quoted names
    ''' and upper-cased schema names. Every query method branches on it.
    ''' </summary>
    Dim bSQL As Boolean = False
    ''' <summary>
    ''' Choose from dialog data
    ''' </summary>
    Public Class FormData
        ''' <summary>
        ''' TableName and ControlKey are the two fields IsFilled requires; DocumentNumber is not
        ''' part of that check.
        ''' </summary>
        Public TableName As String
        Public ControlKey As String
        Public DocumentNumber As String


        ''' <summary>
        ''' True only when both names are non-empty. And evaluates both sides, so both fields must
        ''' be non-Nothing whenever this is read.
        ''' </summary>
        Public ReadOnly Property IsFilled As Boolean
            Get
                Return TableName.Length > 0 And ControlKey.Length > 0
            End Get
        End Property
    End Class

    'Helper class to be able to pass the "owner" when the object is shown as dialog
    Public Class ActiveWindow
        Implements System.Windows.Forms.IWin32Window

        ''' <summary>
        ''' Single shared instance. Its Handle is computed on each read, so it reports whichever
        ''' window is in the foreground when a dialog asks for its owner, not the one at creation
        ''' time.
        ''' </summary>
        Private Shared _window As New ActiveWindow
        Public Shared ReadOnly Property Active() As System.Windows.Forms.IWin32Window
            Get
                Return _window
            End Get
        End Property

        ''' <summary>
        ''' Private, so Active is the only way to get an instance.
        ''' </summary>
        Private Sub New()
            ' Make constructor private
        End Sub

        ''' <summary>
        ''' Declared as Integer; Handle wraps the result in an IntPtr.
        ''' </summary>
        Private Declare Function GetForegroundWindow Lib "user32.dll" () As Integer

        ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
            Get
                Return New IntPtr(GetForegroundWindow)
            End Get
        End Property

    End Class

    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias _
   "GetPrivateProfileStringA" (ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, _
        ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Returns True when a base table named OPQT exists in the company database. Perform and
    ''' PerformHana call it to decide whether the project plan type joins the document list. On any
    ''' error the result stays False, so that type is left out after a status-bar message and a log
    ''' entry.
    ''' </summary>
    Private Function IsOPQTExists() As Boolean
        Dim sQry As String = ""
        IsOPQTExists = False

        If bSQL Then
            Dim cn As SqlConnection = Nothing
            Dim cmd As SqlCommand = Nothing
            Dim oRecordSet As SqlDataReader = Nothing
            Try
                sQry = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME =N'OPQT' AND TABLE_TYPE = N'BASE TABLE'"
                cn = New SqlConnection(SAPConnectionString)
                cn.Open()
                cmd = New SqlCommand(sQry, cn)
                ' CloseConnection ties the connection to the reader. The reader, command and
                ' connection are all passed to cleanup in the Finally block, whatever the outcome.
                oRecordSet = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                IsOPQTExists = oRecordSet.HasRows
                cn.Close()
                ' ClearPool empties the SqlClient pool for this connection string, so the next
                ' call opens a fresh physical connection.
                SqlConnection.ClearPool(cn)
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Call LogInfo("Error in sub DocColForm::IsOPQTExists: Query : " & sQry & " : " & ex.Message)
            Finally
                cleanup(oRecordSet, cmd, cn)
            End Try
            ' Leaves before the ODBC branch; the Finally block above has already run.
            Exit Function
        End If
        Dim cnHana As System.Data.Odbc.OdbcConnection = Nothing
        Dim cmdHana As System.Data.Odbc.OdbcCommand = Nothing
        Dim oRsHana As System.Data.Odbc.OdbcDataReader = Nothing
        Try
            ' The ODBC back end looks in the SYS.M_TABLES catalog and counts both row-store and
            ' column-store tables.
            sQry = "SELECT TABLE_NAME  FROM ""SYS"".""M_TABLES"" WHERE TABLE_TYPE IN ('ROW', 'COLUMN') AND TABLE_NAME = 'OPQT'"
            cnHana = New System.Data.Odbc.OdbcConnection(SAPConnectionString)
            cnHana.Open()
            cmdHana = New System.Data.Odbc.OdbcCommand(sQry, cnHana)
            oRsHana = cmdHana.ExecuteReader(CommandBehavior.CloseConnection)
            IsOPQTExists = oRsHana.HasRows
            cnHana.Close()
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Call LogInfo("Error in sub DocColForm::IsOPQTExists: Query : " & sQry & " : " & ex.Message)
        Finally
            cleanup(oRsHana, cmdHana, cnHana)
        End Try
    End Function

    ''' <summary>
    ''' Builds the "DocCol" form once and wires up its items, data sources and choose-from-lists. If
    ''' a form with that UniqueID is already open, it only rebinds oForm, oGrid and oDataTable to
    ''' that form and returns, so a second DocColForm object shares the same form. The item ids
    ''' created here (txtClient, chFrom, ChExt, TxtExt, tmpEdt, Perform, Static4, doc_grid, Button)
    ''' are the ones App_ItemEvent and the query builders look up later.
    ''' </summary>
    Private Sub LoadRegular()
        Dim sFunction As String = ""
        Dim oItem, oItem1 As SAPbouiCOM.Item
        Dim oEdit As SAPbouiCOM.EditText
        Dim oButton As SAPbouiCOM.Button
        Dim oCheckBox As SAPbouiCOM.CheckBox
        Dim aStaticText As SAPbouiCOM.StaticText
        Dim i As Integer
        Dim nTop As Long
        Dim oCreationParams As SAPbouiCOM.FormCreationParams

        Dim nRowStep As Long

        Try

            sFunction = "Search for oForm"
            For i = 0 To oAppSBO.Forms.Count - 1
                If oAppSBO.Forms.Item(i).UniqueID = "DocCol" Then
                    oForm = oAppSBO.Forms.Item(i)
                    oGrid = oForm.Items.Item("doc_grid").Specific
                    oDataTable = oForm.DataSources.DataTables.Item("MyDataTable")

                    Exit Sub
                End If
            Next
            ' Forms.Item throws when no form has that id, and the Catch then creates the form from
            ' the prepared parameters. The parameters object is released right afterwards in
            ' either case.
            sFunction = "Add a new form oForm"
            oCreationParams = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
            oCreationParams.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Fixed
            oCreationParams.UniqueID = "DocCol"
            oCreationParams.FormType = "DocCol"
            Try
                oForm = oAppSBO.Forms.Item("DocCol")
            Catch
                oForm = oAppSBO.Forms.AddEx(oCreationParams)
            End Try
            KillObject(oCreationParams)

            ' The user data sources must exist before the edits and check boxes below bind to them
            ' by name. The two check-box sources hold one character each, for the checked value.
            oForm.DataSources.UserDataSources.Add("txtClient", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 30)
            oForm.DataSources.UserDataSources.Add("FromDate", SAPbouiCOM.BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("ToDate", SAPbouiCOM.BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("chFrom", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
            oForm.DataSources.UserDataSources.Add("ChExt", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)


            sFunction = "Set the oForm properties"
            ' Each caption goes through oLng with a key and an English fallback text; every
            ' caption on the form follows this pattern.
            oForm.Title = oLng(oForm.UniqueID, "Customer documents collection")
            oForm.Width = 830
            oForm.Height = 550

            sFunction = "Adding an OK button"
            ' The bottom buttons are placed from the right edge. Cancel starts at ClientWidth-95,
            ' OK at ClientWidth-170, Print at ClientWidth-245 and the 105-wide Email at
            ' ClientWidth-360. This leaves 10 pixels between neighbours, and the row ends 30
            ' pixels from the edge.
            oItem = oForm.Items.Add("OK", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 30 - 2 * oItem.Width - 10
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "OK")

            sFunction = "Adding an Cancel button"
            ' The Cancel button uses item id "2". App_ItemEvent closes the form on a click of "2"
            ' in the same way as on "OK".
            oItem = oForm.Items.Add("2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "OK"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Cancel")

            sFunction = "Adding an Print button"
            oItem = oForm.Items.Add("Print", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 30 - 3 * oItem.Width - 20
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "2"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Print")

            sFunction = "Adding an eMail button"
            oItem = oForm.Items.Add("Email", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 105
            oItem.Left = oForm.ClientWidth - 30 - 195 - 30 - oItem.Width
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "Print"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Email")

            ' Filter rows sit nRowStep apart, starting at nTop. The client row is at 15, the dates
            ' at 44, the extension at 73, Perform and the found count at 102, and the grid starts
            ' at 131. The grid height is ClientHeight minus 170 (15 + 5*29 + 10).
            nTop = 15
            nRowStep = 29


            sFunction = "Adding control chooseFromList for Users"
            ' The client code box is bound to the txtClient data source. The choose-from-list
            ' result is written to that source, and the Perform click reads the box value as the
            ' customer code to match.
            oItem = oForm.Items.Add("txtClient", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 120 - oItem.Width
            oItem.Top = nTop
            oItem.Height = 19
            Dim oClientEdit As SAPbouiCOM.EditText
            oClientEdit = oItem.Specific
            oClientEdit.DataBind.SetBound(True, "", "txtClient")

            oItem = oForm.Items.Add("lblClient", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            oItem.Left = oForm.ClientWidth - 15 - oItem.Width
            oItem.Top = nTop
            oItem.Height = 19
            oItem.LinkTo = "txtClient"
            aStaticText = oItem.Specific
            aStaticText.Caption = oLng("client", "Client")

            ' CFL1 and CFL2 must exist before the client box and the image button are given those
            ' ids further down.
            AddChooseFromList()

            sFunction = "Adding controls for filter files extension"
            ' ChExt starts unchecked, so the extension box stays disabled until the user ticks it.
            ' After that, ITEM_PRESSED in App_ItemEvent keeps the two in step.
            oItem = oForm.Items.Add("ChExt", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 200
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = nTop + 2 * nRowStep
            oCheckBox = oItem.Specific
            oCheckBox.DataBind.SetBound(True, "", "ChExt")
            oCheckBox.Checked = False
            oCheckBox.Caption = oLng("ChExt", "Show only files with extension")

            oItem = oForm.Items.Add("TxtExt", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 30 - 200 - 150 - 10
            oItem.Top = nTop + 2 * nRowStep
            oItem.Height = 19
            oEdit = oItem.Specific
            ' PDF is only the initial text; it acts as a filter only while ChExt is checked.
            oEdit.String = "PDF"

            ' A hidden edit placed above the visible area (Top -20). Clicking it, or making it the
            ' active item, moves focus off boxes that are about to be disabled, both here and in
            ' App_ItemEvent.
            oItem1 = oForm.Items.Add("tmpEdt", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem1.Top = -20
            oItem1.Click(SAPbouiCOM.BoCellClickType.ct_Regular)

            ' oCheckBox still refers to ChExt here, and oItem to the extension box.
            If oCheckBox.Checked Then
                oItem.Enabled = True
            Else
                oItem.Enabled = False
            End If

            sFunction = "Adding a Date Controls"
            ' chFrom turns the date filter on; the two date boxes are enabled only while it is
            ' checked.
            oItem = oForm.Items.Add("chFrom", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 30
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = nTop + nRowStep
            oItem.Height = 19
            oCheckBox = oItem.Specific
            oCheckBox.DataBind.SetBound(True, "", "chFrom")
            oCheckBox.Caption = ""

            'Adding a Per From Date:
            oItem = oForm.Items.Add("txtFrom", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 120 - 30 - oItem.Width
            oItem.Top = nTop + nRowStep
            oItem.Height = 19
            oEdit = oItem.Specific
            oEdit.DataBind.SetBound(True, "", "FromDate")

            oItem = oForm.Items.Add("lblFrom", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            oItem.Left = oForm.ClientWidth - 30 - 30 - oItem.Width
            oItem.Top = nTop + nRowStep
            oItem.Height = 19
            oItem.LinkTo = "txtFrom"
            aStaticText = oItem.Specific
            aStaticText.Caption = oLng("dateFrom", "From date")

            'Adding a Per To Date:
            oItem = oForm.Items.Add("txtTo", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 30 - 270 - 120 - oItem.Width
            oItem.Top = nTop + nRowStep
            oItem.Height = 19
            oEdit = oItem.Specific
            oEdit.DataBind.SetBound(True, "", "ToDate")

            ' oCheckBox now refers to the new chFrom box, so on creation the else branch clears
            ' and disables both date boxes. Errors here are ignored and do not stop the layout.
            Try
                If oCheckBox.Checked Then
                    oEdit = oForm.Items.Item("txtFrom").Specific
                    oItem1.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("txtFrom").Enabled = True
                    oEdit = oForm.Items.Item("txtTo").Specific
                    oForm.Items.Item("txtTo").Enabled = True
                Else
                    oEdit = oForm.Items.Item("txtFrom").Specific
                    oEdit.String = ""
                    oItem1.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("txtFrom").Enabled = False
                    oEdit = oForm.Items.Item("txtTo").Specific
                    oEdit.String = ""
                    oItem1.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("txtTo").Enabled = False
                End If
            Catch ex As Exception

            End Try

            oItem = oForm.Items.Add("lblTo", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            oItem.Left = oForm.ClientWidth - 30 - 270 - 30 - oItem.Width
            oItem.Top = nTop + nRowStep
            oItem.Height = 19
            oItem.LinkTo = "txtTo"
            aStaticText = oItem.Specific
            aStaticText.Caption = oLng("dateTo", "To date")

            sFunction = "Adding an Perform button"
            oItem = oForm.Items.Add("Perform", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 15 - oItem.Width
            oItem.Top = nTop + 3 * nRowStep
            oItem.Height = 19
            oItem.LinkTo = "add"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Perform")

            ' Adding a items found
            oItem = oForm.Items.Add("Static4", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 170
            oItem.Left = oForm.ClientWidth - 40 - 65 - oItem.Width
            oItem.Top = nTop + 3 * nRowStep
            oItem.Height = 19
            oItem.LinkTo = "txtTo"
            aStaticText = oItem.Specific
            ' The found-count label starts at 0 and is rewritten after each successful Perform.
            aStaticText.Caption = oLng("Found", "Found") & " 0 " & oLng("Docs", "Documents")

            ' The grid spans the form width less 30 pixels on each side. Its data table
            ' "MyDataTable" is created here and looked up by that name when the form is reused.
            oItem = oForm.Items.Add("doc_grid", SAPbouiCOM.BoFormItemTypes.it_GRID)
            oItem.Left = 30
            oItem.Top = nTop + 4 * nRowStep
            oItem.Width = oForm.ClientWidth - 60
            oItem.Height = oForm.ClientHeight - (nTop + 5 * nRowStep) - 10
            oItem.BackColor = 15924476
            oGrid = oItem.Specific
            oDataTable = oForm.DataSources.DataTables.Add("MyDataTable")

            ' Image button beside the client box, at a fixed position rather than one computed
            ' from ClientWidth. Its picture is CFL.BMP in the parent folder of the application's
            ' startup path. Its id "Button" is what App_ItemEvent checks for choose-from-list
            ' results.
            oItem = oForm.Items.Add("Button", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Left = 198
            oItem.Top = 88
            oButton = oItem.Specific
            oButton.Type = SAPbouiCOM.BoButtonTypes.bt_Image
            oItem.Width = 20
            oItem.Height = 20
            oButton.Image = System.IO.Directory.GetParent(System.Windows.Forms.Application.StartupPath).ToString & "\CFL.BMP"

            ' CFL1 with alias CardCode on the edit makes the list fill the box with the chosen
            ' record's CardCode. CFL2 on the button opens the same object type without the
            ' condition that is set on CFL1.
            oItem = oForm.Items.Item("txtClient")
            oClientEdit = oItem.Specific
            oClientEdit.DataBind.SetBound(True, "", "txtClient")
            oClientEdit.ChooseFromListUID = "CFL1"
            oClientEdit.ChooseFromListAlias = "CardCode"

            oButton.ChooseFromListUID = "CFL2"

        Catch ex As Exception
            ' sFunction names the last step reached, so the log shows where building stopped.
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Call LogInfo("Error in sub RepForm::LoadRegular: " & sFunction & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Stores the application, configuration and connection settings, then calls Show, so the form
    ''' appears as soon as the object is created. bSQL must be set before Show because GetDateFormat
    ''' branches on it. On error the message is shown and logged, and the object is still returned.
    ''' </summary>
    Public Sub New(ByRef app As SAPbouiCOM.Application, ByRef parent As SAPbouiCOM.Form, ByRef oCfg As SyletorInterfaceConfig, ByRef oSBO As SBOHandler, ByVal sConStr As String, ByVal sSAPConStr As String, ByVal sSyletorDB As String, ByVal SQL As Boolean)
        On Error GoTo Error_Handler
        oAppSBO = app
        oLng = oSBO.TransLang
        oConfig = oCfg
        oConfigTable = oSBO.ConfigTab
        ConnectionString = sConStr
        SAPConnectionString = sSAPConStr
        oHandler = oSBO
        m_sTableName = "ScanDocs_" & oAppSBO.Company.DatabaseName
        ' SqlClient form of the prefix: the database name in brackets followed by .dbo. It is
        ' replaced just below for the ODBC back end.
        m_sSyletorDB = "[" & sSyletorDB & "].dbo."
        bSQL = SQL
        ' ODBC form of the prefix: the upper-cased database name used as a schema, so docs becomes
        ' DOCS.
        If Not bSQL Then m_sSyletorDB = sSyletorDB.ToUpper
        Show()
        Exit Sub
Error_Handler:
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Call LogInfo("Error in sub RepForm::New: " & Err.Description)
    End Sub


    ''' <summary>
    ''' Reads the date format first, because LoadRegular and all later date parsing rely on
    ''' sDateFormat. It then builds or reuses the form and makes it visible. Calling it again brings
    ''' the form back, since LoadRegular only rebinds an existing form.
    ''' </summary>
    Public Sub Show()
        On Error GoTo Error_Handler
        sDateFormat = GetDateFormat()
        Dim sFunction As String
        sFunction = "LoadRegular"
        LoadRegular()
        sFunction = "oForm.Visible = True"
        oForm.Visible = True
        Exit Sub
Error_Handler:
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Call LogInfo("Error in sub DocCol::Show: " & sFunction & " : " & Err.Description)
    End Sub


    ''' <summary>
    ''' Adds two choose-from-list definitions from one parameter object, changing only its UniqueID
    ''' between them. Both use object type "2" with multi-selection on, but App_ItemEvent keeps only
    ''' the first selected value.
    ''' </summary>
    Private Sub AddChooseFromList()
        Try
            Dim oCFLs As SAPbouiCOM.ChooseFromListCollection = oForm.ChooseFromLists
            Dim oCFL As SAPbouiCOM.ChooseFromList = Nothing
            Dim oCFLCreationParams As SAPbouiCOM.ChooseFromListCreationParams = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_ChooseFromListCreationParams)

            ' Adding 2 CFL, one for the button and one for the edit text.

            oCFLCreationParams.MultiSelection = True
            oCFLCreationParams.ObjectType = "2"
            oCFLCreationParams.UniqueID = "CFL1"
            oCFL = oCFLs.Add(oCFLCreationParams)


            'Adding Conditions to CFL1
            Dim oCons As SAPbouiCOM.Conditions
            Dim oCon As SAPbouiCOM.Condition

            ' The CardType condition is set on CFL1 only. CFL2 is added afterwards from the
            ' creation parameters, which carry no conditions.
            oCons = oCFL.GetConditions()
            oCon = oCons.Add()
            oCon.Alias = "CardType"
            oCon.Operation = SAPbouiCOM.BoConditionOperation.co_NOT_EQUAL
            oCon.CondVal = "*"
            oCFL.SetConditions(oCons)

            oCFLCreationParams.UniqueID = "CFL2"
            oCFL = oCFLs.Add(oCFLCreationParams)

        Catch ex As Exception
            MsgBox.Show(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the company's date settings into a .NET pattern for Date.TryParseExact. Codes "0" to
    ''' "5" map to fixed patterns, and any other code is returned unchanged. An error or an empty
    ''' result returns an empty string. When several rows come back, the last one wins.
    ''' </summary>
    Private Function GetDateFormat() As String
        Dim sQry, sDateFormat As String

        sDateFormat = String.Empty
        sQry = ""
        If bSQL Then
            Dim cn As SqlConnection = Nothing
            Dim cmd As SqlCommand = Nothing
            Dim oRecordSet As SqlDataReader = Nothing
            Try
                sQry = "SELECT [DateFormat],[DateSep] FROM [OADM]"
                cn = New SqlConnection(SAPConnectionString)
                cn.Open()
                cmd = New SqlCommand(sQry, cn)
                oRecordSet = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                ' Sets the calling thread's culture to he-IL for the rest of the thread's life,
                ' not just for this method. The later TryParseExact calls use
                ' CultureInfo.CurrentCulture, so month names for code "5" are parsed in that
                ' culture.
                System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("he-IL")


                While oRecordSet.Read

                    sDateFormat = oRecordSet("DateFormat")
                    Dim sDateSep As Object = oRecordSet("DateSep")
                    ' For example, DateFormat "1" with DateSep "." gives "dd.MM.yyyy", and code
                    ' "4" with "-" gives "yyyy-MM-dd".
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
                oRecordSet.Close()
                SqlConnection.ClearPool(cn)
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Call LogInfo("Error in sub RepForm::GetDataFormat: " & ex.Message & " ; Query : " & sQry)
            Finally
                cleanup(oRecordSet, cmd, cn)
            End Try
            Return sDateFormat
        End If
        Dim cnHana As System.Data.Odbc.OdbcConnection = Nothing
        Dim cmdHana As System.Data.Odbc.OdbcCommand = Nothing
        Dim oRsHana As System.Data.Odbc.OdbcDataReader = Nothing
        Try
            ' The ODBC branch reads only the format code, from OADM in the schema named after the
            ' upper-cased company database, and always puts "/" between the parts.
            sQry = "SELECT ""DateFormat"" FROM """ & oAppSBO.Company.DatabaseName.ToUpper & """.""OADM"""
            cnHana = New System.Data.Odbc.OdbcConnection(SAPConnectionString)
            cnHana.Open()
            cmdHana = New System.Data.Odbc.OdbcCommand(sQry, cnHana)
            oRsHana = cmdHana.ExecuteReader(CommandBehavior.CloseConnection)
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("he-IL")

            While oRsHana.Read
                sDateFormat = oRsHana("DateFormat")
                ' In a .NET custom pattern "/" stands for the current culture's date separator, so
                ' the separator the user must type comes from the he-IL culture set above, not
                ' from the company settings.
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
            oRsHana.Close()
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Call LogInfo("Error in sub RepForm::GetDataFormat: " & ex.Message & " ; Query : " & sQry)
        Finally
            cleanup(oRsHana, cmdHana, cnHana)
        End Try
        Return sDateFormat
    End Function

    ''' <summary>
    ''' Handles item events from every form. The choose-from-list part runs first, for any form:
    ''' once the list closes, it copies the first column of the first selected row into the
    ''' txtClient data source if the event came from the txtClient box or the image button. An empty
    ''' selection writes an empty string. The rest reacts only to after-action events on "DocCol":
    ''' resize, header and cell double-clicks, unload, the extension check box, and clicks on chFrom
    ''' and the buttons.
    ''' </summary>
    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST Then
            Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
            oCFLEvento = pVal
            Dim sCFL_ID As String
            sCFL_ID = oCFLEvento.ChooseFromListUID
            ' This local oForm hides the field and refers to the form that raised the event.
            Dim oForm As SAPbouiCOM.Form = oAppSBO.Forms.Item(FormUID)
            Dim oCFL As SAPbouiCOM.ChooseFromList
            oCFL = oForm.ChooseFromLists.Item(sCFL_ID)
            If oCFLEvento.BeforeAction = False Then
                Dim oDataTable As SAPbouiCOM.DataTable
                oDataTable = oCFLEvento.SelectedObjects
                Dim val As String = ""
                Try
                    ' GetValue throws when nothing was selected; val then stays empty.
                    val = oDataTable.GetValue(0, 0)
                Catch ex As Exception
                End Try
                If pVal.ItemUID = "txtClient" Or pVal.ItemUID = "Button" Then
                    oForm.DataSources.UserDataSources.Item("txtClient").ValueEx = val
                End If
            End If
        End If

        Dim sFunction As String = ""
        Dim oItem As SAPbouiCOM.Item
        Dim oButton As SAPbouiCOM.Button
        Dim oCheckBox As SAPbouiCOM.CheckBox
        Dim oEdit, oEditClient, oEditFrom, oEditTo As SAPbouiCOM.EditText
        Dim aStaticText As SAPbouiCOM.StaticText
        Dim oMenuItem As SAPbouiCOM.MenuItem
        Dim oWindow As SAPbouiCOM.Form
        Dim sDocNumber As String

        Dim sDocType As String
        Dim oProgressBar As SAPbouiCOM.ProgressBar
        Dim bOK As Boolean


        Dim sClient, sFltr As String
        Dim bFromDate As Boolean
        Dim dFrom, dTo As DateTime
        Dim iCntr As Integer
        Dim lRow As Long
        Dim sPath, sCell, sAttachments As String
        Dim oColumn As SAPbouiCOM.GridColumn

        Try

            ' Negative form types are skipped before any other check.
            If pVal.FormType < 0 Then
                Exit Sub
            End If

            ' Only after-action events go on; every before-action event returns here.
            Select Case pVal.Before_Action
                Case True
                    Exit Sub
                Case False
            End Select

            If FormUID <> "DocCol" Then
                Exit Sub
            End If


            Select Case pVal.EventType

                ' Columns exist only after the first BuildColumns, so a resize before any search
                ' does nothing.
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    If oGrid.Columns.Count = 0 Then
                        Exit Sub
                    End If
                    oGrid.AutoResizeColumns()

                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If pVal.ItemUID = "doc_grid" Then
                        ' Row -1 is the column header, and a double-click there sorts by that
                        ' column. The name is quoted for the back end ([Name] or "Name"), the
                        ' direction flips, and a programmatic click on Perform reruns the search
                        ' through the et_CLICK branch below. The "#" row-number column is not
                        ' sortable.
                        If pVal.Row = -1 Then
                            BubbleEvent = False
                            sFunction = "SortByColumn"
                            If pVal.ColUID = "#" Then
                                Exit Sub
                            End If
                            m_sSortBy = If(bSQL, "[" & pVal.ColUID & "]", """" & pVal.ColUID & """")
                            If m_sOrderBy = "ASC" Then
                                m_sOrderBy = "DESC"
                            Else
                                m_sOrderBy = "ASC"
                            End If
                            oItem = oForm.Items.Item("Perform")
                            oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                        ElseIf pVal.Row >= -1 Then
                            If pVal.ColUID = oLng("Path", "Path") Then
                                sFunction = "OpenDocument"
                                sPath = oDataTable.GetValue(1, pVal.Row).Trim(" ")
                                If sPath = "" Then Exit Sub
                                sFunction = sFunction & " " & sPath
                                ' Process.Start opens the file with the program associated with
                                ' its type; a blank path does nothing.
                                Process.Start(sPath)
                            ElseIf pVal.ColUID = oLng("docnum", "Document Number") Then
                                sDocType = oDataTable.GetValue(6, pVal.Row).Trim(" ")
                                Try
                                    sDocNumber = oGrid.DataTable.GetValue(5, pVal.Row)
                                    ' oConfig.DocTypeToMenu turns the document-type text into a
                                    ' menu id. Activating that menu opens the document form, which
                                    ' then becomes the active form.
                                    oMenuItem = oAppSBO.Menus.Item(oConfig.DocTypeToMenu(sDocType))
                                    oMenuItem.Activate()
                                    oWindow = oAppSBO.Forms.ActiveForm


                                    ' ClientRep forms are left as opened, with no search.
                                    If oWindow.TypeEx = "ClientRep" Then
                                        If oWindow.TypeEx = "ClientRep" Then Exit Sub
                                    ElseIf oWindow.TypeEx = "385" Then
                                        oItem = oWindow.Items.Item("18")
                                        oAppSBO.SendKeys("{TAB}")
                                        oAppSBO.SendKeys("{TAB}")
                                        oWindow = oAppSBO.Forms.ActiveForm
                                        oItem = oWindow.Items.Item("6")
                                        oEdit = oItem.Specific

                                        oEdit.Value = sDocNumber

                                        oItem = oWindow.Items.Item("1")
                                        oButton = oItem.Specific()
                                        oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    Else
                                        ' Every other form is put into find mode. The number goes
                                        ' into the text box configured for the document type, and
                                        ' the configured button is clicked to run the search.
                                        oWindow.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                        oItem = oWindow.Items.Item(oConfig.DocTypeToTextBoxId(sDocType))
                                        oEditClient = oItem.Specific
                                        oEditClient.Value = sDocNumber
                                        oItem = oWindow.Items.Item(oConfig.DocTypeToButtonId(sDocType))
                                        oButton = oItem.Specific
                                        oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    End If
                                Catch ex As Exception
                                    oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    Call LogInfo("Error in sub DocColForm::App_ItemEvent: " & sFunction & " : " & ex.Message)
                                End Try
                            End If
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD
                    sFunction = "DocColForm FORM_UNLOAD"
                    ' When the form unloads, the form reference is handed to KillObject.
                    KillObject(oForm)

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED

                    Try
                        ' Checked is read as the state after the press. Focus moves to the hidden
                        ' tmpEdt first, so the extension box is not the active item when it is
                        ' disabled.
                        If pVal.ItemUID = "ChExt" Then
                            Dim oCheck As SAPbouiCOM.CheckBox = oForm.Items.Item("ChExt").Specific
                            oForm.ActiveItem = "tmpEdt"
                            If oCheck.Checked Then
                                oForm.Items.Item("TxtExt").Enabled = True
                            Else
                                oForm.Items.Item("TxtExt").Enabled = False
                            End If
                        End If
                    Catch ex As Exception

                    End Try

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    sFunction = "DocColForm et_CLICK"
                    Try
                        oEdit = oForm.Items.Item("tmpEdt").Specific
                        ' chFrom is handled on CLICK, where Checked still holds the state from
                        ' before the click. An unchecked box is about to become checked, so the
                        ' date boxes are enabled. A checked one is about to clear, so both boxes
                        ' are emptied and disabled.
                        If pVal.ItemUID = "chFrom" Then
                            oCheckBox = oForm.Items.Item("chFrom").Specific
                            oForm.ActiveItem = "tmpEdt"
                            If oCheckBox.Checked = False Then
                                oForm.Items.Item("txtFrom").Enabled = True
                                oForm.Items.Item("txtTo").Enabled = True
                            Else
                                oEdit = oForm.Items.Item("txtFrom").Specific
                                oEdit.String = ""
                                oEdit = oForm.Items.Item("txtTo").Specific
                                oEdit.String = ""
                                oForm.ActiveItem = "tmpEdt"
                                oForm.Items.Item("txtFrom").Enabled = False
                                oForm.Items.Item("txtTo").Enabled = False
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                    ' The buttons are also handled on CLICK, which is what the header double-click
                    ' triggers through oItem.Click.
                    Select Case pVal.ItemUID
                        Case "Perform"

                            sFunction = "Perform PRESSED"

                            ' The form stays frozen while the search runs. Every exit below,
                            ' including the error handler at the end of this method, unfreezes it.
                            oForm.Freeze(True)


                            ' The extension text is taken only when ChExt is checked. Otherwise
                            ' sFltr stays empty and no extension condition is added.
                            sFltr = ""
                            oCheckBox = oForm.Items.Item("ChExt").Specific
                            If oCheckBox.Checked Then
                                oEdit = oForm.Items.Item("TxtExt").Specific
                                sFltr = oEdit.String
                            End If


                            If oForm Is Nothing Then
                                oForm = oAppSBO.Forms.Item("DocCol")
                            End If
                            Dim sFromDate As String = ""
                            Dim sToDate As String = ""

                            oCheckBox = oForm.Items.Item("chFrom").Specific
                            bFromDate = oCheckBox.Checked
                            ' With the date filter on, at least one of the two dates must be
                            ' filled; if both are empty, the user gets a message and the search
                            ' stops. The dates used in the query are parsed again by
                            ' BuildAddQuery*String.
                            If bFromDate Then
                                oItem = oForm.Items.Item("txtFrom")
                                oEditFrom = oItem.Specific
                                If oItem.Enabled AndAlso oEditFrom.String.Length > 0 Then
                                    Date.TryParseExact(oEditFrom.String, sDateFormat, CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dFrom)
                                End If

                                oItem = oForm.Items.Item("txtTo")
                                oEdit = oItem.Specific
                                If oItem.Enabled AndAlso oEdit.String.Length > 0 Then
                                    Date.TryParseExact(oEdit.String, sDateFormat, CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dTo)
                                End If
                                If oEditFrom.String.Length = 0 And oEdit.String.Length = 0 Then
                                    oAppSBO.SetStatusBarMessage("Missing Date To or Date From", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    BubbleEvent = False
                                    oForm.Freeze(False)
                                    Exit Sub

                                End If

                            End If
                            Dim sUseNum As String = "N"
                            Dim sIsInv As String = "N"

                            oEditClient = oForm.Items.Item("txtClient").Specific
                            ' An empty client code sends focus to the client box and stops, with
                            ' no message. The code is required because each query part matches it
                            ' against the document's customer column.
                            If oEditClient.Value.Length = 0 Then
                                oForm.Items.Item("txtClient").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            Else
                                sClient = oEditClient.Value
                            End If

                            If bFromDate Then
                                oItem = oForm.Items.Item("txtFrom")
                                oEditFrom = oItem.Specific
                                If oEditFrom.String.Length > 0 Then
                                    oEditFrom.Active = True
                                End If

                                oItem = oForm.Items.Item("txtTo")
                                oEditTo = oItem.Specific
                                If oEditTo.String.Length > 0 Then
                                    oEditTo.Active = True
                                End If

                                ' The both-dates-empty rule is checked a second time here, after
                                ' any filled date box has been made active.
                                If oEditFrom.String.Length = 0 And oEditTo.String.Length = 0 Then
                                    oAppSBO.SetStatusBarMessage("Missing Date To or Date From", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    BubbleEvent = False
                                    oForm.Freeze(False)
                                    Exit Sub
                                End If
                            End If

                            ' The progress bar has a maximum of 50 and is left at 0. It is stopped
                            ' once the load ends.
                            oProgressBar = oAppSBO.StatusBar.CreateProgressBar("Loading Data", 50, True)
                            oProgressBar.Value = 0
                            ' bSQL picks the query builder. Both fill oDataTable, and both return
                            ' False after reporting an error.
                            If bSQL Then
                                bOK = Perform(sClient, sFltr)
                            Else
                                bOK = PerformHana(sClient, sFltr)
                            End If
                            If bOK Then
                                ' A single row whose path cell is empty or "0" is counted as no
                                ' document. For example, one row with an empty path shows "Found 0
                                ' Documents", while one real row shows 1.
                                lRow = oGrid.Rows.Count
                                oItem = oForm.Items.Item("Static4")
                                aStaticText = oItem.Specific
                                If lRow = 1 Then
                                    If oGrid.DataTable.GetValue(1, 0).ToString = "" Or oGrid.DataTable.GetValue(1, 0).ToString = "0" Then
                                        lRow = 0
                                    End If
                                End If
                                aStaticText.Caption = oLng("Found", "Found") & " " & lRow & " " & oLng("Docs", "Documents")
                                oGrid.AutoResizeColumns()
                                oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single

                                ' After each load every column is made read-only and single-row
                                ' selection is set, so Print and Email see at most one selected
                                ' row.
                                For Each oColumn In oGrid.Columns
                                    oColumn.Editable = False
                                Next
                                Try
                                    If IsNothing(oProgressBar) = False Then
                                        oProgressBar.Stop()
                                        oProgressBar = Nothing
                                    End If

                                Catch

                                End Try
                            Else
                                oProgressBar.Stop()
                                oProgressBar = Nothing
                            End If
                            oForm.Freeze(False)


                        Case "OK"
                            sFunction = "OK PRESSED"
                            oForm.Close()

                        Case "2"
                            sFunction = "Cancel PRESSED"
                            oForm.Close()

                        Case "Print"
                            'Print doc
                            sAttachments = ""

                            ' With no row selected, every row is printed; otherwise only the
                            ' selected one. Paths from column 1 are trimmed and joined with a
                            ' trailing "|", so a.pdf and b.pdf give "a.pdf|b.pdf|". ThreadTask
                            ' drops the empty last part.
                            If oGrid.Rows.SelectedRows.Count = 0 Then
                                For iCntr = 0 To oDataTable.Rows.Count - 1
                                    sCell = oDataTable.GetValue(1, iCntr).Trim(" ")
                                    sAttachments = sAttachments & sCell & "|"
                                Next
                            Else
                                For iCntr = 0 To oGrid.Rows.Count - 1
                                    If oGrid.Rows.IsSelected(iCntr) Then
                                        sCell = oDataTable.GetValue(1, iCntr).Trim(" ")
                                        sAttachments = sAttachments & sCell & "|"

                                    End If
                                Next
                            End If

                            ' Printing runs on a background thread so the client stays responsive.
                            ' As a background thread, it does not keep the process alive when the
                            ' application exits.
                            trd = New Threading.Thread(AddressOf ThreadTask)
                            trd.IsBackground = True
                            trd.Start(sAttachments)

                        Case "Email"

                            sAttachments = ""
                            ' Builds the same "|"-joined list as Print, then SendDocs prepares the
                            ' mail on this thread.
                            If oGrid.Rows.SelectedRows.Count = 0 Then
                                For iCntr = 0 To oDataTable.Rows.Count - 1
                                    sCell = oDataTable.GetValue(1, iCntr).Trim(" ")
                                    sAttachments = sAttachments & sCell & "|"
                                Next
                            Else
                                For iCntr = 0 To oGrid.Rows.Count - 1
                                    If oGrid.Rows.IsSelected(iCntr) Then
                                        sCell = oDataTable.GetValue(1, iCntr).Trim(" ")
                                        sAttachments = sAttachments & sCell & "|"

                                    End If
                                Next
                            End If
                            SendDocs(sAttachments)


                    End Select

            End Select

        Catch ex As Exception
            ' Unfreezes the form so an error during a search does not leave it frozen; sFunction
            ' tells which action failed.
            oForm.Freeze(False)
            oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Call LogInfo("Error in sub RepForm::App_ItemEvent: " & sFunction & " : " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Builds and runs the ODBC search for one customer code. Each document type in the list
    ''' becomes one SELECT from FillDocsForTableHana. These are joined with UNION ALL inside an
    ''' outer SELECT that numbers the rows, and the result replaces oDataTable's contents. Returns
    ''' True on success, or False after a status message and a log entry holding the full query.
    ''' </summary>
    Public Function PerformHana(ByVal sClient As String, Optional ByVal sFltr As String = "") As Boolean
        Dim cnHana As System.Data.Odbc.OdbcConnection = Nothing
        Dim cmdHana As System.Data.Odbc.OdbcCommand = Nothing
        Dim command As String = ""
        Dim oRsHana As System.Data.Odbc.OdbcDataReader = Nothing
        Try
            Dim i As Integer
            Dim sTableName, sAddStr, sOrder As String
            Dim sDocType As String
            'Build the columns
            Dim oDocTypeList As List(Of String)
            Dim sIsICT As String
            Dim sIsIns As String

            oDocTypeList = New List(Of String)()
            oDocTypeList.Add("134")
            oDocTypeList.Add("392")
            oDocTypeList.Add("139")
            oDocTypeList.Add("140")
            oDocTypeList.Add("133")
            oDocTypeList.Add("60090")
            oDocTypeList.Add("60091")
            oDocTypeList.Add("179")
            oDocTypeList.Add("180")
            oDocTypeList.Add("149")
            oDocTypeList.Add("143") 'Goods Receipt
            oDocTypeList.Add("181") ' Purchase return documents
            oDocTypeList.Add("142")
            oDocTypeList.Add("60110")
            oDocTypeList.Add("141")
            oDocTypeList.Add("60092")
            oDocTypeList.Add("182")
            oDocTypeList.Add("170")
            oDocTypeList.Add("992")
            oDocTypeList.Add("940") 'Transfer
            oDocTypeList.Add("651") 'Reversal
            oDocTypeList.Add("60126") 'Sales Opportunity
            oDocTypeList.Add("320") 'Blanket Agreement
            oDocTypeList.Add("65309") 'Service Order
            ' The project plan type is added only when OPQT exists, so those databases get one
            ' more entry. The UNION ALL joins adapt through oDocTypeList.Count.
            If IsOPQTExists() Then
                oDocTypeList.Add("540000988") ' Project Plan
            End If
            oDocTypeList.Add("426") 'Production Order

            ' Resets oDataTable and the grid columns before the query replaces them.
            BuildColumns(True)
            oDataTable.Rows.Clear()
            sDocType = ""
            sTableName = ""
            sOrder = ""
            i = 0
            ' The outer SELECT takes the fixed column aliases from every part and numbers the rows
            ' with row_number, ordered by the placeholder sOrder. The number is cast to text to
            ' match the text "#" column.
            command = "SELECT CAST(row_number() over (ORDER BY sOrder) AS nvarchar(10)) ""#"",""נתיב"", ""תאריך"", ""תיאור"", ""הערות"" ,""מספר"" ,""סוג מסמך"" FROM ("
            For Each sDocType In oDocTypeList
                i = i + 1
                ' Variants that share a table are told apart by flags. Type 60090 sets IsICT to Y,
                ' types 60091 and 60092 set isIns to Y, and every other type uses N for both. The
                ' flags are added to the condition only when the type maps to OINV (both flags) or
                ' OPCH (isIns only).
                sIsIns = "N"
                sIsICT = "N"
                sTableName = oConfig.FormTypeToTableName(sDocType)
                If sDocType = "60092" Then
                    sIsIns = "Y"
                End If
                If sDocType = "60090" Then
                    sIsICT = "Y"
                ElseIf sDocType = "60091" Then
                    sIsIns = "Y"
                End If

                ' For example, type 60091 mapped to OINV, with a date range, gets the date
                ' condition followed by And "IsICT" = N'N' And "isIns" = N'Y'.
                sAddStr = BuildAddQueryHanaString(sTableName)
                If sTableName = "OINV" Then
                    If sAddStr = "" Then
                        sAddStr = """IsICT"" = N'" & sIsICT & "' And ""isIns"" = N'" & sIsIns & "'"
                    Else
                        sAddStr = sAddStr & " And ""IsICT"" = N'" & sIsICT & "' And ""isIns"" = N'" & sIsIns & "'"
                    End If
                End If

                If sTableName = "OPCH" Then
                    If sAddStr = "" Then
                        sAddStr = """isIns"" = N'" & sIsIns & "'"
                    Else
                        sAddStr = sAddStr & " And ""isIns"" = N'" & sIsIns & "'"
                    End If
                End If

                ' sOrder is passed by reference and each call rewrites it; the value left by the
                ' last call is the one used.
                command = command & FillDocsForTableHana(sTableName, sAddStr, sClient, sOrder, sFltr)
                ' UNION ALL goes only between parts, not after the last one, because i is compared
                ' with the list count.
                If i < oDocTypeList.Count Then
                    command = command & " UNION ALL "
                End If

            Next
            command = command & ")t "
            command = command & " ORDER BY sOrder"
            command = command.Replace("sOrder", sOrder)



            cnHana = New System.Data.Odbc.OdbcConnection(SAPConnectionString)
            cnHana.Open()
            ' ExecuteQuery runs the command through the UI data table, which takes its columns and
            ' rows from the result.
            oDataTable.ExecuteQuery(command)
            cnHana.Close()
            oGrid.AutoResizeColumns()

            PerformHana = True

        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Call LogInfo("Error in sub DocColForm::PerformHana : " & ex.Message & " Query : " & command)
            PerformHana = False
        Finally
            cleanup(oRsHana, cmdHana, cnHana)

        End Try

    End Function
    ''' <summary>
    ''' SqlClient counterpart of PerformHana, with bracket quoting and the sap and syletor aliases.
    ''' If the data table cannot run the query, the same command is run through SqlClient instead.
    ''' Its rows are then copied one by one into the fixed columns from BuildColumns, reading each
    ''' reader column by its oLng caption.
    ''' </summary>
    Public Function Perform(ByVal sClient As String, Optional ByVal sFltr As String = "") As Boolean
        Dim cn As SqlConnection = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim oRecordSet As SqlDataReader = Nothing
        Dim command As String = ""
        Try
            Dim i As Integer
            Dim j As Long
            Dim sTableName, sAddStr, sOrder As String
            Dim sDocType As String
            'Build the columns
            Dim oDocTypeList As List(Of String)
            Dim sIsICT As String
            Dim sIsIns As String

            oDocTypeList = New List(Of String)()
            oDocTypeList.Add("134")
            oDocTypeList.Add("392")
            oDocTypeList.Add("139")
            oDocTypeList.Add("140")
            oDocTypeList.Add("133")
            oDocTypeList.Add("60090")
            oDocTypeList.Add("60091")
            oDocTypeList.Add("179")
            oDocTypeList.Add("180")
            oDocTypeList.Add("149")
            oDocTypeList.Add("143") 'Goods Receipt
            oDocTypeList.Add("181") ' Purchase return documents
            oDocTypeList.Add("142")
            oDocTypeList.Add("60110")
            oDocTypeList.Add("141")
            oDocTypeList.Add("60092")
            oDocTypeList.Add("182")
            oDocTypeList.Add("170")
            oDocTypeList.Add("992")
            oDocTypeList.Add("940") 'Transfer
            oDocTypeList.Add("651") 'Reversal
            oDocTypeList.Add("60126") 'Sales Opportunity
            oDocTypeList.Add("320") 'Blanket Agreement
            oDocTypeList.Add("65309") 'Service Order
            If IsOPQTExists() Then
                oDocTypeList.Add("540000988") ' Project Plan
            End If
            oDocTypeList.Add("426") 'Production Order

            BuildColumns(True)
            oDataTable.Rows.Clear()
            sDocType = ""
            sTableName = ""
            sOrder = ""
            i = 0
            ' convert(nvarchar(10), ...) turns the row number into text, as the "#" column is
            ' alphanumeric.
            command = "SELECT convert(nvarchar(10),ROW_NUMBER() OVER(Order by sOrder)) as [#],  [נתיב], [תאריך], [תיאור], [הערות] ,[מספר] ,[סוג מסמך] FROM ("
            For Each sDocType In oDocTypeList
                i = i + 1
                sIsIns = "N"
                sIsICT = "N"
                sTableName = oConfig.FormTypeToTableName(sDocType)
                If sDocType = "60092" Then
                    sIsIns = "Y"
                End If
                If sDocType = "60090" Then
                    sIsICT = "Y"
                ElseIf sDocType = "60091" Then
                    sIsIns = "Y"
                End If

                ' On this path the flags are qualified with the sap alias that FillDocsForTable
                ' gives the SAP table.
                sAddStr = BuildAddQueryString(sTableName)
                If sTableName = "OINV" Then
                    If sAddStr = "" Then
                        sAddStr = "sap.IsIct = N'" & sIsICT & "' And sap.IsIns = N'" & sIsIns & "'"
                    Else
                        sAddStr = sAddStr & " And sap.IsIct = N'" & sIsICT & "' And sap.IsIns = N'" & sIsIns & "'"
                    End If
                End If

                If sTableName = "OPCH" Then
                    If sAddStr = "" Then
                        sAddStr = "sap.IsIns = N'" & sIsIns & "'"
                    Else
                        sAddStr = sAddStr & " And sap.IsIns = N'" & sIsIns & "'"
                    End If
                End If

                command = command & FillDocsForTable(sTableName, sAddStr, sClient, sOrder, sFltr)
                If i < oDocTypeList.Count Then
                    command = command & " UNION ALL "
                End If

            Next
            command = command & ")t "
            command = command & " ORDER BY sOrder"
            command = command.Replace("sOrder", sOrder)

            ' ExecuteQuery is tried first. On any failure, the fallback below rebuilds the columns
            ' and fills them itself.
            Try
                oDataTable.ExecuteQuery(command)
            Catch ex As Exception
                BuildColumns(True)
                cn = New SqlConnection(SAPConnectionString)
                cn.Open()
                cmd = New SqlCommand(command, cn)
                oRecordSet = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                ' j is the index of the row being copied; Rows.Add appends one row before its
                ' cells are written.
                j = 0
                oDataTable.Rows.Clear()
                While oRecordSet.Read
                    oDataTable.Rows.Add()
                    oDataTable.Columns.Item("Path").Cells.Item(j).Value = oRecordSet(oLng("Path", "Path"))
                    oDataTable.Columns.Item("DocNum").Cells.Item(j).Value = oRecordSet(oLng("docnum", "docnum"))
                    oDataTable.Columns.Item("Description").Cells.Item(j).Value = oRecordSet(oLng("description", "description"))
                    oDataTable.Columns.Item("Date").Cells.Item(j).Value = oRecordSet(oLng("Date", "Date"))
                    oDataTable.Columns.Item("Remarks").Cells.Item(j).Value = oRecordSet(oLng("remarks", "remarks"))
                    oDataTable.Columns.Item("DocType").Cells.Item(j).Value = oRecordSet(oLng("doctype", "doctype"))
                    oDataTable.Columns.Item("#").Cells.Item(j).Value = oRecordSet(oLng("#", "#"))
                    j = j + 1
                End While
                oRecordSet.Close()
                cn.Close()
                SqlConnection.ClearPool(cn)
            End Try
            oGrid.AutoResizeColumns()

            Perform = True

        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Call LogInfo("Error in sub DocColForm::Perform: " & ex.Message & vbCrLf & "SQL Query : " & command)
            Perform = False
        Finally
            cleanup(oRecordSet, cmd, cn)

        End Try

    End Function

    ''' <summary>
    ''' Prints the "|"-separated paths one after another and skips blanks. The lock on oPrintLock
    ''' serialises printing across threads started by repeated Print clicks, with a 100 ms pause
    ''' after each file.
    ''' </summary>
    Private Sub ThreadTask(ByVal sPaths As Object)
        Dim aPaths() As String
        Dim sPath As String

        Dim i As Integer

        ' Split keeps the empty element after the final "|", which the blank check below skips.
        aPaths = Split(sPaths.ToString(), "|")

        For i = 0 To aPaths.Length - 1
            sPath = aPaths(i).Trim(" ")
            If sPath = "" Then
                Continue For
            End If
            SyncLock Me.oPrintLock
                oHandler.PrintReport(sPath, False)
                System.Threading.Thread.Sleep(100)
            End SyncLock
        Next
    End Sub
    ''' <summary>
    ''' One lock object per DocColForm, so prints from this form's threads run one at a time.
    ''' </summary>
    Private oPrintLock As Object = New Object

    ''' <summary>
    ''' Opens a new Outlook mail addressed to the customer in the txtClient box, attaches each
    ''' non-empty "|"-separated path, and shows it for the user to finish. The address lookup always
    ''' goes through SqlClient, so SAPConnectionString must be a SqlClient string here. Errors are
    ''' shown on the status bar and logged with the query. The reader, command and connection go to
    ''' cleanup in all cases.
    ''' </summary>
    Public Sub SendDocs(ByVal sAttachments As String)
        Dim sQry As String = ""
        Dim cn As SqlConnection = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim oRecordSet As SqlDataReader = Nothing
        Try
            Dim oOlMsg As Object
            Dim oOlFolder As Object
            Dim oOutlook As Object
            Dim oItem As SAPbouiCOM.Item
            Dim oEditClient As SAPbouiCOM.EditText
            Dim sClient As String
            Dim sEMail As String = ""
            Dim aAttachments As String()
            Dim i As Integer
            Try
                ' Outlook is reached by late binding, so the calls below are resolved at run time
                ' and fail inside the Try if Outlook is not available.
                oOutlook = CreateObject("Outlook.Application")

                oOlFolder = oOutlook.GetNamespace("MAPI").GetDefaultFolder(4)
                oOlMsg = oOutlook.CreateItem(0)
                oItem = oForm.Items.Item("txtClient")
                oEditClient = oItem.Specific
                sClient = oEditClient.Value

                cn = New SqlConnection(SAPConnectionString)
                cn.Open()
                ' The client code is passed as a parameter but compared with LIKE, so any % or _
                ' in it acts as a wildcard. When several business partners match, the last row's
                ' address is used.
                sQry = "SELECT [E_Mail] FROM [" & oAppSBO.Company.DatabaseName & "].dbo.OCRD WHERE [CardCode] Like @CardCode"
                cmd = New SqlCommand(sQry, cn)
                cmd.Parameters.AddWithValue("@CardCode", sClient)
                oRecordSet = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                sEMail = ""
                While oRecordSet.Read()
                    Try
                        sEMail = oRecordSet("E_Mail").ToString()
                    Catch ex As Exception
                    End Try
                End While
                oRecordSet.Close()
                SqlConnection.ClearPool(cn)


                ' .To gets the looked-up address, which stays empty when nothing matched;
                ' ResolveAll then resolves the recipients.
                With oOlMsg
                    .To = sEMail
                    .Subject = ""
                    .Body = ""
                    .Recipients.ResolveAll()

                    ' Empty parts, such as the one after the trailing "|", are skipped.
                    aAttachments = Split(sAttachments, "|")
                    For i = 0 To aAttachments.Length - 1
                        If Not aAttachments(i) = "" Then
                            .Attachments.Add(aAttachments(i))
                        End If
                    Next


                    ' Display(False) shows the message non-modally and returns, leaving the
                    ' sending to the user.
                    .Display(False)
                End With

                oOlMsg = Nothing
                oOlFolder = Nothing
                oOutlook = Nothing

            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Call LogInfo("Error in sub DocColForm::SendDocs: " & ex.Message & vbCrLf & "SQL Query : " & sQry)
            End Try
        Finally
            cleanup(oRecordSet, cmd, cn)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the date condition for one SAP table on the ODBC path, with double-quoted column
    ''' names and no alias. It reads the date boxes directly from the form, so it must run while the
    ''' form is open. It returns an empty string when the filter is off, when no date parses, or
    ''' when anything throws.
    ''' </summary>
    Private Function BuildAddQueryHanaString(ByVal sTableName As String) As String
        Dim sAddStr As String = ""
        Dim bDoDate As Boolean
        Dim dFrom, dTo As Date
        Dim bFrom, bTo As Boolean
        Dim oCheckBox As SAPbouiCOM.CheckBox
        Dim oItem As SAPbouiCOM.Item
        Dim oEditFrom, oEditTo As SAPbouiCOM.EditText
        Dim sDateField As String

        Try
            ' Later assignments override earlier ones. OJDT ends on RefDate, OSCL on createDate,
            ' OCRD on CreateDate, OCTR on StartDate, OCLG on CntctDate and OOPR on OpenDate; any
            ' other table uses DocDate.
            sDateField = "DocDate"
            If sTableName = "OSCL" Or sTableName = "OCRD" Then
                sDateField = "CreateDate"
            End If
            If sTableName = "OJDT" Then
                sDateField = "TaxDate"
            End If


            If sTableName = "OSCL" Then
                sDateField = "createDate"
            End If
            If sTableName = "OCTR" Then
                sDateField = "StartDate"
            End If
            If sTableName = "OCLG" Then
                sDateField = "CntctDate"
            End If
            If sTableName = "OOPR" Then
                sDateField = "OpenDate"
            End If
            If sTableName = "OJDT" Then
                sDateField = "RefDate"
            End If

            ' A date counts only if its box is enabled, non-empty and parses with sDateFormat;
            ' bFrom and bTo record the outcome.
            oItem = oForm.Items.Item("txtFrom")
            oEditFrom = oItem.Specific
            If oItem.Enabled AndAlso oEditFrom.String.Length > 0 Then
                bFrom = Date.TryParseExact(oEditFrom.String, sDateFormat, CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dFrom)
            End If

            oItem = oForm.Items.Item("txtTo")
            oEditTo = oItem.Specific
            If oItem.Enabled AndAlso oEditTo.String.Length > 0 Then
                bTo = Date.TryParseExact(oEditTo.String, sDateFormat, CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dTo)
            End If

            oCheckBox = oForm.Items.Item("chFrom").Specific
            bDoDate = oCheckBox.Checked

            If bDoDate Then
                ' Both dates filled gives an inclusive BETWEEN; a single date gives an open-ended
                ' bound. The test is on whether parsing succeeded, so a value that does not parse,
                ' or a disabled box, leaves that bound out.
                If bFrom And bTo Then
                    ' Dates go into the SQL as yyyy-MM-dd text inside N'' literals, each with a
                    ' leading space, so the result can follow WHERE or be joined with And.
                    sAddStr = sAddStr & " """ & sDateField & """ BETWEEN N'" & dFrom.ToString("yyyy-MM-dd") & "' AND N'" & dTo.ToString("yyyy-MM-dd") & "'"
                ElseIf bFrom Then
                    sAddStr = sAddStr & " """ & sDateField & """ >= N'" & dFrom.ToString("yyyy-MM-dd") & "'"
                ElseIf bTo Then
                    sAddStr = sAddStr & " """ & sDateField & """ <= N'" & dTo.ToString("yyyy-MM-dd") & "'"
                End If
            End If

            BuildAddQueryHanaString = sAddStr

        Catch ex As Exception
            BuildAddQueryHanaString = ""

        End Try

    End Function

    ''' <summary>
    ''' SqlClient counterpart of BuildAddQueryHanaString. It makes the same date-column choice and
    ''' parsing, but qualifies columns with the sap alias that FillDocsForTable gives the SAP table.
    ''' </summary>
    Private Function BuildAddQueryString(ByVal sTableName As String) As String
        Dim sAddStr As String = ""
        Dim bDoDate As Boolean
        Dim dFrom, dTo As Date
        Dim bFrom, bTo As Boolean
        Dim oCheckBox As SAPbouiCOM.CheckBox
        Dim oItem As SAPbouiCOM.Item
        Dim oEditFrom, oEditTo As SAPbouiCOM.EditText
        Dim sDateField, sItemName As String

        Try
            sDateField = "sap.DocDate"
            If sTableName = "OSCL" Or sTableName = "OCRD" Then
                sDateField = "sap.CreateDate"
            End If
            If sTableName = "OJDT" Then
                sDateField = "sap.TaxDate"
            End If


            If sTableName = "OSCL" Then
                sDateField = "sap.CreateDate"
            End If
            If sTableName = "OCTR" Then
                sDateField = "sap.StartDate"
            End If
            If sTableName = "OCLG" Then
                sDateField = "sap.CntctDate"
            End If
            If sTableName = "OOPR" Then
                sDateField = "sap.OpenDate"
            End If
            If sTableName = "OJDT" Then
                sDateField = "sap.RefDate"
            End If

            oItem = oForm.Items.Item("txtFrom")
            oEditFrom = oItem.Specific
            If oItem.Enabled AndAlso oEditFrom.String.Length > 0 Then
                bFrom = Date.TryParseExact(oEditFrom.String, sDateFormat, CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dFrom)
            End If

            oItem = oForm.Items.Item("txtTo")
            oEditTo = oItem.Specific
            If oItem.Enabled AndAlso oEditTo.String.Length > 0 Then
                bTo = Date.TryParseExact(oEditTo.String, sDateFormat, CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dTo)
            End If

            oCheckBox = oForm.Items.Item("chFrom").Specific
            bDoDate = oCheckBox.Checked

            If bDoDate Then
                ' Both dates filled gives an inclusive BETWEEN; a single date gives an open-ended
                ' bound. The test is on whether parsing succeeded, so a value that does not parse,
                ' or a disabled box, leaves that bound out.
                If bFrom And bTo Then
                    sAddStr = sAddStr & " " & sDateField & " BETWEEN N'" & dFrom.ToString("yyyy-MM-dd") & "' AND N'" & dTo.ToString("yyyy-MM-dd") & "'"
                ElseIf bFrom Then
                    sAddStr = sAddStr & " " & sDateField & " >= N'" & dFrom.ToString("yyyy-MM-dd") & "'"
                ElseIf bTo Then
                    sAddStr = sAddStr & " " & sDateField & " <= N'" & dTo.ToString("yyyy-MM-dd") & "'"
                End If
            End If


            sItemName = "sap."
            sItemName = sItemName & oConfig.TableNameToItemName(sTableName)

            BuildAddQueryString = sAddStr

        Catch ex As Exception
            BuildAddQueryString = ""

        End Try

    End Function

    ''' <summary>
    ''' Returns one SELECT for a single SAP table on the ODBC path. It matches scan records to that
    ''' table's documents for the customer code and adds the date and extension conditions. It also
    ''' sets the shared sort text through sOrder. On error it logs and returns an empty string.
    ''' </summary>
    Private Function FillDocsForTableHana(ByVal sTableName As String, ByVal sAddStr As String, ByVal sClientCode As String, ByRef sOrder As String, Optional ByVal sFltr As String = "") As String
        Dim sQuery As String = ""
        Dim sSAPDBName, sTable, sCardName, sCardCode, sDocDateName, sDocItem As String
        Dim sJDT1 As String
        Dim bFirstTime As Boolean = True
        Dim saFltr As String()
        Dim stFltr As String
        Dim sFltrToAdd As String
        Try

            ' Column names differ per table. The defaults CardCode and DocDate are replaced below
            ' for tables that name them otherwise, and sCardCode is the column matched against the
            ' customer code.
            sSAPDBName = oAppSBO.Company.DatabaseName.ToUpper()
            sCardName = "CardName"
            sCardCode = "CardCode"
            sDocDateName = "DocDate"

            sDocItem = oConfig.TableNameToItemName( _
            sTableName)
            If sTableName = "OSCL" Then
                sCardName = "custmrName"
                sCardCode = "customer"
                sDocDateName = "createDate"
            End If
            If sTableName = "OCRD" Then
                sCardName = "DocEntry"
                sDocDateName = "CreateDate"
            End If
            sJDT1 = ""
            ' Journal entries are matched through JDT1, with ShortName as the customer column and
            ' RefDate as the date.
            If sTableName = "OJDT" Then
                If oConfigTable.UseNum <> "Y" Then
                    sCardName = "TransId"
                Else
                    sCardName = "Number"
                End If
                sCardCode = "ShortName"
                sDocDateName = "RefDate"
                sJDT1 = "JDT1"
            End If
            If sTableName = "OCTR" Then
                sCardCode = "CstmrCode"
                sCardName = "CstmrName"
                sDocDateName = "StartDate"
                sDocItem = "ContractID"
            End If
            If sTableName = "OIPF" Then
                sCardName = "SuppName"
            End If
            If sTableName = "OCLG" Then
                sCardName = "CardCode"
                sCardCode = "CardCode"
                sDocDateName = "CntctDate"
            End If
            If sTableName = "OOPR" Then
                sDocDateName = "OpenDate"
                sDocItem = "OpprId"
            End If

            ' With no header chosen yet, the sort is the document-type caption ascending, and that
            ' choice is stored in the fields so later runs keep it. A sort on the document-number
            ' column uses that column alone. Any other column gets the document number as a second
            ' key in the same direction, so "Date" DESC gives "Date" DESC,"<number caption>"DESC.
            If m_sSortBy = "" Then
                m_sSortBy = """" & oLng("doctype", "Document Type") & """"
                m_sOrderBy = "ASC"
                sOrder = m_sSortBy & " " & m_sOrderBy
            Else
                If m_sSortBy = """" & oLng("docnum", "Document Number") & """" Then
                    sOrder = m_sSortBy & " " & m_sOrderBy
                Else
                    sOrder = m_sSortBy & " " & m_sOrderBy & ",""" & oLng("docnum", "Document Number") & """" & m_sOrderBy
                End If
            End If

            sTable = sSAPDBName & "." & sTableName 'sap document table
            If sAddStr <> "" Then
                sTable = "(SELECT * FROM " & sTable & " WHERE " & sAddStr & ")"
            End If

            ' The selected columns are DocTable, the scan path, the table's date column, the
            ' description, the remarks, the document-number column and the document-type text from
            ' oConfig, each aliased with its oLng caption. That constant type text is what a cell
            ' double-click later maps back to a menu.
            sQuery = "SELECT DocTable, ""PATH"" """ & oLng("Path", "Path") & """, """ & sDocDateName & """ """ & oLng("Date", "Date") & """, ""DESCRIPTION"" """ & oLng("Description", "Description") & """, ""REMARKS"" """ & oLng("Remarks", "Remarks") & """, """ & oConfig.TableNameToItemName(sTableName) & """ """ & oLng("docnum", "Document Number") & """, N'" & oConfig(sTableName) & "' """ & oLng("doctype", "Document Type") & """ "
            If sTableName = "OJDT" Then
                sQuery = sQuery & "FROM " & m_sSyletorDB & "." & m_sTableName & ", " & sSAPDBName & "." & sJDT1
            Else
                sQuery = sQuery & "FROM " & m_sSyletorDB & "." & m_sTableName & ", " & sSAPDBName & "." & sTableName
            End If
            ' DocNumber is compared with the SAP number column itself, so each scan record pairs
            ' with the document whose number it holds. DocTable must equal the table name.
            sQuery = sQuery & " WHERE DocNumber LIKE """ & oConfig.TableNameToItemName(sTableName) & """ And DocTable LIKE N'" & sTableName & "'"
            sQuery = sQuery & " AND "
            ' Single quotes in the customer code are doubled before it goes into the literal, so
            ' A'B becomes A''B. LIKE still treats % and _ in it as wildcards.
            sClientCode = sClientCode.Replace("'", "''")
            sQuery = sQuery & """" & sCardCode & """ LIKE N'" & sClientCode & "'"
            ' The date condition, without a table qualifier, is added to the joined query's WHERE.
            If sAddStr <> "" Then
                sQuery = sQuery & " AND " & sAddStr
            End If
            sFltrToAdd = ""
            If sFltr.Length > 0 Then
                ' Extensions are split on ; , . and *, upper-cased, and compared with the
                ' upper-cased path, so matching ignores case. For example, "pdf;*.tif" gives
                ' (UPPER(Path) LIKE '%.PDF' OR UPPER(Path) LIKE '%.TIF'), and "tar.gz" becomes two
                ' separate suffixes.
                saFltr = sFltr.Split(New String() {";", ",", ".", "*"}, StringSplitOptions.RemoveEmptyEntries)
                bFirstTime = True
                For Each stFltr In saFltr
                    If bFirstTime Then
                        sFltrToAdd = sFltrToAdd & " UPPER(Path) LIKE '%." & stFltr.ToUpper.Replace("'", "''") & "'"
                        bFirstTime = False
                    Else
                        sFltrToAdd = sFltrToAdd & " OR UPPER(Path) LIKE '%." & stFltr.ToUpper.Replace("'", "''") & "'"
                    End If
                Next
            End If
            If sFltrToAdd.Length > 0 Then
                sQuery = sQuery & " AND (" & sFltrToAdd & ")"
            End If
            FillDocsForTableHana = sQuery
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Call LogInfo("Error in sub DocColForm::FillDocsForTable: " & ex.Message & " SQL Query : " & sQuery)
            FillDocsForTableHana = ""
        End Try

    End Function
    ''' <summary>
    ''' SqlClient version of FillDocsForTableHana. The SAP table is aliased sap and the scan table
    ''' syletor, names are bracket-quoted, and the database prefix has three parts. Sort handling,
    ''' the join rule, the client match and the extension filter follow the same steps.
    ''' </summary>
    Private Function FillDocsForTable(ByVal sTableName As String, ByVal sAddStr As String, ByVal sClientCode As String, ByRef sOrder As String, Optional ByVal sFltr As String = "") As String
        Dim sQuery As String = ""
        Dim sSAPDBName, sTable, sCardName, sCardCode, sDocDateName, sDocItem As String
        Dim sJDT1 As String
        Dim bFirstTime As Boolean = True
        Dim saFltr As String()
        Dim stFltr As String
        Dim sFltrToAdd As String
        Try

            ' A three-part prefix such as [DB1].dbo., followed directly by the table name.
            sSAPDBName = "[" & oAppSBO.Company.DatabaseName & "].dbo."
            sCardName = "sap.CardName"
            sCardCode = "sap.CardCode"
            sDocDateName = "sap.DocDate"

            sDocItem = "sap." & oConfig.TableNameToItemName( _
            sTableName)
            If sTableName = "OSCL" Then
                sCardName = "sap.custmrName"
                sCardCode = "sap.customer"
                sDocDateName = "sap.CreateDate"
            End If
            If sTableName = "OCRD" Then
                sCardName = "sap.DocEntry"
                sDocDateName = "sap.CreateDate"
            End If
            sJDT1 = ""
            If sTableName = "OJDT" Then
                If oConfigTable.UseNum <> "Y" Then
                    sCardName = "TransId"
                Else
                    sCardName = "Number"
                End If
                sCardCode = "sap.ShortName"
                sDocDateName = "sap.RefDate"
                ' For OJDT the JDT1 table takes the sap alias, so sap.ShortName and sap.RefDate
                ' resolve against JDT1.
                sJDT1 = "JDT1"
            End If
            If sTableName = "OCTR" Then
                sCardCode = "sap.CstmrCode"
                sCardName = "sap.CstmrName"
                sDocDateName = "sap.StartDate"
                sDocItem = "sap.ContractID"
            End If
            If sTableName = "OIPF" Then
                sCardName = "sap.SuppName"
            End If
            If sTableName = "OCLG" Then
                sCardName = "sap.CardCode"
                sCardCode = "sap.CardCode"
                sDocDateName = "sap.CntctDate"
            End If
            If sTableName = "OOPR" Then
                sDocDateName = "sap.OpenDate"
                sDocItem = "sap.OpprId"
            End If

            ' Same sort rule as the ODBC version, with bracket quoting: [Date] with DESC gives
            ' "[Date] DESC,[<number caption>] DESC". The default keeps a trailing space after its
            ' closing bracket.
            If m_sSortBy = "" Then
                m_sSortBy = "[" & oLng("doctype", "Document Type") & "] "
                m_sOrderBy = "ASC"
                sOrder = m_sSortBy & " " & m_sOrderBy
            Else
                If m_sSortBy = "[" & oLng("docnum", "Document Number") & "]" Then
                    sOrder = m_sSortBy & " " & m_sOrderBy
                Else
                    sOrder = m_sSortBy & " " & m_sOrderBy & ",[" & oLng("docnum", "Document Number") & "] " & m_sOrderBy
                End If
            End If

            sTable = sSAPDBName & sTableName & " as sap " 'sap document table
            If sAddStr <> "" Then
                sTable = "(SELECT * FROM " & sSAPDBName & sTableName & " as sap" & " WHERE " & sAddStr & ") as sap "
            End If
            sQuery = "SELECT syletor.DocTable,syletor.[Path] as [" & oLng("Path", "Path") & "], " & sDocDateName & " as [" & oLng("Date", "Date") & "], syletor.[Description] as [" & oLng("Description", "Description") & "], syletor.[Remarks] as [" & oLng("Remarks", "Remarks") & "] ,sap." & oConfig.TableNameToItemName(sTableName) & " as [" & oLng("docnum", "Document Number") & "] , N'" & oConfig(sTableName) & "' as [" & oLng("doctype", "Document Type") & "] "
            If sTableName = "OJDT" Then
                sQuery = sQuery & "FROM " & m_sSyletorDB & "[" & m_sTableName & "] as syletor, " & sSAPDBName & sJDT1 & " as sap"
            Else
                sQuery = sQuery & "FROM " & m_sSyletorDB & "[" & m_sTableName & "] as syletor, " & sSAPDBName & sTableName & " as sap"
            End If

            ' The unqualified number column from oConfig resolves to the joined SAP table, pairing
            ' each scan record with the document it names.
            sQuery = sQuery & " WHERE syletor.DocNumber LIKE " & oConfig.TableNameToItemName(sTableName) & " And syletor.DocTable LIKE N'" & sTableName & "'"
            sQuery = sQuery & " AND "
            sClientCode = sClientCode.Replace("'", "''")
            sQuery = sQuery & sCardCode & " LIKE N'" & sClientCode & "'"
            If sAddStr <> "" Then
                sQuery = sQuery & " AND " & sAddStr
            End If
            sFltrToAdd = ""
            If sFltr.Length > 0 Then
                ' The extension text is split on ; , . and *, and each part becomes an OR'ed
                ' suffix match. For example, "pdf;*.tif" gives (syletor.Path LIKE '%.pdf' OR
                ' syletor.Path LIKE '%.tif'). Case sensitivity follows the column collation.
                saFltr = sFltr.Split(New String() {";", ",", ".", "*"}, StringSplitOptions.RemoveEmptyEntries)
                bFirstTime = True
                For Each stFltr In saFltr
                    If bFirstTime Then
                        sFltrToAdd = sFltrToAdd & " syletor.Path LIKE '%." & stFltr.Replace("'", "''") & "'"
                        bFirstTime = False
                    Else
                        sFltrToAdd = sFltrToAdd & " OR syletor.Path LIKE '%." & stFltr.Replace("'", "''") & "'"
                    End If
                Next
            End If
            If sFltrToAdd.Length > 0 Then
                sQuery = sQuery & " AND (" & sFltrToAdd & ")"
            End If
            FillDocsForTable = sQuery
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Call LogInfo("Error in sub DocColForm::FillDocsForTable: " & ex.Message & " SQL Query : " & sQuery)
            FillDocsForTable = ""
        End Try

    End Function

    ''' <summary>
    ''' Resets oDataTable to seven 254-character text columns and binds it to the grid, with
    ''' captions from oLng. The column order #, Path, Date, Description, Remarks, DocNum, DocType is
    ''' what App_ItemEvent relies on when it reads positions 1, 5 and 6. It must run after
    ''' LoadRegular has set oGrid and oDataTable.
    ''' </summary>
    Private Sub BuildColumns(ByVal bClient As Boolean)
        On Error GoTo Error_Handler
        ' Clear drops both columns and rows, so the columns can be added again on every search.
        oDataTable.Clear()
        oDataTable.Columns.Add("#", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oDataTable.Columns.Add("Path", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oDataTable.Columns.Add("Date", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oDataTable.Columns.Add("Description", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oDataTable.Columns.Add("Remarks", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oDataTable.Columns.Add("DocNum", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oDataTable.Columns.Add("DocType", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)

        ' The grid creates its columns from the data table at this assignment, so they can be
        ' looked up by name only after it.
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

        ' The row-number column keeps a fixed "#" caption rather than a translated one.
        oColumn = oGrid.Columns.Item("#")
        oColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oColumn.TitleObject.Caption = "#"
        oColumn.Visible = True

        Exit Sub
Error_Handler:
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Call LogInfo("Error in sub RepForm::BuildColumns: " & Err.Description)

    End Sub

End Class
End Namespace
