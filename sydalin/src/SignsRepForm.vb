Imports System.Data.Odbc
Imports System.Data.SqlClient

Namespace sydalin
''' <summary>
''' Signs Report (menu and form "SignsRep"): the archived files of the purchase documents with
''' the number of digital signs on each (column Signs of the ScanDocs table), either of one vendor
''' (or all vendors) or with a given number of signs. The ticked rows are totalled; all rows are
''' ticked after each search. A header double-click sorts, a double-click on a document number
''' opens the document and one on a path opens the file.
''' </summary>
Class SignsRepForm
    Private SAPConnectionString As String = ""

    Private WithEvents oAppSBO As SAPbouiCOM.Application = Nothing
    Private oForm As SAPbouiCOM.Form = Nothing
    Private oGrid As SAPbouiCOM.Grid = Nothing
    Private oDataTable As SAPbouiCOM.DataTable = Nothing

    Private oConfig As SyletorInterfaceConfig = Nothing
    Private oLng As TransTable = Nothing

    Private m_sTableName As String = ""
    Private m_sSyletorDB As String = ""
    Private m_sSortBy As String = "" 'grid column to order by; empty is vendor, then document
    Private m_sOrderBy As String = "ASC"
    ''' <summary>
    ''' Set by the clicks on the two option buttons: True reports by vendor, False by signs.
    ''' </summary>
    Private m_bByVendor As Boolean = True
    ''' <summary>
    ''' True selects SqlClient and T-SQL names; False selects ODBC and HANA's quoted names.
    ''' </summary>
    Private bSQL As Boolean = False

    ''' <summary>
    ''' The purchase documents: their business partner is a vendor and NumAtCard is the vendor's
    ''' own number of the document.
    ''' </summary>
    Private Shared ReadOnly aDocTables() As String = {"OPCH", "ORPC", "OPDN", "ORPD", "OPOR"}
    ''' <summary>
    ''' Query columns in grid order after the tick column "Sel". They are also the grid's column
    ''' ids, and the only names a header double-click may sort by. The query gives DocTable as the
    ''' table code and the grid shows the document type's name there.
    ''' </summary>
    Private Shared ReadOnly aColumns() As String = {"CardCode", "CardName", "NumAtCard", "DocNum", "DocTable", "Signs", "Path"}

    Public Sub New(ByRef app As SAPbouiCOM.Application, ByRef parent As SAPbouiCOM.Form, ByRef oCfg As SyletorInterfaceConfig, ByRef oSBO As SBOHandler, ByVal sConStr As String, ByVal sSAPConStr As String, ByVal sSyletorDB As String, ByVal SQL As Boolean)
        Try
            oAppSBO = app
            oLng = oSBO.TransLang
            oConfig = oCfg
            SAPConnectionString = sSAPConStr
            bSQL = SQL
            m_sTableName = "ScanDocs_" & oAppSBO.Company.DatabaseName
            m_sSyletorDB = sSyletorDB
            ' HANA keeps the names the tables were created with unquoted in upper case.
            If Not bSQL Then
                m_sTableName = m_sTableName.ToUpper
                m_sSyletorDB = m_sSyletorDB.ToUpper
            End If
            Show()
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Call LogInfo("Error in sub SignsRepForm::New: " & ex.Message)
        End Try
    End Sub

    Public Sub Show()
        Try
            LoadRegular()
            oForm.Visible = True
            oForm.Select()
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Call LogInfo("Error in sub SignsRepForm::Show: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the form once; an open form is reused as it is, since adding its items again would
    ''' fail.
    ''' </summary>
    Private Sub LoadRegular()
        Dim sFunction As String = ""
        Dim oItem As SAPbouiCOM.Item
        Dim oButton As SAPbouiCOM.Button
        Dim oOption As SAPbouiCOM.OptionBtn
        Dim oEdit As SAPbouiCOM.EditText
        Dim aStaticText As SAPbouiCOM.StaticText
        Try
            sFunction = "Search for oForm"
            Try
                oForm = oAppSBO.Forms.Item("SignsRep")
                Exit Sub
            Catch 'Exception, form does not exist
            End Try

            sFunction = "Add a new form oForm"
            Dim oCreationParams As SAPbouiCOM.FormCreationParams
            oCreationParams = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
            oCreationParams.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Fixed
            oCreationParams.UniqueID = "SignsRep"
            oCreationParams.FormType = "SignsRep"
            oForm = oAppSBO.Forms.AddEx(oCreationParams)
            KillObject(oCreationParams)
            m_bByVendor = True
            m_sSortBy = ""

            oForm.DataSources.UserDataSources.Add("optVend", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
            oForm.DataSources.UserDataSources.Add("optSigns", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
            oForm.DataSources.UserDataSources.Add("txtVend", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 50)
            oForm.DataSources.UserDataSources.Add("txtSigns", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 10)

            sFunction = "Set the oForm properties"
            oForm.Title = oLng(oForm.UniqueID, "Signs Report")
            oForm.Width = 760
            oForm.Height = 520

            ' Rows 29 apart from the top: vendor at 15, signs at 44, Perform and the total at 73,
            ' the grid from 102. Labels and options sit on the right, as on the other reports.
            Dim iRowTop As Integer = 15
            Dim iRowStep As Integer = 29

            sFunction = "Adding the options"
            oItem = oForm.Items.Add("optVend", SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON)
            oItem.Width = 160
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = iRowTop
            oItem.Height = 19
            oOption = oItem.Specific
            oOption.DataBind.SetBound(True, "", "optVend")
            oOption.Caption = oLng("byvendor", "By vendor")

            oItem = oForm.Items.Add("txtVend", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 30 - 160 - 10 - oItem.Width
            oItem.Top = iRowTop
            oItem.Height = 19
            oItem.LinkTo = "optVend"
            AddChooseFromList()
            oEdit = oItem.Specific
            oEdit.DataBind.SetBound(True, "", "txtVend")
            oEdit.ChooseFromListUID = "CFL1"
            oEdit.ChooseFromListAlias = "CardCode"

            oItem = oForm.Items.Add("optSigns", SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON)
            oItem.Width = 160
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = iRowTop + iRowStep
            oItem.Height = 19
            oOption = oItem.Specific
            oOption.DataBind.SetBound(True, "", "optSigns")
            oOption.GroupWith("optVend")
            oOption.Caption = oLng("bysigns", "By number of signs")

            oItem = oForm.Items.Add("txtSigns", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 60
            oItem.Left = oForm.ClientWidth - 30 - 160 - 10 - oItem.Width
            oItem.Top = iRowTop + iRowStep
            oItem.Height = 19
            oItem.LinkTo = "optSigns"
            oEdit = oItem.Specific
            oEdit.DataBind.SetBound(True, "", "txtSigns")

            oOption = oForm.Items.Item("optVend").Specific
            oOption.Selected = True

            sFunction = "Adding an Perform button"
            oItem = oForm.Items.Add("Perform", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = iRowTop + 2 * iRowStep
            oItem.Height = 19
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Perform")

            oItem = oForm.Items.Add("lblTotal", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 400
            oItem.Left = oForm.ClientWidth - 30 - 65 - 15 - oItem.Width
            oItem.Top = iRowTop + 2 * iRowStep
            oItem.Height = 19
            aStaticText = oItem.Specific
            aStaticText.Caption = oLng("total", "Total") & ": 0"

            sFunction = "Adding the grid"
            oItem = oForm.Items.Add("doc_grid", SAPbouiCOM.BoFormItemTypes.it_GRID)
            oItem.Left = 30
            oItem.Top = iRowTop + 3 * iRowStep
            oItem.Width = oForm.ClientWidth - 60
            oItem.Height = oForm.ClientHeight - (iRowTop + 3 * iRowStep) - 45
            oItem.BackColor = 15924476
            oGrid = oItem.Specific
            oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_None
            oDataTable = oForm.DataSources.DataTables.Add("SignsTable")
            BuildColumns()

            sFunction = "Adding the buttons"
            ' UID "2" gets the client's own Cancel behaviour; the click handler closes it too.
            oItem = oForm.Items.Add("2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Cancel")

            oItem = oForm.Items.Add("Sel", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 100
            oItem.Left = 30
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Select all")

            oItem = oForm.Items.Add("Unsel", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 100
            oItem.Left = 140
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Cancel selection")

        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Call LogInfo("Error in sub SignsRepForm::LoadRegular: " & sFunction & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' CFL1 lists the vendors (business partners of card type S) for the vendor field.
    ''' </summary>
    Private Sub AddChooseFromList()
        Dim oCFLCreationParams As SAPbouiCOM.ChooseFromListCreationParams
        oCFLCreationParams = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_ChooseFromListCreationParams)
        oCFLCreationParams.MultiSelection = False
        oCFLCreationParams.ObjectType = "2"
        oCFLCreationParams.UniqueID = "CFL1"
        Dim oCFL As SAPbouiCOM.ChooseFromList = oForm.ChooseFromLists.Add(oCFLCreationParams)

        Dim oCons As SAPbouiCOM.Conditions = oCFL.GetConditions()
        Dim oCon As SAPbouiCOM.Condition = oCons.Add()
        oCon.Alias = "CardType"
        oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
        oCon.CondVal = "S"
        oCFL.SetConditions(oCons)
    End Sub

    ''' <summary>
    ''' The table's columns are made once, with the grid; each search only replaces the rows.
    ''' "Sel" holds "Y" for a ticked row.
    ''' </summary>
    Private Sub BuildColumns()
        oDataTable.Columns.Add("Sel", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 1)
        For Each sColumn As String In aColumns
            oDataTable.Columns.Add(sColumn, SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        Next
        oGrid.DataTable = oDataTable

        Dim oColumn As SAPbouiCOM.GridColumn
        oColumn = oGrid.Columns.Item("Sel")
        oColumn.Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
        oColumn.TitleObject.Caption = ""
        oColumn.Editable = True
        For Each sColumn As String In aColumns
            oColumn = oGrid.Columns.Item(sColumn)
            oColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
            oColumn.Editable = False
        Next
        oGrid.Columns.Item("CardCode").TitleObject.Caption = oLng("cardcode", "Vendor")
        oGrid.Columns.Item("CardName").TitleObject.Caption = oLng("cardname", "Vendor name")
        oGrid.Columns.Item("NumAtCard").TitleObject.Caption = oLng("ncard", "Vendor's number")
        oGrid.Columns.Item("DocNum").TitleObject.Caption = oLng("docnum", "Document Number")
        oGrid.Columns.Item("DocTable").TitleObject.Caption = oLng("doctype", "Document Type")
        oGrid.Columns.Item("Signs").TitleObject.Caption = oLng("signs", "Number of signs")
        oGrid.Columns.Item("Path").TitleObject.Caption = oLng("path", "Path")
    End Sub

    ''' <summary>
    ''' Quotes a query name: [Name] for SQL Server, "Name" for HANA.
    ''' </summary>
    Private Function Q(ByVal sName As String) As String
        If bSQL Then Return "[" & sName & "]"
        Return """" & sName & """"
    End Function

    ''' <summary>
    ''' The scan table's columns: created unquoted, so HANA holds them in upper case.
    ''' </summary>
    Private Function QScan(ByVal sName As String) As String
        If bSQL Then Return Q(sName)
        Return Q(sName.ToUpper)
    End Function

    ''' <summary>
    ''' One SELECT per purchase document table, joined to its scanned files by table name and
    ''' document number, under one outer SELECT that filters (sWhere, with one parameter at most)
    ''' and sorts. Only the configured names and the grid's own column ids are written into the
    ''' text; the user's values go in as parameters.
    ''' </summary>
    Private Function BuildQuery(ByVal sWhere As String) As String
        Dim sSAPDB As String = oAppSBO.Company.DatabaseName
        Dim sScan As String
        If bSQL Then
            sScan = Q(m_sSyletorDB) & ".dbo." & Q(m_sTableName)
        Else
            sScan = Q(m_sSyletorDB) & "." & Q(m_sTableName)
            sSAPDB = sSAPDB.ToUpper
        End If
        Dim sUnion As String = ""
        For Each sTable As String In aDocTables
            Dim sDoc As String = Q(sSAPDB) & If(bSQL, ".dbo.", ".") & Q(sTable)
            If sUnion <> "" Then sUnion &= " UNION ALL "
            sUnion &= "SELECT d." & Q("CardCode") & " AS " & Q("CardCode") _
                & ", d." & Q("CardName") & " AS " & Q("CardName") _
                & ", d." & Q("NumAtCard") & " AS " & Q("NumAtCard") _
                & ", d." & Q("DocNum") & " AS " & Q("DocNum") _
                & ", '" & sTable & "' AS " & Q("DocTable") _
                & ", s." & QScan("Signs") & " AS " & Q("Signs") _
                & ", s." & QScan("Path") & " AS " & Q("Path") _
                & " FROM " & sScan & " s, " & sDoc & " d" _
                & " WHERE s." & QScan("DocTable") & " = N'" & sTable & "'" _
                & " AND s." & QScan("DocNumber") & " = CAST(d." & Q(oConfig.TableNameToItemName(sTable)) & " AS NVARCHAR(20))"
        Next

        ' The chosen column first, then vendor and document; SQL Server takes each column once.
        Dim lstOrder As New List(Of String)
        If m_sSortBy <> "" Then lstOrder.Add(m_sSortBy)
        For Each sColumn As String In {"CardCode", "DocNum"}
            If Not lstOrder.Contains(sColumn) Then lstOrder.Add(sColumn)
        Next
        Dim sOrder As String = String.Join(", ", lstOrder.Select(Function(s) Q(s) & If(s = m_sSortBy, " " & m_sOrderBy, " ASC")))
        Dim sQuery As String = "SELECT " & String.Join(", ", aColumns.Select(Function(s) Q(s))) & " FROM (" & sUnion & ") t"
        If sWhere <> "" Then sQuery &= " WHERE " & sWhere
        Return sQuery & " ORDER BY " & sOrder
    End Function

    ''' <summary>
    ''' Runs the report into the grid. By vendor, an empty vendor field means every vendor; by
    ''' signs, the field must hold a whole number, and documents with exactly that many signs are
    ''' listed (0: the unsigned ones).
    ''' </summary>
    Private Function Perform() As Boolean
        Dim cn As IDbConnection = Nothing
        Dim cmd As IDbCommand = Nothing
        Dim rd As IDataReader = Nothing
        Dim sQuery As String = ""
        Try
            Dim oEdit As SAPbouiCOM.EditText
            Dim sWhere As String = ""
            Dim oValue As Object = Nothing
            Dim sMarker As String
            If m_bByVendor Then
                oEdit = oForm.Items.Item("txtVend").Specific
                sMarker = If(bSQL, "@Vendor", "?")
                If oEdit.Value.Trim <> "" Then
                    sWhere = Q("CardCode") & " = " & sMarker
                    oValue = oEdit.Value.Trim
                End If
            Else
                oEdit = oForm.Items.Item("txtSigns").Specific
                sMarker = If(bSQL, "@Signs", "?")
                Dim iSigns As Integer
                If Not Integer.TryParse(oEdit.Value.Trim, iSigns) OrElse iSigns < 0 Then
                    oAppSBO.SetStatusBarMessage(oLng("bysigns", "By number of signs") & ": 0, 1, 2 ...", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    Return False
                End If
                sWhere = Q("Signs") & " = " & sMarker
                oValue = iSigns
            End If

            sQuery = BuildQuery(sWhere)
            If bSQL Then
                cn = New SqlConnection(SAPConnectionString)
            Else
                cn = New OdbcConnection(SAPConnectionString)
            End If
            cn.Open()
            cmd = cn.CreateCommand()
            cmd.CommandText = sQuery
            If oValue IsNot Nothing Then
                Dim oParam As IDbDataParameter = cmd.CreateParameter()
                oParam.ParameterName = sMarker
                oParam.Value = oValue
                cmd.Parameters.Add(oParam)
            End If
            rd = cmd.ExecuteReader()

            oForm.Freeze(True)
            Try
                oDataTable.Rows.Clear()
                Dim iRow As Integer = 0
                While rd.Read()
                    oDataTable.Rows.Add()
                    oDataTable.SetValue("Sel", iRow, "Y")
                    For i As Integer = 0 To aColumns.Length - 1
                        oDataTable.SetValue(aColumns(i), iRow, If(rd.IsDBNull(i), "", rd.GetValue(i).ToString.Trim))
                    Next
                    oDataTable.SetValue("DocTable", iRow, oConfig(CStr(oDataTable.GetValue("DocTable", iRow))))
                    iRow += 1
                End While
                oGrid.AutoResizeColumns()
                UpdateTotal()
            Finally
                oForm.Freeze(False)
            End Try
            Return True
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Call LogInfo("Error in sub SignsRepForm::Perform: " & ex.Message & vbCrLf & "SQL Query : " & sQuery)
            Return False
        Finally
            Cleanup(rd, cmd, cn)
        End Try
    End Function

    ''' <summary>
    ''' Number of ticked rows and the sum of their signs, e.g. "Total: Documents 3, Number of
    ''' signs 5".
    ''' </summary>
    Private Sub UpdateTotal()
        Dim iDocs As Integer = 0
        Dim iSigns As Integer = 0
        Dim iValue As Integer
        For i As Integer = 0 To oDataTable.Rows.Count - 1
            If CStr(oDataTable.GetValue("Sel", i)) = "Y" Then
                iDocs += 1
                If Integer.TryParse(CStr(oDataTable.GetValue("Signs", i)), iValue) Then iSigns += iValue
            End If
        Next
        Dim aStaticText As SAPbouiCOM.StaticText = oForm.Items.Item("lblTotal").Specific
        aStaticText.Caption = oLng("total", "Total") & ": " & oLng("Docs", "Documents") & " " & iDocs & ", " & oLng("signs", "Number of signs") & " " & iSigns
    End Sub

    Private Sub SelectAll(ByVal bSelect As Boolean)
        oForm.Freeze(True)
        Try
            For i As Integer = 0 To oDataTable.Rows.Count - 1
                oDataTable.SetValue("Sel", i, If(bSelect, "Y", "N"))
            Next
            UpdateTotal()
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the row's document through its menu, in find mode with the number in the form's
    ''' search field, as the other reports do.
    ''' </summary>
    Private Sub OpenDocument(ByVal iRow As Integer)
        Dim sDocType As String = CStr(oDataTable.GetValue("DocTable", iRow))
        Dim sDocNum As String = CStr(oDataTable.GetValue("DocNum", iRow))
        Dim oMenuItem As SAPbouiCOM.MenuItem = oAppSBO.Menus.Item(oConfig.DocTypeToMenu(sDocType))
        oMenuItem.Activate()
        Dim oWindow As SAPbouiCOM.Form = oAppSBO.Forms.ActiveForm
        If oWindow Is Nothing OrElse oWindow.TypeEx = "SignsRep" Then Exit Sub
        oWindow.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        Dim oEdit As SAPbouiCOM.EditText = oWindow.Items.Item(oConfig.DocTypeToTextBoxId(sDocType)).Specific
        oEdit.Value = sDocNum
        oWindow.Items.Item(oConfig.DocTypeToButtonId(sDocType)).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
    End Sub

    ''' <summary>
    ''' The add-on's filter delivers clicks, item presses, double-clicks, choose-from-list, combo
    ''' selections and unload for this form. Everything is handled after the client's action.
    ''' </summary>
    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent
        If FormUID <> "SignsRep" Or oForm Is Nothing Then Exit Sub
        If pVal.FormType < 0 Or pVal.Before_Action Then Exit Sub
        Dim sFunction As String = ""
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    sFunction = "ChooseFromList"
                    Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent = pVal
                    ' A cancelled chooser gives no selection and leaves the field as it was.
                    If pVal.ItemUID = "txtVend" AndAlso oCFLEvento.SelectedObjects IsNot Nothing Then
                        oForm.DataSources.UserDataSources.Item("txtVend").ValueEx = CStr(oCFLEvento.SelectedObjects.GetValue(0, 0))
                    End If

                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If pVal.ItemUID <> "doc_grid" Then Exit Sub
                    If pVal.Row = -1 Then
                        ' The header: the same column again flips the order, another one sorts
                        ' ascending; then the search runs again.
                        sFunction = "SortByColumn"
                        If Array.IndexOf(aColumns, pVal.ColUID) < 0 Then Exit Sub
                        If m_sSortBy = pVal.ColUID And m_sOrderBy = "ASC" Then
                            m_sOrderBy = "DESC"
                        Else
                            m_sOrderBy = "ASC"
                        End If
                        m_sSortBy = pVal.ColUID
                        Perform()
                    ElseIf pVal.ColUID = "DocNum" Then
                        sFunction = "OpenDocument"
                        OpenDocument(pVal.Row)
                    ElseIf pVal.ColUID = "Path" Then
                        sFunction = "OpenFile"
                        Dim sPath As String = CStr(oDataTable.GetValue("Path", pVal.Row)).Trim
                        If sPath <> "" Then Process.Start(sPath)
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    sFunction = "Click " & pVal.ItemUID
                    Select Case pVal.ItemUID
                        Case "optVend"
                            m_bByVendor = True
                        Case "optSigns"
                            m_bByVendor = False
                        Case "Perform"
                            Perform()
                        Case "Sel"
                            SelectAll(True)
                        Case "Unsel"
                            SelectAll(False)
                        Case "2"
                            ' The client may already have closed it through its own Cancel.
                            Try
                                oForm.Close()
                            Catch
                            End Try
                    End Select

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' A tick in the grid has changed by now (not yet on its click).
                    If pVal.ItemUID = "doc_grid" AndAlso pVal.ColUID = "Sel" Then UpdateTotal()

                Case SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD
                    ' Show builds the form again next time.
                    KillObject(oForm)
                    oForm = Nothing
            End Select
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Call LogInfo("Error in sub SignsRepForm::App_ItemEvent: " & sFunction & " : " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
