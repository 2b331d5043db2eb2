' Connects the add-on to the SAP Business One UI API and keeps the running application, the
' add-on's tables, forms and menu helper in shared fields. SetFilters builds one event filter per
' event type, and for the main event types SetFilter asks FormEnabled, which reads a per-company
' INI file, so that single standard forms can be switched off. AfterDBInit creates the handler,
' builds both connection strings, makes sure the add-on database exists and constructs the tables
' in dependency order before starting the message loop. On any failure it clears the shared
' references and exits. DeleteMenuItemsFromForm removes a form's own context menu entries.
#Region " Imports "
Imports System.Windows.Forms
#End Region

Namespace sydalin
Partial Public Class SBOHandler
#Region " Instance Vars "
    ''' <summary>
    ''' ANSI entry point of the kernel32 INI writer, which takes a section, key, value and file
    ''' path.
    ''' </summary>
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' ANSI INI reader: the caller passes a preallocated string of nSize characters as
    ''' lpReturnedString, and the function fills it and returns the number of characters copied,
    ''' using lpDefault when the key is absent.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ' The section list needs null section and key; Mono cannot pass a null ByVal String, so they go as pointers.
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As IntPtr, ByVal lpKeyName As IntPtr, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Every field below is Shared, so all SBOHandler instances in the process see the same
    ''' application, tables and open forms.
    ''' </summary>
    Private Shared oScanDocs As ScanDocsTable
    Private Shared oConfigTable As ConfigTable
    Private Shared pConfigForm As ConfigForm
    Private Shared pRepForm As RepForm
    Private Shared pClientRepForm As ClientRepForm
    Private Shared pProjectRepForm As ProjectRepForm
    Private Shared pSignsRepForm As SignsRepForm
    Private Shared pDocColForm As DocColForm
    Private Shared pTestQueryForm As TestQueryForm
    Private Shared pPrintDocForm As PrintDocForm
    ''' <summary>
    ''' The one handler created in AfterDBInit; it is passed to AddingMenuItems so the menu code
    ''' reaches the same instance.
    ''' </summary>
    Private Shared Handler As SBOHandler
    Private Shared menuItems As AddingMenuItems
    Private Shared GuiApi As SAPbouiCOM.SboGuiApi
    Private Shared oConfig As SyletorInterfaceConfig
    Private Shared pForm As DocsForm
    Private Shared oLng As TransTable
    Private Shared sConStr As String
    Private Shared sSAPConStr As String
    Private Shared bRefresh As Boolean
    Private Shared m_b64 As Boolean = False
    Private Shared bRun As Boolean = False
    Private Shared bAllowCheckExist As Object = False
    Private Shared sFormsHideButtons As String
    ''' <summary>
    ''' Passed as the last argument to TransTable, ConfigTable and ScanDocsTable in AfterDBInit.
    ''' </summary>
    Private Shared bSQL As Boolean = True
    Private Shared oDataTable As SAPbouiCOM.DataTable
    ''' <summary>
    ''' Public so other code can reach the filter set; oFilter is reused and always holds the filter
    ''' added most recently.
    ''' </summary>
    Public Shared oFilters As SAPbouiCOM.EventFilters
    Public Shared oFilter As SAPbouiCOM.EventFilter
    Private Shared oGrid As SAPbouiCOM.Grid = Nothing
#End Region

#Region " Properties "
    ''' <summary>
    ''' Declared WithEvents so the SAP application's events can be handled by this class; it is set
    ''' to Nothing on every failure path in AfterDBInit.
    ''' </summary>
    Private Shared WithEvents App As SAPbouiCOM.Application
#End Region

#Region " Set Filters"

    ''' <summary>
    ''' Adds a filter for one event type, then lists the form types it fires for. Standard form IDs
    ''' go in only when FormEnabled allows them, add-on forms always go in, and a few more are added
    ''' for resize and item-pressed only.
    ''' </summary>
    Private Sub SetFilter(ByVal ev As SAPbouiCOM.BoEventTypes)
        oFilter = oFilters.Add(ev)
        ' Each FormEnabled call reads the INI file again, so one SetFilter call does about forty
        ' file reads.
        If FormEnabled("139") = True Then oFilter.AddEx("139")
        If FormEnabled("140") = True Then oFilter.AddEx("140")
        If FormEnabled("133") = True Then oFilter.AddEx("133")
        If FormEnabled("60090") = True Then oFilter.AddEx("60090")
        If FormEnabled("60091") = True Then oFilter.AddEx("60091")
        If FormEnabled("179") = True Then oFilter.AddEx("179")
        If FormEnabled("180") = True Then oFilter.AddEx("180")
        If FormEnabled("149") = True Then oFilter.AddEx("149")
        If FormEnabled("143") = True Then oFilter.AddEx("143")
        If FormEnabled("181") = True Then oFilter.AddEx("181")
        If FormEnabled("142") = True Then oFilter.AddEx("142")
        If FormEnabled("60110") = True Then oFilter.AddEx("60110")
        If FormEnabled("141") = True Then oFilter.AddEx("141")
        If FormEnabled("60092") = True Then oFilter.AddEx("60092")
        If FormEnabled("182") = True Then oFilter.AddEx("182")
        If FormEnabled("606") = True Then oFilter.AddEx("606")
        If FormEnabled("170") = True Then oFilter.AddEx("170")
        If FormEnabled("134") = True Then oFilter.AddEx("134")
        If FormEnabled("392") = True Then oFilter.AddEx("392")
        If FormEnabled("992") = True Then oFilter.AddEx("992")
        If FormEnabled("60100") = True Then oFilter.AddEx("60100")
        If FormEnabled("385") = True Then oFilter.AddEx("385")
        If FormEnabled("940") = True Then oFilter.AddEx("940")
        If FormEnabled("150") = True Then oFilter.AddEx("150")
        If FormEnabled("60126") = True Then oFilter.AddEx("60126")
        If FormEnabled("651") = True Then oFilter.AddEx("651")
        If FormEnabled("320") = True Then oFilter.AddEx("320")
        If FormEnabled("540000988") = True Then oFilter.AddEx("540000988")
        If FormEnabled("426") = True Then oFilter.AddEx("426")
        If FormEnabled("720") = True Then oFilter.AddEx("720")
        If FormEnabled("721") = True Then oFilter.AddEx("721")
        If FormEnabled("85") = True Then oFilter.AddEx("85")
        If FormEnabled("229") = True Then oFilter.AddEx("229")
        If FormEnabled("393") = True Then oFilter.AddEx("393")
        If FormEnabled("65309") = True Then oFilter.AddEx("65309")
        If FormEnabled("1474000006") = True Then oFilter.AddEx("1474000006")
        If FormEnabled("1470000200") = True Then oFilter.AddEx("1470000200")
        If FormEnabled("234234567") = True Then oFilter.AddEx("234234567")
        If FormEnabled("234234568") = True Then oFilter.AddEx("234234568")
        If FormEnabled("1250000940") = True Then oFilter.AddEx("1250000940")
        If FormEnabled("668") = True Then oFilter.AddEx("668")
        If FormEnabled("60150") = True Then oFilter.AddEx("60150")
        ' From here the form types are added without checking the INI, so the INI cannot switch
        ' these off.
        oFilter.AddEx("804")
        oFilter.AddEx("login")
        oFilter.AddEx("65211")
        oFilter.AddEx("ScanDocs")
        oFilter.AddEx("EmailForm")
        oFilter.AddEx("A1SALE_ProjectForm")
        oFilter.AddEx("A1SALE_BuildingForm")
        oFilter.AddEx("A1SALE_FloorForm")
        oFilter.AddEx("A1SALE_AssetForm")
        oFilter.AddEx("A1SALE_PriceListForm")
        oFilter.AddEx("A1SALE_ContractForm")
        oFilter.AddEx("A1SALE_AdditionForm")
        oFilter.AddEx("A1SALE_Specification")
        oFilter.AddEx("A1RENT_SiteForm")
        oFilter.AddEx("A1RENT_BuildingForm")
        oFilter.AddEx("A1RENT_FloorForm")
        oFilter.AddEx("A1RENT_AssetForm")
        oFilter.AddEx("A1RENT_ContractForm")
        oFilter.AddEx("A1RENT_GenerateInvoiceForReceptParameters")
        oFilter.AddEx("A1RENT_HistoryIncomingPaymentForm")
        oFilter.AddEx("A1RENT_DocumentsGenerationParameters")
        oFilter.AddEx("A1CONS_ProjectForm")
        oFilter.AddEx("A1CONS_Subprojects")
        oFilter.AddEx("A1CONS_ContractForm")
        oFilter.AddEx("A1CONS_ContractBill")
        ' For et_FORM_RESIZE, SmadSet and DocsRep are added, but ClientRep, ProjectRep and DocCol
        ' are added for both resize and item-pressed.
        If ev = SAPbouiCOM.BoEventTypes.et_FORM_RESIZE Then
            oFilter.AddEx("SmadSet")
            oFilter.AddEx("ClientRep")
            oFilter.AddEx("ProjectRep")
            oFilter.AddEx("DocCol")
            oFilter.AddEx("DocsRep")
        End If
        ' Example: for et_ITEM_PRESSED the filter ends up with the enabled standard IDs, the fixed
        ' list above, and ClientRep, ProjectRep, DocCol, inputbox and SignsRep.
        If ev = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
            oFilter.AddEx("ClientRep")
            oFilter.AddEx("ProjectRep")
            oFilter.AddEx("DocCol")
            oFilter.AddEx("inputbox")
            oFilter.AddEx("SignsRep")
        End If
    End Sub

    ''' <summary>
    ''' App must already be connected to a company, because the company's database name is the INI
    ''' section name.
    ''' </summary>
    Private Function FormEnabled(ByVal sFormID As String) As Boolean
        Dim sFormStatus As String
        Dim sFilePath As String
        Dim sDBName As String = App.Company.DatabaseName
        ' The INI sits next to the executable, so one file holds the settings for every company
        ' database, each in its own section.
        sFilePath = System.Windows.Forms.Application.StartupPath & "\smadardb.ini"
        ' With an empty default, a missing file, section or key gives "" and the form stays
        ' enabled.
        sFormStatus = INIRead(sFilePath, sDBName, sFormID, "")
        ' Only the exact value "0" disables a form; "", "1", "no" or any other text enables it.
        If sFormStatus = "0" Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The filter set must be fully built before App.SetFilter, because only the events and form
    ''' types listed here reach the add-on.
    ''' </summary>
    Private Sub SetFilters()
        ' A fresh collection replaces any earlier one, so calling this again rebuilds the filters
        ' from scratch.
        oFilters = New SAPbouiCOM.EventFiltersClass
        SetFilter(SAPbouiCOM.BoEventTypes.et_FORM_LOAD)
        SetFilter(SAPbouiCOM.BoEventTypes.et_FORM_RESIZE)
        SetFilter(SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED)
        SetFilter(SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD)

        ' The events from here on have fixed form lists that the INI does not affect.
        oFilter = oFilters.Add(SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST)
        oFilter.AddEx("ClientRep")
        oFilter.AddEx("DocCol")
        oFilter.AddEx("SignsRep")

        ' Close and unload are filtered separately: ScanDocs and the input dialogs are listed for
        ' close, while the report forms are listed for unload.
        oFilter = oFilters.Add(SAPbouiCOM.BoEventTypes.et_FORM_CLOSE)
        oFilter.AddEx("ScanDocs")
        oFilter.AddEx("passinp")
        oFilter.AddEx("inputbox")
        oFilter.AddEx("dbinp")
        oFilter.AddEx("addinfo")
        oFilter.AddEx("scaninp")
        oFilter.AddEx("TestQuery")
        oFilter.AddEx("TestSP")
        oFilter.AddEx("login")

        oFilter = oFilters.Add(SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED)
        oFilter.AddEx("ScanDocs")

        oFilter = oFilters.Add(SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK)
        oFilter.AddEx("ScanDocs")
        oFilter.AddEx("DocsRep")
        oFilter.AddEx("ClientRep")
        oFilter.AddEx("ProjectRep")
        oFilter.AddEx("DocCol")
        oFilter.AddEx("SignsRep")

        oFilter = oFilters.Add(SAPbouiCOM.BoEventTypes.et_CLICK)
        oFilter.AddEx("ScanDocs")
        oFilter.AddEx("passinp")
        oFilter.AddEx("inputbox")
        oFilter.AddEx("addinfo")
        oFilter.AddEx("SmadSet")
        oFilter.AddEx("DocsRep")
        oFilter.AddEx("ClientRep")
        oFilter.AddEx("ProjectRep")
        oFilter.AddEx("DocCol")
        oFilter.AddEx("dbinp")
        oFilter.AddEx("chkseq")
        oFilter.AddEx("PrintDoc")
        oFilter.AddEx("SignsRep")
        oFilter.AddEx("scaninp")
        oFilter.AddEx("TestQuery")
        oFilter.AddEx("TestSP")
        oFilter.AddEx("EmailForm")

        oFilter = oFilters.Add(SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD)
        oFilter.AddEx("ScanDocs")
        oFilter.AddEx("SmadSet")
        oFilter.AddEx("DocsRep")
        oFilter.AddEx("ClientRep")
        oFilter.AddEx("ProjectRep")
        oFilter.AddEx("DocCol")
        oFilter.AddEx("SignsRep")
        oFilter.AddEx("scaninp")
        oFilter.AddEx("TestQuery")
        oFilter.AddEx("TestSP")

        oFilter = oFilters.Add(SAPbouiCOM.BoEventTypes.et_KEY_DOWN)
        oFilter.AddEx("passinp")
        oFilter.AddEx("SmadSet")
        oFilter.AddEx("dbinp")
        oFilter.AddEx("ScanDocs")
        oFilter.AddEx("scaninp")
        oFilter.AddEx("login")
        oFilter.AddEx("TestSP")
        oFilter = oFilters.Add(SAPbouiCOM.BoEventTypes.et_COMBO_SELECT)
        oFilter.AddEx("DocsRep")
        oFilter.AddEx("ClientRep")
        oFilter.AddEx("DocCol")
        oFilter.AddEx("SignsRep")
        oFilter.AddEx("TestSP")

        oFilter = oFilters.Add(SAPbouiCOM.BoEventTypes.et_LOST_FOCUS)
        oFilter.AddEx("ScanDocs")

        ' No form types are added to this filter, so menu clicks are not narrowed to particular
        ' forms.
        oFilters.Add(SAPbouiCOM.BoEventTypes.et_MENU_CLICK)

        ' Hands the whole set to the application in one call, after which events not listed are no
        ' longer delivered.
        App.SetFilter(oFilters)

    End Sub
#End Region

#Region " New "

    ''' <summary>
    ''' Each of these three properties returns shared state, which stays Nothing until AfterDBInit
    ''' succeeds and is set back to Nothing on failure.
    ''' </summary>
    Public ReadOnly Property ConfigTab() As ConfigTable
        Get
            Return oConfigTable
        End Get
    End Property

    Public ReadOnly Property Config() As SyletorInterfaceConfig
        Get
            Return oConfig
        End Get
    End Property

    Public ReadOnly Property TransLang() As TransTable
        Get
            Return oLng
        End Get
    End Property

#End Region

#Region " Event Handler "

    ''' <summary>
    ''' Runs once the database can be reached. The order matters: the handler and connection strings
    ''' first, then the database check, then the tables, and the menu helper last because it needs
    ''' the handler, ScanDocs and config tables.
    ''' </summary>
    Private Shared Sub AfterDBInit()
        Try
            App.SetStatusBarMessage("Syletor Interface: creating new SAP handler...", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            ' Assigning the shared Handler here means any earlier instance is replaced.
            Handler = New SBOHandler(App)
            sConStr = BuildConnectionString(False)
            sSAPConStr = BuildSAPConnectionString()
            ' GetSyletorDBName is called again at each step below rather than cached, so each
            ' table gets the name it returns at that moment.
            If CreateDB(GetSyletorDBName) = False Then
                App.SetStatusBarMessage("Syletor DataBase not created ", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                menuItems = Nothing
                oConfig = Nothing
                pForm = Nothing
                pConfigForm = Nothing
                pRepForm = Nothing
                GuiApi = Nothing
                oScanDocs = Nothing
                oConfigTable = Nothing
                oLng = Nothing
                Handler = Nothing
                ' Application in this method resolves to System.Windows.Forms.Application through
                ' the Imports, not to the SAP App field cleared here.
                SBOHandler.App = Nothing
                System.GC.Collect()
                ' Exits the Windows Forms message loop; Exit Sub then stops the rest of the setup
                ' from running.
                Application.Exit()
                Exit Sub
            End If
            ' The translation table is built first so that the closing status message can look up
            ' its text.
            oLng = New TransTable(App, GetSyletorDBName(), sConStr, True, bSQL)
            App.SetStatusBarMessage("Syletor Interface: check Settings table...", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            oConfigTable = New ConfigTable(App, GetSyletorDBName(), sConStr, sSAPConStr, bSQL)
            App.SetStatusBarMessage("Syletor Interface: check ScanDocs table...", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            oScanDocs = New ScanDocsTable(App, sConStr, sSAPConStr, GetSyletorDBName(), bSQL)
            ' Built last because it takes the handler and both tables made just above.
            menuItems = New AddingMenuItems(App, Handler, oScanDocs, oConfigTable)
        Catch ex As Exception
            ' Any exception during setup, including one thrown by a constructor, takes the same
            ' teardown path as a failed database creation.
            App.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            menuItems = Nothing
            oConfig = Nothing
            pForm = Nothing
            pConfigForm = Nothing
            pRepForm = Nothing
            GuiApi = Nothing
            oScanDocs = Nothing
            oConfigTable = Nothing
            oLng = Nothing
            Handler = Nothing
            SBOHandler.App = Nothing
            System.GC.Collect()
            Application.Exit()
            Exit Sub
        End Try
        ' Item looks up the key "smsl" in the translation table, and the English text is passed as
        ' the fallback.
        App.SetStatusBarMessage(oLng.Item("smsl", "Syletor module was successfully loaded!"), SAPbouiCOM.BoMessageTime.bmt_Medium, False)
        ' Application.Run blocks this thread in the message loop until Application.Exit, so bRun
        ' only becomes True after the loop has ended.
        If bRun = False Then
            Application.Run()
            bRun = True
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Menu entry IDs carry the form's UniqueID, so each open form has its own set of entries and
    ''' removing them leaves other forms' menus alone.
    ''' </summary>
    Private Shared Sub DeleteMenuItemsFromForm(ByVal Form As SAPbouiCOM.Form)
        ' If any removal throws, for example when an entry was never added, the entries after it
        ' are skipped and the exception is swallowed.
        Try
            Form.Menu.RemoveEx("mnuScan_" + Form.UniqueID)
            Form.Menu.RemoveEx("mnuSend_" + Form.UniqueID)
            Form.Menu.RemoveEx("mnuStop_" + Form.UniqueID)
            Form.Menu.RemoveEx("mnuDocs_" + Form.UniqueID)
            Form.Menu.RemoveEx("mnuBtnShow_" + Form.UniqueID)
            ' Only forms of type 133 or 141 have the links entry, so only those try to remove it.
            If Form.TypeEx = "133" Or Form.TypeEx = "141" Then Form.Menu.RemoveEx("mnuLinks_" + Form.UniqueID)
        Catch ex As Exception
        End Try
    End Sub
End Class

End Namespace
