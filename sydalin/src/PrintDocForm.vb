' Builds an SAP Business One UI form that selects documents of one type by a date range and a
' document-number range, then prints each matching document through the client. The constructor
' stores the application, configuration and connection strings, and then calls Show. Show reads
' the company date format from OADM, builds or reuses the "PrintDoc" form in LoadRegular, and
' makes the form visible. App_ItemEvent receives item events from every form in the client and
' toggles the range fields. On a Print click it passes the form values through BuildAddQueryString
' and GetDocs to get document numbers. It then hands each number to PrintDocWithAttach, which
' opens that document in its own form and prints it on the printer chosen in the combo.
Imports System.ComponentModel
Imports System.Xml
Imports System.Globalization
Imports System.Data.SqlClient

Imports System.Drawing.Printing

Namespace sydalin
Friend Class PrintDocForm
    Private ConnectionString As String = ""
    ''' <summary>
    ''' Connection string opened by GetDateFormat and GetDocs. GetDocs names the company database
    ''' explicitly in its query, while GetDateFormat reads OADM without a database prefix and so
    ''' depends on the database this string selects.
    ''' </summary>
    Private SAPConnectionString As String = ""
    ''' <summary>
    ''' Declared WithEvents so that App_ItemEvent receives item events for every form in the client,
    ''' not just this one. The handler filters by FormUID before it touches any PrintDoc control.
    ''' </summary>
    Private WithEvents oAppSBO As SAPbouiCOM.Application = Nothing
    ''' <summary>
    ''' The PrintDoc form. LoadRegular sets it, the unload event releases it through KillObject, and
    ''' every method that reaches a control by UID reads it.
    ''' </summary>
    Private WithEvents oForm As SAPbouiCOM.Form = Nothing
    Private oGrid As SAPbouiCOM.Grid = Nothing
    ''' <summary>
    ''' Supplies three mappings used on Print: combo value to table name, table name to menu UID,
    ''' and table name to the item UID of the document number field.
    ''' </summary>
    Private oConfig As SyletorInterfaceConfig = Nothing
    ''' <summary>
    ''' Source of RepNumFrom and RepNumTo. They are written into the number fields only if Check2 is
    ''' checked when the form is built.
    ''' </summary>
    Private oConfigTable As ConfigTable = Nothing
    ''' <summary>
    ''' Called with a key and an English text each time a caption or title is set.
    ''' </summary>
    Private oLng As Global.sydalin.TransTable = Nothing
    ''' <summary>
    ''' Built in the constructor as "ScanDocs_" followed by the company database name, so a database
    ''' named Db1 gives "ScanDocs_Db1".
    ''' </summary>
    Private m_sTableName As String = ""

    ''' <summary>
    ''' The choose-from-list code in App_ItemEvent declares a local with this same name, so that
    ''' code never writes to this field.
    ''' </summary>
    Private oDataTable As SAPbouiCOM.DataTable

    ''' <summary>
    ''' Date pattern built by GetDateFormat, such as "dd/MM/yyyy". Both the Print check and
    ''' BuildAddQueryString parse the date fields with it exactly, so Show fills it before the form
    ''' can raise any event.
    ''' </summary>
    Private sDateFormat As String

    Private m_sSyletorDB As String ' Syletor DB name, printed before the tables names in the SQL queries

    Private oGridTypes As SAPbouiCOM.Grid = Nothing
    ''' <summary>
    ''' Target of the choose-from-list handler, which writes each selected code into its CardCode
    ''' column and adds a row after each write.
    ''' </summary>
    Private oDTDocTypes As SAPbouiCOM.DataTable

    ''' <summary>
    ''' Plain holder for a table name, a control key and a document number. IsFilled reports whether
    ''' the first two are usable.
    ''' </summary>
    Public Class FormData
        Public TableName As String
        Public ControlKey As String
        Public DocumentNumber As String
        ''' <summary>
        ''' True only when both TableName and ControlKey have at least one character. DocumentNumber
        ''' is not checked. Because And evaluates both sides, a Nothing in either field throws
        ''' instead of returning False.
        ''' </summary>
        Public ReadOnly Property IsFilled() As Boolean
            Get
                Return ((TableName.Length > 0) And (ControlKey.Length > 0))
            End Get
        End Property
    End Class

    Private m_sSortBy As String = ""
    Private m_sOrderBy As String = "ASC"
    Private oHandler As Global.sydalin.SBOHandler

    ''' <summary>
    ''' Lists every installed printer in the "Printer" combo and preselects the system default. It
    ''' must run after that combo is added, because it finds the combo by its UID.
    ''' </summary>
    Private Sub FillPrintersCombo()
        Dim sDefaultPrinter As String
        Dim oPrinterCombo As SAPbouiCOM.ComboBox
        Dim oItem As SAPbouiCOM.Item = oForm.Items.Item("Printer")

        oPrinterCombo = oItem.Specific
        For Each sPrinter As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters

            ' The printer name becomes the combo value and the description is left empty.
            ' PrintDocWithAttach later reads that name back through Selected.Value.
            oPrinterCombo.ValidValues.Add(sPrinter, "")
        Next

        ' A freshly created PrinterSettings points at the default printer, so its PrinterName is
        ' the value that gets selected in the combo.
        Dim prtSettings As PrinterSettings = New PrinterSettings
        sDefaultPrinter = prtSettings.PrinterName
        oPrinterCombo.Select(sDefaultPrinter, SAPbouiCOM.BoSearchKey.psk_ByValue)

    End Sub
    ''' <summary>
    ''' Builds the PrintDoc form: data sources, buttons, combos, check boxes and edit fields, each
    ''' placed on a fixed grid of rows. If a form with that UID is already open, the method reuses
    ''' it and rebuilds nothing. Any failure stops the build at that step. The step name held in
    ''' sFuncName is then shown on the status bar and logged.
    ''' </summary>
    Private Sub LoadRegular()
        Dim sFuncName As String = ""
        Try
            sFuncName = "Search for oForm"
            ' Reuse path: returning here skips every data source and control below, which prevents
            ' duplicate-UID errors when Show runs again while the form is still open.
            For i As Integer = 0 To oAppSBO.Forms.Count - 1
                If oAppSBO.Forms.Item(i).UniqueID = "PrintDoc" Then
                    oForm = oAppSBO.Forms.Item(i)
                    Exit Sub
                End If
            Next

            sFuncName = "Add a new form oForm"
            Dim oFormCreationParams As SAPbouiCOM.FormCreationParams
            oFormCreationParams = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
            'form initialization

            oFormCreationParams.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Floating
            oFormCreationParams.UniqueID = "PrintDoc"
            oFormCreationParams.FormType = "PrintDoc"
            Try
                ' Forms.Item throws when no form has this UID, and that exception is what sends
                ' control to AddEx to create one.
                oForm = oAppSBO.Forms.Item("PrintDoc")
            Catch
                oForm = oAppSBO.Forms.AddEx(oFormCreationParams)
            End Try
            KillObject(oFormCreationParams)
            ' Each user data source holds the value of one control. The controls bind to them by
            ' name through DataBind.SetBound further down, so the names here must match those
            ' calls.
            oForm.DataSources.UserDataSources.Add("DocType", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 30)
            oForm.DataSources.UserDataSources.Add("Include", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 1)
            oForm.DataSources.UserDataSources.Add("Printer", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 30)

            ' Date-typed sources for the two date edits. The user types dates in the company
            ' format, which is the same format sDateFormat is built from.
            oForm.DataSources.UserDataSources.Add("FromDate", SAPbouiCOM.BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("ToDate", SAPbouiCOM.BoDataType.dt_DATE, 254)

            oForm.DataSources.UserDataSources.Add("FromNum", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 30)
            oForm.DataSources.UserDataSources.Add("ToNum", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 30)

            oForm.DataSources.UserDataSources.Add("Check1", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 1)
            oForm.DataSources.UserDataSources.Add("Check2", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 1)
            oForm.DataSources.UserDataSources.Add("Check3", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 1)

            sFuncName = "Set the oForm properties"

            oForm.Title = oLng(oForm.UniqueID, "Print Documents with Annexes")
            ' Fixed size. Every Left and Top below is computed from ClientWidth and ClientHeight,
            ' so changing the size moves the controls with it.
            oForm.Width = 340
            oForm.Height = 300
            Dim oItem As SAPbouiCOM.Item
            Dim oButton As SAPbouiCOM.Button
            Dim oCheckBox As SAPbouiCOM.CheckBox
            Dim oCombo As SAPbouiCOM.ComboBox
            Dim oStatic As SAPbouiCOM.StaticText
            Dim oEdit As SAPbouiCOM.EditText

            sFuncName = "Adding an Cancel button"

            ' UID "2" is the Cancel button. The click handler closes the form when item "2" is
            ' clicked.
            oItem = oForm.Items.Add("2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            ' Right-aligned with a 30 px margin, so Cancel spans ClientWidth − 95 to ClientWidth −
            ' 30, and it sits 30 px above the bottom edge.
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "OK"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Cancel")

            sFuncName = "Adding an Print button"

            oItem = oForm.Items.Add("Print", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            ' Print starts at ClientWidth − 180 and ends at ClientWidth − 115, which leaves a 20
            ' px gap before Cancel at ClientWidth − 95.
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width * 2 - 20
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "2"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Print")
            Dim iTop As Long = 15
            ' Row spacing is iPos = 2·15 − 1 = 29 from a first Top of 15. That gives rows at 15,
            ' 44, 73, 102, 131, 160 and 189, holding document type, Include, printer, from date,
            ' to date, from number and to number.
            Dim iPos As Long = iTop * 2 - 1
            sFuncName = "Adding combo control for Document Types"

            sFuncName = "Adding DocType"
            oItem = oForm.Items.Add("DocType", SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX)
            oItem.Width = 150
            ' Input controls span ClientWidth − 300 to ClientWidth − 150. Their captions sit to
            ' the right, at ClientWidth − 105 to ClientWidth − 15, so labels read right to left.
            oItem.Left = oForm.ClientWidth - 120 - 30 - oItem.Width
            oItem.Top = iTop
            oItem.Height = 19
            oCombo = oItem.Specific
            oCombo.DataBind.SetBound(True, "", "DocType")
            ' The first argument is the Value that Print hands to oConfig.DocTypeToTableName, and the
            ' second is the description.
            oCombo.ValidValues.Add("חשבוניות מס", "133")

            oItem = oForm.Items.Add("Static1", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            oItem.Left = oForm.ClientWidth - 15 - oItem.Width
            oItem.Top = iTop
            oItem.Height = 19
            oItem.LinkTo = "DocType"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("doc", "Document")
            AddChooseFromList()


            ' Bound to the Include source and starts unchecked. It sits on the second row, one
            ' iPos below the document type.
            oItem = oForm.Items.Add("Include", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 15 - oItem.Width
            oItem.Top = iTop + iPos
            oItem.Height = 19
            oCheckBox = oItem.Specific
            oCheckBox.DataBind.SetBound(True, "", "Include")
            oCheckBox.Checked = False
            oCheckBox.Caption = oLng("Include", "Includes appendices of the documents")

            sFuncName = "Adding Printers combo"

            oItem = oForm.Items.Add("Printer", SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 120 - 30 - oItem.Width
            oItem.Top = iTop + iPos * 2
            oItem.Height = 19
            oCombo = oItem.Specific
            oCombo.DataBind.SetBound(True, "", "Printer")

            oItem = oForm.Items.Add("Static5", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            oItem.Left = oForm.ClientWidth - 15 - oItem.Width
            oItem.Top = iTop + iPos * 2
            oItem.Height = 19
            oItem.LinkTo = "Printer"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("printer", "Printer")

            ' Called only after the Printer combo is added, because FillPrintersCombo looks the
            ' combo up by UID.
            FillPrintersCombo()
            ' Check1 switches the date range on and off. It sits in a narrow column at ClientWidth
            ' − 60, to the right of the date caption.
            oItem = oForm.Items.Add("Check1", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 30
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = iTop + iPos * 3
            oItem.Height = 19
            oCheckBox = oItem.Specific
            oCheckBox.DataBind.SetBound(True, "", "Check1")
            oCheckBox.Caption = ""
            oItem = oForm.Items.Add("Text1", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 120 - 30 - oItem.Width
            oItem.Top = iTop + iPos * 3
            oItem.Height = 19

            oEdit = oItem.Specific
            oEdit.DataBind.SetBound(True, "", "FromDate")
            oItem = oForm.Items.Add("Static2", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            ' Date and number captions end at ClientWidth − 60, 30 px further left than the other
            ' captions, to leave room for the check boxes.
            oItem.Left = oForm.ClientWidth - 30 - 30 - oItem.Width
            oItem.Top = iTop + iPos * 3
            oItem.Height = 19
            oItem.LinkTo = "Text1"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("dateFrom", "From date")

            oItem = oForm.Items.Add("Text2", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 120 - 30 - oItem.Width
            oItem.Top = iTop + iPos * 4
            oItem.Height = 19

            oEdit = oItem.Specific
            oEdit.DataBind.SetBound(True, "", "ToDate")

            Dim oTmpItem As SAPbouiCOM.Item
            ' An edit placed off-screen at Top −20. Clicking it or making it the active item takes
            ' focus away from an edit that is about to be cleared or disabled.
            oTmpItem = oForm.Items.Add("tmpEdt", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oTmpItem.Top = -20

            Try
                ' oCheckBox still refers to Check1, whose state comes only from its data source.
                ' This block makes Text1 and Text2 match that state, clearing and disabling them
                ' when it reads unchecked.
                If oCheckBox.Checked Then
                    oEdit = oForm.Items.Item("Text1").Specific
                    ' Focus moves to tmpEdt before each Enabled change, so the edit being switched
                    ' is never the active item.
                    oTmpItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text1").Enabled = True

                    oEdit = oForm.Items.Item("Text2").Specific
                    oForm.Items.Item("Text2").Enabled = True

                Else
                    oEdit = oForm.Items.Item("Text1").Specific
                    oEdit.String = ""
                    oTmpItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text1").Enabled = False

                    oEdit = oForm.Items.Item("Text2").Specific
                    oEdit.String = ""
                    oTmpItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text2").Enabled = False
                End If
            Catch ex As Exception
                ' do nothing, usually happens since controls are not yet associated with a valid form.
            End Try

            oItem = oForm.Items.Add("Static6", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            oItem.Left = oForm.ClientWidth - 30 - 30 - oItem.Width
            oItem.Top = iTop + iPos * 4
            oItem.Height = 19
            oItem.LinkTo = "Text2"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("dateTo", "To date")

            oItem = oForm.Items.Add("Text3", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 120 - 30 - oItem.Width
            oItem.Top = iTop + iPos * 5
            oItem.Height = 19

            oEdit = oItem.Specific
            oEdit.DataBind.SetBound(True, "", "FromNum")

            oItem = oForm.Items.Add("Text4", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 120 - 30 - oItem.Width
            oItem.Top = iTop + iPos * 6
            oItem.Height = 19

            oEdit = oItem.Specific
            oEdit.DataBind.SetBound(True, "", "ToNum")

            oItem = oForm.Items.Add("Check2", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 30
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = iTop + iPos * 5
            oItem.Height = 19
            oCheckBox = oItem.Specific
            oCheckBox.DataBind.SetBound(True, "", "Check2")
            ' Forced unchecked just before the test, so the Else branch runs. Text3 and Text4
            ' therefore start empty and disabled, and the RepNumFrom and RepNumTo branch is only
            ' reached if this order changes.
            oCheckBox.Checked = False
            oCheckBox.Caption = ""
            Try
                If oCheckBox.Checked Then
                    oEdit = oForm.Items.Item("Text3").Specific
                    oEdit.String = oConfigTable.RepNumFrom
                    oTmpItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text3").Enabled = True

                    oEdit = oForm.Items.Item("Text4").Specific
                    oEdit.String = oConfigTable.RepNumTo
                    oTmpItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text4").Enabled = True
                Else
                    oEdit = oForm.Items.Item("Text3").Specific
                    oEdit.String = ""
                    oTmpItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text3").Enabled = False

                    oEdit = oForm.Items.Item("Text4").Specific
                    oEdit.String = ""
                    oTmpItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text4").Enabled = False
                End If
            Catch
            End Try
            oItem = oForm.Items.Add("Static3", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            oItem.Left = oForm.ClientWidth - 30 - 30 - oItem.Width
            oItem.Top = iTop + iPos * 5
            oItem.Height = 19
            oItem.LinkTo = "Text3"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("numFrom", "From number")

            oItem = oForm.Items.Add("Static4", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            oItem.Left = oForm.ClientWidth - 30 - 30 - oItem.Width
            oItem.Top = iTop + iPos * 6
            oItem.Height = 19
            oItem.LinkTo = "Text4"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("numTo", "To number")

        Catch ex As Exception
            ' sFuncName holds the last step reached, for example "Adding Printers combo", so the
            ' log shows where the build stopped.
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short)
            LogInfo("Error in sub RepForm::LoadRegular: " & sFuncName & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps references to the application, the configuration and the handler, together with the
    ''' handler's translation and config tables. It builds the two name prefixes and then shows the
    ''' form. Any error jumps to L0, which reports it on the status bar and in the log rather than
    ''' throwing to the caller.
    ''' </summary>
    Public Sub New(ByRef app As SAPbouiCOM.Application, ByRef parent As SAPbouiCOM.Form, ByRef oCfg As SyletorInterfaceConfig, ByRef oSBO As SBOHandler, ByVal sConStr As String, ByVal sSAPConStr As String, ByVal sSyletorDB As String)

        On Error GoTo L0
        oAppSBO = app
        oLng = oSBO.TransLang
        oConfig = oCfg
        oConfigTable = oSBO.ConfigTab
        ConnectionString = sConStr
        SAPConnectionString = sSAPConStr
        oHandler = oSBO

        ' Set the report table name
        m_sTableName = "ScanDocs_" & oAppSBO.Company.DatabaseName
        ' Wraps the given name in brackets and adds the schema, so "Sy" becomes "[Sy].dbo.".
        m_sSyletorDB = "[" & sSyletorDB & "]." & "dbo."

        Show()
        Exit Sub
L0:
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short)
        LogInfo("Error in sub RepForm::New: " & Err.Description)

    End Sub

    ''' <summary>
    ''' Reads the date format first, so that sDateFormat is ready before any click on the form can
    ''' reach the Print handler, then builds the form and makes it visible. On error it reports the
    ''' step name that was reached.
    ''' </summary>
    Public Sub Show()
        On Error GoTo L0
        Dim sFuncName As String
        sDateFormat = GetDateFormat()

        sFuncName = "LoadRegular"
        LoadRegular()


        sFuncName = "oForm.Visible = True"
        oForm.Visible = True

        Exit Sub
L0:
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short)
        LogInfo("Error in sub PrintDocForm::Show: " & sFuncName & " : " & Err.Description)

    End Sub
    ''' <summary>
    ''' Registers two multi-select choose-from-lists, CFL1 and CFL2, on the PrintDoc form, both over
    ''' object type "2". Only CFL1 gets a condition. Any failure shows Err.Description in a message
    ''' box.
    ''' </summary>
    Private Sub AddChooseFromList()

        Try
            Dim oCFLs As SAPbouiCOM.ChooseFromListCollection
            Dim oCFL As SAPbouiCOM.ChooseFromList
            Dim oCFLCreationParams As SAPbouiCOM.ChooseFromListCreationParams
            oCFLs = oForm.ChooseFromLists
            oCFLCreationParams = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_ChooseFromListCreationParams)

            ' Adding 2 CFL, one for the button and one for the edit text.
            oCFLCreationParams.MultiSelection = True
            oCFLCreationParams.ObjectType = "2" ' SAPDB_CARD
            oCFLCreationParams.UniqueID = "CFL1"
            oCFL = oCFLs.Add(oCFLCreationParams)

            ' Adding Conditions to CFL1, so only Customers are shown
            Dim oConds As SAPbouiCOM.Conditions
            Dim oCon As SAPbouiCOM.Condition
            oConds = oCFL.GetConditions()
            oCon = oConds.Add()
            ' Restricts CFL1 to rows whose CardType equals "C".
            oCon.Alias = "CardType"
            oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCon.CondVal = "C"
            oCFL.SetConditions(oConds)

            ' The same creation params are reused with a new UID. CFL2 therefore has the same
            ' object type and multi-selection but none of CFL1's conditions, because conditions
            ' were set on the CFL1 object, not on the params.
            oCFLCreationParams.UniqueID = "CFL2"
            oCFL = oCFLs.Add(oCFLCreationParams)


        Catch
            MsgBox.Show(Err.Description)
        End Try


    End Sub

    ''' <summary>
    ''' Reads DateFormat and DateSep from OADM and turns them into a .NET date pattern. For example,
    ''' format "3" with separator "/" gives "MM/dd/yyyy". If there is no row the result is
    ''' String.Empty. A code outside 0 to 5 stays as the raw code. Errors are shown and logged, and
    ''' whatever was built so far is returned.
    ''' </summary>
    Private Function GetDateFormat() As String
        Dim sSQL As String
        Dim sDateFrmt As String = String.Empty
        Dim oSqlConn As System.Data.SqlClient.SqlConnection = Nothing
        Dim oSqlComm As System.Data.SqlClient.SqlCommand = Nothing
        Dim oReader As System.Data.SqlClient.SqlDataReader = Nothing
        sSQL = ""
        Try
            oSqlConn = New System.Data.SqlClient.SqlConnection(SAPConnectionString)
            oSqlConn.Open()

            sSQL = "SELECT [DateFormat],[DateSep] FROM [OADM]"
            oSqlComm = New System.Data.SqlClient.SqlCommand(sSQL, oSqlConn)
            ' CloseConnection ties the connection to the reader, so oReader.Close also closes
            ' oSqlConn.
            oReader = oSqlComm.ExecuteReader(CommandBehavior.CloseConnection)
            ' Sets the thread culture to he-IL. The CurrentCulture lookups in the Print handler
            ' and in BuildAddQueryString then parse with Hebrew settings, which affects the month
            ' names of the "MMMM" pattern.
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("he-IL")
            Dim tmpVal As Object
            While oReader.Read()
                sDateFrmt = oReader("DateFormat")
                tmpVal = oReader("DateSep")
                ' Every pattern places the separator between its parts. Format "4" with "-" gives
                ' "yyyy-MM-dd", and format "0" with "." gives "dd.MM.yy".
                Select Case sDateFrmt
                    Case "0"
                        sDateFrmt = "dd" & tmpVal & "MM" & tmpVal & "yy"
                    Case "1"
                        sDateFrmt = "dd" & tmpVal & "MM" & tmpVal & "yyyy"
                    Case "2"
                        sDateFrmt = "MM" & tmpVal & "dd" & tmpVal & "yy"
                    Case "3"
                        sDateFrmt = "MM" & tmpVal & "dd" & tmpVal & "yyyy"
                    Case "4"
                        sDateFrmt = "yyyy" & tmpVal & "MM" & tmpVal & "dd"
                    Case "5"
                        sDateFrmt = "dd" & tmpVal & "MMMM" & tmpVal & "yyyy"
                End Select
            End While
            oReader.Close()
            ' Clears the pool for this connection string, so the next GetDateFormat or GetDocs
            ' call opens a new physical connection.
            SqlConnection.ClearPool(oSqlConn)

        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short)
            LogInfo("Error in sub PrintDocForm::GetDateFormat: " & ex.Message & vbNewLine & "SQL Query : " & sSQL)
        Finally
            ' Runs on success and on error, so reader, command and connection are cleaned up on
            ' both paths.
            Cleanup(oReader, oSqlComm, oSqlConn)
        End Try

        Return sDateFrmt
    End Function
    ''' <summary>
    ''' Application-wide item event handler. Choose-from-list results are handled first, for any
    ''' form. After that, only after-action events of the PrintDoc form with a non-negative FormType
    ''' get through. Those events toggle the range fields, close the form on Cancel, or run the
    ''' print loop on Print. Errors in that second part go to the status bar and the log.
    ''' </summary>
    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent
        Dim sFuncName As String
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST Then
            Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
            oCFLEvento = pVal
            Dim sCFL_ID As String
            sCFL_ID = oCFLEvento.ChooseFromListUID
            ' This local shadows the oForm field only inside this If block. The code after End If
            ' uses the field again.
            Dim oForm As SAPbouiCOM.Form
            oForm = oAppSBO.Forms.Item(FormUID)
            Dim oCFL As SAPbouiCOM.ChooseFromList
            oCFL = oForm.ChooseFromLists.Item(sCFL_ID)
            If oCFLEvento.BeforeAction = False Then
                Dim oDataTable As SAPbouiCOM.DataTable

                Dim i, j As Long
                Dim sID As String
                oDataTable = oCFLEvento.SelectedObjects
                Try
                    If oDataTable Is Nothing Then
                        Exit Sub
                    End If
                    ' Writing starts at the event row and moves down one row for each selected
                    ' object. Three selections at row 2 fill rows 2, 3 and 4.
                    j = pVal.Row
                    For i = 0 To oDataTable.Rows.Count - 1
                        ' Column 0 of SelectedObjects is the key of the chosen object. Only events
                        ' from the item "grClients" write it anywhere.
                        sID = oDataTable.GetValue(0, i)
                        Dim oCell As SAPbouiCOM.DataCell
                        If pVal.ItemUID = "grClients" Then
                            ' For Clients grid, get the Card Code
                            oCell = oDTDocTypes.Columns.Item("CardCode").Cells.Item(j)
                            oCell.Value = sID
                            oDTDocTypes.Rows.Add()
                            j = j + 1
                        End If
                    Next
                Catch ex As Exception
                End Try
            End If
        End If

        If FormUID = "CFL1" And pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD Then
            Application.Exit()
        End If

        sFuncName = ""
        Try

            ' Negative form types and before-action events leave here, so everything below reacts
            ' only after the client has finished its own handling.
            If pVal.FormType < 0 Then
                Exit Sub
            End If

            If pVal.Before_Action = True Then
                Exit Sub
            End If
            If FormUID <> "PrintDoc" Then Exit Sub

            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD
                    sFuncName = "RepForm FORM_UNLOAD"
                    ' Releases the field reference when the PrintDoc form unloads. A later Print
                    ' click with the field empty looks the form up again by UID.
                    KillObject(oForm)

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    sFuncName = "ClientRepForm et_CLICK"
                    Try
                        Dim oDummy As SAPbouiCOM.EditText
                        oDummy = oForm.Items.Item("tmpEdt").Specific
                        If pVal.ItemUID = "Check1" Then
                            Dim oCheckBox As SAPbouiCOM.CheckBox
                            oCheckBox = oForm.Items.Item("Check1").Specific
                            ' Moves focus to the hidden tmpEdt first, so that none of the edits
                            ' being disabled below is active.
                            oForm.ActiveItem = "tmpEdt"

                            ' The branches run opposite to the value read. When Checked reads
                            ' False the fields are enabled, and when it reads True they are
                            ' cleared and disabled. This treats Checked as the state from before
                            ' the click.
                            If Not oCheckBox.Checked Then

                                oForm.Items.Item("Text1").Enabled = True
                                oForm.Items.Item("Text2").Enabled = True
                            Else
                                oDummy = oForm.Items.Item("Text1").Specific
                                oDummy.String = ""

                                oDummy = oForm.Items.Item("Text2").Specific
                                oDummy.String = ""
                                oForm.Items.Item("Text1").Enabled = False
                                oForm.Items.Item("Text2").Enabled = False

                            End If
                        End If

                        If pVal.ItemUID = "Check2" Then
                            Dim oCheckBox As SAPbouiCOM.CheckBox
                            oCheckBox = oForm.Items.Item("Check2").Specific
                            oForm.ActiveItem = "tmpEdt"
                            If Not oCheckBox.Checked Then
                                oForm.Items.Item("Text3").Enabled = True
                                oForm.Items.Item("Text4").Enabled = True
                            Else
                                oDummy = oForm.Items.Item("Text3").Specific
                                oDummy.String = ""

                                oDummy = oForm.Items.Item("Text4").Specific
                                oDummy.String = ""
                                oForm.Items.Item("Text3").Enabled = False
                                oForm.Items.Item("Text4").Enabled = False
                            End If
                        End If
                    Catch ex As Exception
                        ' Suppress all errors by catching exceptions
                    End Try
                    Select Case pVal.ItemUID
                        Case "Perform"
                        Case "2"
                            sFuncName = "Cancel PRESSED"
                            oForm.Close()
                        Case "Print"
                            ' Recovers the form by its UID if the unload handler already released
                            ' the field.
                            If oForm Is Nothing Then
                                oForm = oAppSBO.Forms.Item("PrintDoc")
                            End If
                            Dim bFrom As Boolean
                            Dim dtFrom, dtTo As DateTime
                            Dim bNo As Boolean
                            Dim sFrom, sTo, _
                            sSQL, sTableName, sDateField, sDocNumField As String
                            sFrom = ""
                            sTo = ""
                            Dim oItem As SAPbouiCOM.Item
                            Dim oEdit As SAPbouiCOM.EditText
                            Dim oCheckBox As SAPbouiCOM.CheckBox
                            oItem = oForm.Items.Item("Text1")
                            oEdit = oItem.Specific
                            ' Only enabled fields are required. An empty one shows a message, puts
                            ' focus on that field and stops the print run before any query runs.
                            If oItem.Enabled Then
                                If oEdit.String = "" Then
                                    oAppSBO.SetStatusBarMessage("Missing Date From", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                Else
                                    ' The values parsed here are only checked for presence.
                                    ' BuildAddQueryString reads and parses the fields again, and a
                                    ' string that does not match sDateFormat raises an error there.
                                    DateTime.TryParseExact(oEdit.String, sDateFormat, System.Globalization.CultureInfo.CurrentCulture, DateTimeStyles.None, dtFrom)
                                End If
                            End If
                            oItem = oForm.Items.Item("Text2")
                            oEdit = oItem.Specific
                            If oItem.Enabled Then
                                If oEdit.String = "" Then
                                    oAppSBO.SetStatusBarMessage("Missing Date To", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                Else
                                    DateTime.TryParseExact(oEdit.String, sDateFormat, System.Globalization.CultureInfo.CurrentCulture, DateTimeStyles.None, dtTo)
                                End If
                            End If
                            oCheckBox = oForm.Items.Item("Check1").Specific
                            bFrom = oCheckBox.Checked
                            oItem = oForm.Items.Item("Text3")
                            oEdit = oItem.Specific
                            Dim sFromNum, sToNum As String
                            sFromNum = ""
                            If oItem.Enabled Then
                                If oEdit.String = "" Then
                                    oAppSBO.SetStatusBarMessage("Missing Number From", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                Else
                                    sFromNum = oEdit.String
                                End If
                            End If
                            oItem = oForm.Items.Item("Text4")
                            oEdit = oItem.Specific
                            sToNum = ""
                            If oItem.Enabled Then
                                If oEdit.String = "" Then
                                    oAppSBO.SetStatusBarMessage("Missing Number To", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                Else
                                    sToNum = oEdit.String

                                End If
                            End If
                            oCheckBox = oForm.Items.Item("Check2").Specific
                            bNo = oCheckBox.Checked
                            Dim oCombo As SAPbouiCOM.ComboBox
                            Dim oValidValue As SAPbouiCOM.ValidValue
                            oItem = oForm.Items.Item("DocType")
                            oCombo = oItem.Specific
                            ' Selected is Nothing when no document type has been picked. In that
                            ' case the run stops with a message.
                            oValidValue = oCombo.Selected
                            If oValidValue Is Nothing Then
                                oAppSBO.SetStatusBarMessage("Missing Table Name", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                oCombo.Active = True
                                BubbleEvent = False
                                Exit Sub
                            End If
                            sTableName = oValidValue.Value
                            ' The combo's Value, the first argument given to ValidValues.Add, is
                            ' the key passed to DocTypeToTableName. That mapping must accept exactly
                            ' the strings added to the DocType combo.
                            sTableName = oConfig.DocTypeToTableName(sTableName)
                            sDateField = "DocDate"
                            sDocNumField = "DocNum"
                            ' Contracts use ContractID as the number column, and GetDocs makes the
                            ' same switch when it selects documents.
                            If sTableName = "OCTR" Then
                                sDocNumField = "ContractID"
                            End If
                            If sTableName = "OSCL" Then
                                ' OSCL - Service Call stores the creation date as CreateDate.
                                sDateField = "CreateDate"
                            End If
                            Dim sAddStr As String
                            ' BuildAddQueryString reads the controls again and returns a WHERE
                            ' fragment without the keyword, or an empty string when neither range
                            ' is checked.
                            sAddStr = BuildAddQueryString(sDateField, sDocNumField)

                            Dim sRes As String
                            sRes = GetDocs(sTableName, sAddStr)
                            Dim sDocs As Object
                            Dim i As Long
                            ' GetDocs ends each number with "|", so "101|102|" splits into "101",
                            ' "102" and "". The trailing empty entry is skipped below, giving two
                            ' prints.
                            sDocs = sRes.Split("|")
                            Dim bOK As Boolean
                            ' sDocs is held as Object, so LBound and UBound run late-bound on the
                            ' array returned by Split.
                            For i = LBound(sDocs) To UBound(sDocs)
                                If sDocs(i) <> "" Then
                                    bOK = PrintDocWithAttach(sDocs(i), sTableName)
                                End If
                            Next i
                    End Select
            End Select
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short)
            LogInfo("Error in sub RepForm::App_ItemEvent: " & sFuncName & " : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Prints one document by driving the client UI. It opens the form for the document type
    ''' through its menu, searches for sDocNum in find mode, runs menu "520" on the loaded document,
    ''' and clicks item "1" again. Steps must run in this order because each one acts on the form
    ''' made active by the menu.
    ''' </summary>
    Private Function PrintDocWithAttach(ByVal sDocNum As String, ByVal sTableName As String) As Boolean
        Dim bRes As Boolean = False

        Dim oItem As SAPbouiCOM.Item
        Dim oCombo As SAPbouiCOM.ComboBox

        oItem = oForm.Items.Item("Printer")
        oCombo = oItem.Specific
        ' Set the default printer for this function.
        Dim oPrntDoc As New System.Drawing.Printing.PrintDocument
        ' Throws if no printer is selected in the combo. The exception is not caught here, so it
        ' reaches the catch in App_ItemEvent and stops the loop.
        oPrntDoc.PrinterSettings.PrinterName = oCombo.Selected.Value
        Dim oMnuItem As SAPbouiCOM.MenuItem
        Dim bCancel As Boolean


        ' Select the appropriate menu item for the required document type (oConfig.TableNameToMenu)
        oMnuItem = oAppSBO.Menus.Item(oConfig.TableNameToMenu(sTableName))
        oMnuItem.Activate()
        Dim oDocForm As SAPbouiCOM.Form
        Dim oEditText As SAPbouiCOM.EditText
        ' Assumes the form just opened by the menu is the active form. Anything that takes focus
        ' between these calls would redirect the search to another form.
        oDocForm = oAppSBO.Forms.ActiveForm
        ' Find mode comes before the number is written, so the value acts as a search key and not
        ' as an edit to an open record.
        oDocForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        oEditText = oDocForm.Items.Item(oConfig.TableNameToTextBoxId(sTableName)).Specific
        oEditText.Value = sDocNum
        ' Find oDocForm document
        oItem = oDocForm.Items.Item("1")
        oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oAppSBO.ActivateMenuItem("520")


        ' Cancel the dialog
        oItem = oDocForm.Items.Item("1")
        oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        Return bCancel
    End Function

    'Return a string of doc numbers (each docnum followed by "|")
    'returns "" (empty string) on error.
    Private Function GetDocs(ByVal sTableName As String, ByVal sAddStr As String) As String
        Dim sSQL As String = ""

        Dim sDocs As String = ""
        Dim oSqlConn As System.Data.SqlClient.SqlConnection = Nothing
        Dim oSqlComm As System.Data.SqlClient.SqlCommand = Nothing
        Dim oReader As System.Data.SqlClient.SqlDataReader = Nothing
        Try
            oSqlConn = New System.Data.SqlClient.SqlConnection(SAPConnectionString)
            oSqlConn.Open()

            Dim sDBName As String
            Dim sFieldName As String
            sDBName = "[" & oAppSBO.Company.DatabaseName & "]." & "dbo."
            sFieldName = "DocNum"
            ' The column switch must match the one in App_ItemEvent, because the reader fetches
            ' the value by this same name.
            If sTableName = "OCTR" Then
                ' Contract Document number is called contractID.
                sFieldName = "ContractID"
            End If
            ' The table name comes from the DocTypeToTableName mapping and is inserted into the query
            ' text unquoted, prefixed by the company database, for example [Db1].dbo.OINV.
            sSQL = "SELECT " & sFieldName & " FROM " & sDBName & sTableName
            If sTableName = "OINV" Then
                ' Take only relevant type of AR invoices.
                If sAddStr <> "" Then
                    sAddStr = sAddStr & " AND"
                End If
                sAddStr = sAddStr & " IsIct = N'N' AND IsIns = N'N'"
            End If
            If sAddStr <> "" Then
                sSQL = sSQL & " WHERE " & sAddStr
            End If

            oSqlComm = New System.Data.SqlClient.SqlCommand(sSQL, oSqlConn)
            ' Closing the reader below also closes the connection, because of CloseConnection.
            oReader = oSqlComm.ExecuteReader(CommandBehavior.CloseConnection)
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("he-IL")
            While oReader.Read()
                ' Numbers are appended in the order the reader returns them. Rows 5 and 7 give
                ' "5|7|", and no rows give an empty string.
                sDocs = sDocs & oReader(sFieldName) & "|"
            End While
            oReader.Close()
            SqlConnection.ClearPool(oSqlConn)
            Return sDocs
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short)
            LogInfo("Error in sub PrintDocForm::GetDocs: " & ex.Message & vbNewLine & "SQL Query : " & sSQL)
            Return ""
        Finally
            Cleanup(oReader, oSqlComm, oSqlConn)
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds the WHERE fragment from the controls. Enabled date edits must parse exactly with
    ''' sDateFormat, otherwise a FormatException reaches the Print handler. Number edits are read
    ''' only when enabled. The date range is added when Check1 is checked and the number range when
    ''' Check2 is checked, with the two joined by And.
    ''' </summary>
    Private Function BuildAddQueryString(ByVal sDateName As String, ByVal sDocNum As String) As String
        Dim sAddStr As String


        Dim bFrom As Boolean
        Dim dtFrom, dtTo As DateTime
        Dim bNo As Boolean
        Dim oItem As SAPbouiCOM.Item
        Dim oEdit As SAPbouiCOM.EditText
        Dim oCheckBox As SAPbouiCOM.CheckBox
        oItem = oForm.Items.Item("Text1")
        oEdit = oItem.Specific
        If oItem.Enabled Then
            ' An enabled but unparsable date throws here, which is later than the Print handler's
            ' presence check. The Print handler's catch then shows "Invalid Date From".
            If Not DateTime.TryParseExact(oEdit.String, sDateFormat, System.Globalization.CultureInfo.CurrentCulture, DateTimeStyles.None, dtFrom) Then
                Throw New FormatException("Invalid Date From")
            End If
        End If
        oItem = oForm.Items.Item("Text2")
        oEdit = oItem.Specific
        If oItem.Enabled Then
            If Not DateTime.TryParseExact(oEdit.String, sDateFormat, System.Globalization.CultureInfo.CurrentCulture, DateTimeStyles.None, dtTo) Then
                Throw New FormatException("Invalid Date To")
            End If
        End If
        oCheckBox = oForm.Items.Item("Check1").Specific
        ' If Check1 is checked while a date edit is disabled, the matching DateTime keeps its
        ' default value and is still written into the range.
        bFrom = oCheckBox.Checked
        Dim sFromNum, sToNum As String
        oItem = oForm.Items.Item("Text3")
        oEdit = oItem.Specific
        sFromNum = ""
        If oItem.Enabled Then
            sFromNum = oEdit.String
        End If
        oItem = oForm.Items.Item("Text4")
        oEdit = oItem.Specific
        sToNum = ""
        If oItem.Enabled Then
            sToNum = oEdit.String
        End If
        oCheckBox = oForm.Items.Item("Check2").Specific
        bNo = oCheckBox.Checked

        sAddStr = ""
        If bFrom Then
            ' Dates are written as "yyyy-MM-dd" whatever sDateFormat is, so the SQL text does not
            ' depend on the company date format.
            sAddStr = sAddStr & " " & sDateName & " BETWEEN N'" & dtFrom.ToString("yyyy-MM-dd") & "' AND N'" & dtTo.ToString("yyyy-MM-dd") & "'"
        End If

        If bNo Then
            If bFrom = True Then
                sAddStr = sAddStr & " And "
            End If
            ' Single quotes are doubled, so a typed O'B becomes N'O''B'. With both ranges checked
            ' and 100 to 200 typed, the fragment ends " DocNum BETWEEN N'100' AND N'200'".
            sAddStr = sAddStr & " " & sDocNum & " BETWEEN N'" & sFromNum.Replace("'", "''") & "' AND N'" & sToNum.Replace("'", "''") & "'"
        End If

        Return sAddStr
    End Function

    ''' <summary>
    ''' Single IWin32Window whose Handle is the window in the foreground at the moment Handle is
    ''' read, not when the object was created. The private constructor leaves Active as the only
    ''' instance.
    ''' </summary>
    Public Class ActiveWindow : Implements IWin32Window
        Private Declare Function GetForegroundWindow Lib "user32.dll" () As Integer

        Private Shared _window As ActiveWindow = New ActiveWindow()
        Public Shared ReadOnly Property Active As IWin32Window
            Get
                Return _window
            End Get
        End Property
        Private Sub New()
        End Sub
        Public ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
            Get
                ' GetForegroundWindow is declared as returning Integer, so its value is widened
                ' into an IntPtr on each read.
                Dim hwnd As IntPtr = New IntPtr(GetForegroundWindow())
                Return hwnd
            End Get
        End Property
    End Class


End Class
End Namespace
