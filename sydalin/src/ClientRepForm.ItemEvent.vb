' Handles item events for every form the application raises. It serves a document report form
' whose UID is "ClientRep". A choose-from-list result on any form first copies the chosen codes
' into the clients data table. The rest of the handler then keeps only after-action events of
' "ClientRep". Resizing lays out the grids. Double-clicks sort the result grid or open the file or
' source record behind a cell. Check boxes and option buttons enable their dependent fields, and
' the type combo rebuilds the status list. "Perform" turns the filter fields into arguments for
' the fill routines, choosing them by document type and bSQL. The other buttons pass the result
' grid's column 1 values to printing, mail, PDF joining, export or a sequence form. sFuncName
' names the step in progress so that the outer error log can report it.
Imports System.Globalization
Imports log4net
Imports SAPbouiCOM

Namespace sydalin
Partial Friend Class ClientRepForm

    ''' <summary>
    ''' Handles oAppSBO.ItemEvent, so it runs for items of all open forms and not only this report.
    ''' Each branch first tests the event type and the item UID. BubbleEvent is set to False only on
    ''' the sort request and on missing input.
    ''' </summary>
    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent
        ' This block comes before the FormUID and FormType filters below, so a choose-from-list on
        ' any form reaches it.
        If pVal.EventType = BoEventTypes.et_CHOOSE_FROM_LIST Then 'נבחר איש קשר בCFL
            Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
            ' The same event object is read through the choose-from-list interface to get the
            ' list's UID and the rows the user chose.
            oCFLEvento = pVal
            Dim sCFL_ID As String
            sCFL_ID = oCFLEvento.ChooseFromListUID
            'Get the form
            Dim oForm As SAPbouiCOM.Form = oAppSBO.Forms.Item(FormUID)
            Dim oCFL As SAPbouiCOM.ChooseFromList
            oCFL = oForm.ChooseFromLists.Item(sCFL_ID)

            ' Only the after-action event carries the chosen rows. When the list is closed without
            ' a choice, SelectedObjects is Nothing and nothing is written.
            If oCFLEvento.BeforeAction = False Then
                If IsNothing(oCFLEvento.SelectedObjects) = True Then
                    Exit Sub
                End If

                Dim oDataTable As SAPbouiCOM.DataTable
                oDataTable = oCFLEvento.SelectedObjects
                Try
                    Dim sCardCode As String
                    Dim iIndex As Long
                    Dim iRow As Long
                    ' Writing starts at the grid row the list was opened from, and each code
                    ' appends one row to the table. For example, opening from row 2 of a three-row
                    ' table and choosing three codes fills rows 2, 3 and 4, and leaves an empty
                    ' row 5 for the next entry.
                    iRow = pVal.Row
                    For iIndex = 0 To oDataTable.Rows.Count - 1
                        ' Column 0 of the chosen-objects table is read as the card code.
                        sCardCode = oDataTable.GetValue(0, iIndex)
                        ' Only the clients grid takes the codes. A list opened from any other item
                        ' loops through its rows without writing anything.
                        If pVal.ItemUID = "grClients" Then
                            oDTClients.Columns.Item("CardCode").Cells.Item(iRow).Value = sCardCode
                            oDTClients.Rows.Add()
                            iRow = iRow + 1
                        End If
                    Next
                Catch ex As Exception

                End Try

            End If
        End If
        ' When a form with UID "CFL1" unloads, Application.Exit is called, which closes the
        ' Windows Forms message loops of this process.
        If FormUID = "CFL1" And pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD Then
            System.Windows.Forms.Application.Exit()
        End If

        ' sFuncName is overwritten by each branch with a label for its step, and is added to the
        ' logged message if the outer Catch runs.
        Dim sFuncName As String
        sFuncName = ""

        Try
            ' From here on only after-action events of the form with UID "ClientRep" go on, and
            ' negative form types are dropped first.
            If pVal.FormType < 0 Then
                Exit Sub
            End If
            If pVal.Before_Action Then
                Exit Sub
            End If
            If FormUID <> "ClientRep" Then
                Exit Sub
            End If

            Select Case pVal.EventType
                ' The clients grid is kept at a fixed 150 by 250. Its row headers take 20 pixels
                ' and CardCode gets the item width minus 40, which is 210 here.
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    Dim oGridItem As SAPbouiCOM.Item
                    oGridItem = oForm.Items.Item("grClients")
                    oGridItem.Height = 150
                    oGridItem.Width = 250
                    oGridClients.RowHeaders.Width = 20
                    Dim oGridColumn As SAPbouiCOM.GridColumn
                    oGridColumn = oGridClients.Columns.Item("CardCode")
                    oGridColumn.Width = oGridItem.Width - 40

                    ' The result grid is resized only after it has columns, which it gets once a
                    ' query has filled it.
                    If oGrid.Columns.Count = 0 Then Exit Sub

                    oGrid.AutoResizeColumns()
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If pVal.ItemUID = "doc_grid" Then
                        ' Row -1 is the column header, so a header double-click is taken as a sort
                        ' request instead of a cell action.
                        If pVal.Row = -1 Then
                            BubbleEvent = False
                            sFuncName = "SortByColumn"
                            ' The "#" row-number column is not used for sorting.
                            If pVal.ColUID = "#" Then Exit Sub
                            ' The column and the direction are kept in fields, and "Perform" is
                            ' clicked in code to rebuild the report. The direction alternates on
                            ' each request: an empty or "DESC" value becomes "ASC", and "ASC"
                            ' becomes "DESC".
                            m_sSortBy = pVal.ColUID
                            If m_sOrderBy = "ASC" Then
                                m_sOrderBy = "DESC"
                            Else
                                m_sOrderBy = "ASC"
                            End If
                            Dim oItem As SAPbouiCOM.Item
                            oItem = oForm.Items.Item("Perform")
                            oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        ElseIf pVal.Row >= -1 Then
                            ' Captions come from oLng, so each test uses the same key and default
                            ' text that name the grid column.
                            If pVal.ColUID = oLng("Path", "Path") Then
                                sFuncName = "OpenDocument"
                                Dim sPath As String
                                ' Column 1 of the result row holds the file path. A non-empty path
                                ' is handed to Process.Start, which opens it with its associated
                                ' program.
                                sPath = oDataTable.GetValue(1, pVal.Row).Trim(" ")
                                If sPath = "" Then Exit Sub 'there was a problem with access permissions
                                sFuncName &= " " & sPath
                                Process.Start(sPath)
                            ElseIf pVal.ColUID = oLng("docnum", "Document Number") Or pVal.ColUID = oLng("client", "Client Number") Then
                                'find the table name of the column that was selected in the combo box

                                Dim oItem As SAPbouiCOM.Item
                                ' For the document-number and client columns, the clicked record
                                ' is opened in its own form. The menu, text box and button used
                                ' for this are looked up in oConfig by the selected type.
                                oItem = oForm.Items.Item("cmbType")
                                Dim oCombo As SAPbouiCOM.ComboBox
                                oCombo = oItem.Specific
                                Dim oValidVal As SAPbouiCOM.ValidValue
                                oValidVal = oCombo.Selected
                                If oValidVal Is Nothing Then
                                    oAppSBO.SetStatusBarMessage("Missing Table Name", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    oCombo.Active = True
                                    BubbleEvent = False
                                    Exit Sub
                                Else
                                    Dim sSelect As String
                                    sSelect = oValidVal.Value
                                    ' The client column always goes to the fixed business-partner
                                    ' entry, whatever type the combo shows.
                                    If pVal.ColUID = oLng("client", "Client Number") Then sSelect = "כרטיס לקוחות\ספקים"
                                    Try
                                        Dim s As String
                                        ' The search value comes from column 5 for a document
                                        ' number and from column 7 for a client.
                                        s = oGrid.DataTable.GetValue(5, pVal.Row)
                                        If pVal.ColUID = oLng("client", "Client Number") Then
                                            s = oGrid.DataTable.GetValue(7, pVal.Row)
                                        End If

                                        Dim oMenuItem As SAPbouiCOM.MenuItem
                                        ' Activating the configured menu opens the target form,
                                        ' which then becomes ActiveForm for the steps below.
                                        oMenuItem = oAppSBO.Menus.Item(oConfig.DocTypeToMenu(sSelect))
                                        oMenuItem.Activate()

                                        Dim oTargetForm As SAPbouiCOM.Form
                                        oTargetForm = oAppSBO.Forms.ActiveForm

                                        ' If the report itself is still the active form, no target
                                        ' form opened and navigation stops.
                                        If oTargetForm.TypeEx = "ClientRep" Then
                                            If oTargetForm.TypeEx = "ClientRep" Then
                                                Exit Sub
                                            End If
                                            Exit Sub
                                        ElseIf oTargetForm.TypeEx = "385" Then
                                            oItem = oTargetForm.Items.Item("18")
                                            oAppSBO.SendKeys("{TAB}")
                                            oAppSBO.SendKeys("{TAB}")
                                            Dim oActiveForm As SAPbouiCOM.Form
                                            oActiveForm = oAppSBO.Forms.ActiveForm
                                            oItem = oActiveForm.Items.Item("6")
                                            Dim oText As SAPbouiCOM.EditText
                                            oText = oItem.Specific
                                            oText.Value = s
                                            oItem = oActiveForm.Items.Item("1")
                                            Dim oOkButton As SAPbouiCOM.Button
                                            oOkButton = oItem.Specific
                                            oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                            Exit Sub
                                        End If

                                        ' In find mode, writing the key into the configured text
                                        ' box and clicking the configured button searches for the
                                        ' record.
                                        oTargetForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE

                                        oItem = oTargetForm.Items.Item(oConfig.DocTypeToTextBoxId(sSelect))

                                        Dim oTextNum As SAPbouiCOM.EditText
                                        oTextNum = oItem.Specific
                                        oTextNum.Value = s

                                        oItem = oTargetForm.Items.Item(oConfig.DocTypeToButtonId(sSelect))

                                        Dim oButton As SAPbouiCOM.Button
                                        oButton = oItem.Specific
                                        oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    Catch ex As Exception
                                        oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        Call LogInfo("Error in sub RepForm::App_ItemEvent: " & CStr(sFuncName) & " : " & ex.Message)
                                        BubbleEvent = False
                                    End Try

                                End If
                            End If
                        End If
                    End If
                ' Closing the report, whether by "OK", "2" or the window itself, releases oForm
                ' through KillObject.
                Case SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD
                    sFuncName = "RepForm FORM_UNLOAD"
                    KillObject(oForm)

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Try
                        ' Focus goes to "tmpEdt" before the state is read, and the extension text
                        ' box is enabled only while ChExt is checked.
                        If pVal.ItemUID = "ChExt" Then
                            Dim oCheck As SAPbouiCOM.CheckBox
                            oCheck = oForm.Items.Item("ChExt").Specific
                            oForm.ActiveItem = "tmpEdt" 'for updating the edit box value which follows the check box ("CheckEWH")
                            If oCheck.Checked Then
                                oForm.Items.Item("TxtExt").Enabled = True
                            Else
                                oForm.Items.Item("TxtExt").Enabled = False
                            End If
                        End If
                        ' Turning the filter on enables both options, selects ChHide and enables
                        ' TxtHide. Turning it off disables both options and both text boxes.
                        If pVal.ItemUID = "ChFltr" Then
                            Dim oCheck As SAPbouiCOM.CheckBox
                            oCheck = oForm.Items.Item("ChFltr").Specific
                            oForm.ActiveItem = "tmpEdt" 'for updating the edit box value which follows the check box ("CheckEWH")
                            If oCheck.Checked Then
                                oForm.Items.Item("ChHide").Enabled = True
                                oForm.Items.Item("ChShow").Enabled = True

                                Dim oCheck1 As SAPbouiCOM.OptionBtn
                                oCheck1 = oForm.Items.Item("ChHide").Specific
                                oCheck1.Selected = True
                                oForm.Items.Item("TxtHide").Enabled = True
                            Else
                                oForm.Items.Item("ChHide").Enabled = False
                                oForm.Items.Item("ChShow").Enabled = False
                                oForm.Items.Item("TxtShow").Enabled = False
                                oForm.Items.Item("TxtHide").Enabled = False
                            End If
                        End If
                        ' ChShow and ChHide each enable their own text box and disable the other,
                        ' so one of TxtShow and TxtHide is enabled after either is pressed.
                        If pVal.ItemUID = "ChShow" Then
                            Dim oCheck As SAPbouiCOM.OptionBtn
                            oCheck = oForm.Items.Item("ChShow").Specific
                            oForm.ActiveItem = "tmpEdt"

                            oForm.Items.Item("TxtShow").Enabled = oCheck.Selected
                            oForm.Items.Item("TxtHide").Enabled = Not oCheck.Selected
                        End If
                        If pVal.ItemUID = "ChHide" Then
                            Dim oCheck As SAPbouiCOM.OptionBtn
                            oCheck = oForm.Items.Item("ChHide").Specific
                            oForm.ActiveItem = "tmpEdt"
                            oForm.Items.Item("TxtHide").Enabled = oCheck.Selected
                            oForm.Items.Item("TxtShow").Enabled = Not oCheck.Selected
                        End If
                    Catch
                    End Try

                ' Plain clicks and combo selections share this branch. The first block updates the
                ' check boxes, and the Select below acts on combo selection and buttons.
                Case SAPbouiCOM.BoEventTypes.et_CLICK, SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    sFuncName = "ClientRepForm et_CLICK"
                    Dim oText As SAPbouiCOM.EditText
                    Dim oItem As SAPbouiCOM.Item
                    Dim oCheck As SAPbouiCOM.CheckBox
                    Try
                        oText = oForm.Items.Item("tmpEdt").Specific
                        If pVal.ItemUID = "Check1" Then
                            Dim oText0 As SAPbouiCOM.EditText
                            oCheck = oForm.Items.Item("Check1").Specific
                            oForm.ActiveItem = "tmpEdt" 'for updating the edit box value which follows the check box ("Check1")
                            If Not oCheck.Checked Then 'clicked to disable the data filter option
                                oForm.Items.Item("Text1").Enabled = True  'docnum range optional
                                oForm.Items.Item("Text2").Enabled = True  'docnum range optional
                            Else
                                oText0 = oForm.Items.Item("Text1").Specific
                                oText0.String = ""
                                oText0 = oForm.Items.Item("Text2").Specific
                                oText0.String = ""
                                oForm.Items.Item("Text1").Enabled = False  'docnum range optional
                                oForm.Items.Item("Text2").Enabled = False  'docnum range optional
                            End If
                        End If

                        ' A disabled Check2 is ignored. When it is checked, the clients grid is
                        ' enabled and its CardCode cells are bound to list "CFL1", whose choices
                        ' are handled at the top of this method.
                        If pVal.ItemUID = "Check2" Then
                            If Not oForm.Items.Item("Check2").Enabled Then Exit Sub
                            oCheck = oForm.Items.Item("Check2").Specific
                            oForm.ActiveItem = "tmpEdt" 'for updating the edit box value which follows the check box ("Check1")
                            If oCheck.Checked Then
                                oForm.Items.Item("grClients").Enabled = True
                                Dim oEditColumn As SAPbouiCOM.EditTextColumn
                                oEditColumn = oGridClients.Columns.Item("CardCode")
                                oEditColumn.ChooseFromListUID = "CFL1"
                                oEditColumn.ChooseFromListAlias = "CardCode"
                            Else
                                ' When Check2 is unchecked, the grid reference is fetched again
                                ' before the grid is disabled.
                                oGridClients = oForm.Items.Item("grClients").Specific
                                oForm.Items.Item("grClients").Enabled = False
                            End If

                        End If
                    Catch ex As Exception

                    End Try

                    Select Case pVal.ItemUID
                        Case "cmbType"
                            ' A plain click on the combo is ignored. Only an actual selection
                            ' rebuilds the status list.
                            If pVal.EventType <> SAPbouiCOM.BoEventTypes.et_COMBO_SELECT Then Exit Sub

                            oItem = oForm.Items.Item("cmbType")

                            Dim oCombo As SAPbouiCOM.ComboBox
                            oCombo = oItem.Specific

                            Dim oValidVal As SAPbouiCOM.ValidValue
                            oValidVal = oCombo.Selected
                            If oValidVal Is Nothing Then
                                oAppSBO.SetStatusBarMessage("Missing Table Name", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                oCombo.Active = True
                                BubbleEvent = False
                                Exit Sub
                            End If
                            'get the table name from the combo box value by saerching the id in the configuration
                            Dim sSelect As String
                            ' A Description of "0" marks the entry with no table, which is kept as
                            ' "0". Any other entry is mapped to its table name through oConfig.
                            If oValidVal.Description <> "0" Then
                                sSelect = oConfig.DocTypeToTableName(oValidVal.Value)
                            Else
                                sSelect = "0"
                            End If

                            ' Choosing a type re-enables the client filter controls.
                            oForm.Items.Item("Check2").Enabled = True
                            oForm.Items.Item("grClients").Enabled = True

                            'reset the status combo box selected enteries according to the selected doc type
                            oItem = oForm.Items.Item("cmbStatus")
                            oCombo = oItem.Specific
                            ' Removing index 0 until the count is zero clears every status entry
                            ' before the new list is added.
                            While oCombo.ValidValues.Count > 0
                                oCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
                            End While


                            ' "OSCL" gets its list from FillStatusCombo. Every other type gets
                            ' All, Open and Closed, with descriptions "0", "1" and "2", which
                            ' "Perform" later maps to "0", "O" and "C".
                            If sSelect = "OSCL" Then
                                FillStatusCombo(oCombo)
                            Else
                                oCombo.ValidValues.Add(oLng("all", "All"), "0")
                                oCombo.ValidValues.Add(oLng("open", "Open"), "1")
                                oCombo.ValidValues.Add(oLng("closed", "Closed"), "2")
                            End If

                            Dim oEmpty As SAPbouiCOM.Item
                            oEmpty = oForm.Items.Item("tmpEdt")
                            ' For the listed table names, the status combo stays enabled with
                            ' "All" selected. For any other type, "All" is selected, focus moves
                            ' to "tmpEdt", and the combo is disabled.
                            If sSelect = "OINV" Or sSelect = "ODLN" Or sSelect = "ORDR" Or sSelect = "ORIN" Or sSelect = "ORDN" _
                               Or sSelect = "OQUT" Or sSelect = "OPDN" Or sSelect = "ORPC" Or sSelect = "OPOR" Or sSelect = "OSCL" _
                               Or sSelect = "OPCH" Or sSelect = "ORPD" Or sSelect = "OCLG" Then
                                oCombo.Select(oLng("all", "All"), SAPbouiCOM.BoSearchKey.psk_ByValue)
                                oItem.Enabled = True
                            Else
                                oCombo.Select(oLng("all", "All"), SAPbouiCOM.BoSearchKey.psk_ByValue)
                                oEmpty.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oItem.Enabled = False
                            End If
                        Case "Delete"
                            DeleteSelected()
                        Case "Perform"
                            Dim oProgressBar As SAPbouiCOM.ProgressBar = Nothing
                            Try
                                sFuncName = "Perform PRESSED"
                                ' The form stays frozen while the grid is filled. The Finally
                                ' block unfreezes it on every path, including each Exit Sub inside
                                ' this Try.
                                oForm.Freeze(True)

                                Dim sExtensions As String
                                sExtensions = ""
                                oCheck = oForm.Items.Item("ChExt").Specific
                                ' Extensions are passed only while ChExt is checked, and are an
                                ' empty string otherwise.
                                If oCheck.Checked Then
                                    oText = oForm.Items.Item("TxtExt").Specific
                                    sExtensions = oText.String
                                End If

                                If oForm Is Nothing Then oForm = oAppSBO.Forms.Item("ClientRep")
                                Dim sSqlQuery As String
                                Dim doctype As String
                                doctype = ""
                                Dim sMtrx As String
                                sMtrx = ""
                                oCheck = oForm.Items.Item("Check1").Specific
                                Dim bCheck1 As Boolean
                                bCheck1 = oCheck.Checked
                                ' With Check1 checked, at least one of Text1 and Text2 must hold
                                ' text. If both are empty, a status message is shown and the query
                                ' does not run.
                                If bCheck1 Then
                                    oItem = oForm.Items.Item("Text1")
                                    Dim oDate1 As SAPbouiCOM.EditText
                                    oDate1 = oItem.Specific
                                    If oItem.Enabled = True Then
                                        If oDate1.String.Length > 0 Then
                                            Dim dDate1 As Date
                                            Date.TryParseExact(oDate1.String, sDateFormat, System.Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dDate1)
                                        End If
                                    End If
                                    oItem = oForm.Items.Item("Text2")
                                    Dim oDate2 As SAPbouiCOM.EditText
                                    oDate2 = oItem.Specific
                                    If oItem.Enabled = True Then
                                        If oDate2.String.Length > 0 Then
                                            Dim dDate2 As Date
                                            Date.TryParseExact(oDate2.String, sDateFormat, System.Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dDate2)
                                        End If
                                    End If

                                    If oDate1.String.Length = 0 And oDate2.String.Length = 0 Then
                                        oAppSBO.SetStatusBarMessage("Missing Date To or Date From", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                End If

                                oItem = oForm.Items.Item("cmbType")
                                Dim oCombo As SAPbouiCOM.ComboBox
                                oCombo = oItem.Specific

                                Dim oValidVal As SAPbouiCOM.ValidValue
                                oValidVal = oCombo.Selected
                                If oValidVal Is Nothing Then
                                    oAppSBO.SetStatusBarMessage("Missing Table Name", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    oCombo.Active = True
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                Dim sIsIct As String
                                Dim sIsIns As String
                                sIsIns = "N"
                                sIsIct = "N"

                                ' "0" in the Description again means no table. The sIsIns and
                                ' sIsIct flags become "Y" only for the fixed Hebrew combo values
                                ' tested here under OPCH and OINV, and both go into the query
                                ' builder.
                                If oValidVal.Description <> "0" Then
                                    doctype = oConfig.DocTypeToTableName(oValidVal.Value)
                                    If (doctype = "OPCH" AndAlso oValidVal.Value = "חשבוניות שריון רכש") Then
                                        sIsIns = "Y"
                                    End If
                                    If (doctype = "OINV") Then
                                        If (oValidVal.Value = "חשבוניות מס קבלה") Then
                                            sIsIct = "Y"
                                        ElseIf (oValidVal.Value = "חשבוניות שריון") Then
                                            sIsIns = "Y"
                                        End If
                                    End If

                                Else
                                    doctype = "0"
                                End If

                                oCheck = oForm.Items.Item("Check2").Specific
                                ' aClientCodes starts with one empty slot. The first code fills it and
                                ' each further code grows the array by one. For example, codes
                                ' "A", "" and "B" give {"A", "B"}. When no codes are collected, it
                                ' stays a single empty string.
                                Dim aClientCodes(0) As String
                                ' Client codes are collected only while Check2 is unchecked and
                                ' enabled. In that case an all-empty clients table ends the
                                ' handler before any query runs.
                                If Not oCheck.Checked And oForm.Items.Item("Check2").Enabled Then
                                    Dim nCode As Long
                                    nCode = 0
                                    For l As Long = 0 To oDTClients.Rows.Count - 1
                                        If oDTClients.Columns.Item("CardCode").Cells.Item(l).Value <> "" Then
                                            If nCode = 0 Then
                                                aClientCodes(UBound(aClientCodes)) = oDTClients.Columns.Item("CardCode").Cells.Item(l).Value
                                                nCode = 1
                                            Else
                                                ReDim Preserve aClientCodes(UBound(aClientCodes) + 1)
                                                aClientCodes(UBound(aClientCodes)) = oDTClients.Columns.Item("CardCode").Cells.Item(l).Value
                                            End If
                                        End If
                                    Next
                                    If nCode = 0 Then
                                        Exit Sub
                                    End If
                                End If

                                ' The filled date fields are made active, and the same one-bound
                                ' rule is checked again before loading.
                                If bCheck1 Then
                                    oItem = oForm.Items.Item("Text1")
                                    Dim oText0 As SAPbouiCOM.EditText
                                    oText0 = oItem.Specific
                                    If oText0.String.Length > 0 Then
                                        oText0.Active = True
                                    End If
                                    oItem = oForm.Items.Item("Text2")
                                    Dim oText2 As SAPbouiCOM.EditText
                                    oText2 = oItem.Specific
                                    If oText2.String.Length > 0 Then
                                        oText2.Active = True
                                    End If

                                    If oText0.String.Length = 0 And oText2.String.Length = 0 Then
                                        oAppSBO.SetStatusBarMessage("Missing Date To or Date From", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                End If


                                ' The progress bar has a maximum of 50 and starts at 0. It is
                                ' stopped below or in Finally.
                                oProgressBar = oAppSBO.StatusBar.CreateProgressBar("Loading Data", 50, True)
                                oProgressBar.Value = 0
                                sSqlQuery = BuildAddQueryString(doctype, sIsIct, sIsIns)
                                Dim status As String
                                status = "0"
                                ' The status stays "0" when the combo is disabled or has no
                                ' selection. Descriptions "1" and "2" become "O" and "C", and any
                                ' other description, such as an entry from FillStatusCombo, is
                                ' passed as it is.
                                oItem = oForm.Items.Item("cmbStatus")
                                If IsNothing(oItem) Then
                                    sFuncName = "Error in sub ClientRepForm::App_ItemEvent: Not found Status ComboBox"
                                    Call LogInfo(sFuncName)
                                Else
                                    If oItem.Enabled = True Then
                                        oCombo = oItem.Specific
                                        Dim oValidVal1 As SAPbouiCOM.ValidValue
                                        oValidVal1 = oCombo.Selected
                                        If oValidVal1 Is Nothing Then
                                            status = "0"
                                        Else
                                            status = oValidVal1.Description
                                        End If
                                        If status = "1" Then
                                            status = "O"
                                        ElseIf status = "2" Then
                                            status = "C"
                                        End If
                                    End If
                                End If

                                ' Type "0" uses the For2 fill routines and any other type passes
                                ' its table name. In both cases bSQL chooses between FillTable and
                                ' its Hana-named counterpart.
                                If doctype = "0" Then
                                    If bSQL Then
                                        FillTableFor2(sSqlQuery, aClientCodes, status, sExtensions)
                                    Else
                                        FillHanaTableFor2(sSqlQuery, aClientCodes, status, sExtensions)
                                    End If


                                Else
                                    If bSQL Then
                                        FillTable(doctype, sSqlQuery, aClientCodes, status, sExtensions)
                                    Else
                                        FillHanaTable(doctype, sSqlQuery, aClientCodes, status, sExtensions)
                                    End If

                                End If

                                Dim lRowCount As Long
                                lRowCount = oGrid.Rows.Count

                                oItem = oForm.Items.Item("Static4")
                                If IsNothing(oItem) Then
                                    sFuncName = "Error in sub ClientRepForm::App_ItemEvent: Not found static4"
                                    Call LogInfo(sFuncName)
                                Else
                                    Dim oStatic As SAPbouiCOM.StaticText
                                    oStatic = oItem.Specific
                                    ' A single row whose column 1 is empty or "0" is counted as no
                                    ' result. For example, one such row gives "Found 0 Documents".
                                    If lRowCount = 1 AndAlso (oGrid.DataTable.GetValue(1, 0).ToString = "" Or oGrid.DataTable.GetValue(1, 0).ToString = "0") Then
                                        lRowCount = 0
                                    End If
                                    oStatic.Caption = oLng("Found", "Found") & " " & lRowCount & " " & oLng("Docs", "Documents")
                                End If

                                oGrid.AutoResizeColumns()
                                ' After filling, columns are sized to their content, every column
                                ' is made read-only, and selection is set to automatic.
                                oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto

                                Dim oCol As SAPbouiCOM.GridColumn
                                For Each oCol In oGrid.Columns
                                    oCol.Editable = False
                                Next

                                Try
                                    ' The bar is stopped and cleared here, so the Finally block
                                    ' finds Nothing and skips it.
                                    If Not IsNothing(oProgressBar) Then
                                        oProgressBar.Stop()
                                        oProgressBar = Nothing
                                    End If
                                Catch

                                End Try
                            Catch ex As Exception
                                oAppSBO.SetStatusBarMessage("Failed to execute query with error :" & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Finally
                                If Not IsNothing(oProgressBar) Then
                                    Try
                                        oProgressBar.Stop()
                                    Catch
                                    End Try
                                    oProgressBar = Nothing
                                End If
                                oForm.Freeze(False)
                            End Try

                        ' "OK" and "2" both close the form, and the unload event then releases it.
                        Case "OK"
                            sFuncName = "OK PRESSED"

                            oForm.Close()
                        Case "2"
                            sFuncName = "Cancel PRESSED"
                            oForm.Close()
                        Case "Print"
                            Dim s As String
                            s = ""

                            ' Column 1 of each selected row is collected, or of every row when
                            ' nothing is selected. Each value is followed by "|", so "a" and "b"
                            ' give "a|b|".
                            If oGrid.Rows.SelectedRows.Count = 0 Then
                                For i = 0 To oDataTable.Rows.Count - 1
                                    Dim s1 As String
                                    s1 = oDataTable.GetValue(1, i).Trim(" ")
                                    s &= s1
                                    s &= "|"
                                Next
                            Else
                                For i = 0 To oGrid.Rows.Count - 1
                                    If oGrid.Rows.IsSelected(i) Then
                                        Dim s1 As String
                                        s1 = oDataTable.GetValue(1, i).Trim(" ")
                                        s &= s1
                                        s &= "|"
                                    End If
                                Next
                            End If

                            ' ThreadTask runs on a background thread, so printing does not block
                            ' the UI, and the thread does not keep the process alive on exit.
                            trd = New Threading.Thread(AddressOf ThreadTask)
                            trd.IsBackground = True
                            trd.Start(s)

                        Case "Email"
                            Dim s As String
                            s = ""

                            ' The same selection rule builds the "|"-terminated list, which is
                            ' passed to SendDocs on the UI thread.
                            If oGrid.Rows.SelectedRows.Count = 0 Then
                                For i = 0 To oDataTable.Rows.Count - 1
                                    Dim s1 As String
                                    s1 = oDataTable.GetValue(1, i).Trim(" ")
                                    s &= s1
                                    s &= "|"
                                Next
                            Else
                                For i = 0 To oGrid.Rows.Count - 1
                                    If oGrid.Rows.IsSelected(i) Then
                                        Dim s1 As String
                                        s1 = oDataTable.GetValue(1, i).Trim(" ")
                                        s &= s1
                                        s &= "|"
                                    End If
                                Next
                            End If

                            SendDocs(s)

                        Case "Specpdf"
                            Dim sDocList As New List(Of String)
                            ' The same selection rule applies, but the values go into a list for
                            ' JoinDocs instead of a joined string.
                            If oGrid.Rows.SelectedRows.Count = 0 Then
                                For i As Long = 0 To oDataTable.Rows.Count - 1
                                    Dim sDocNum As String = oDataTable.GetValue(1, CInt(i)).Trim(" ")
                                    sDocList.Add(sDocNum)
                                Next
                            Else
                                For i As Long = 0 To oGrid.Rows.Count() - 1
                                    If oGrid.Rows.IsSelected(CInt(i)) Then
                                        Dim sDocNum As String = oDataTable.GetValue(1, CInt(i)).Trim(" ")
                                        sDocList.Add(sDocNum)
                                    End If
                                Next
                            End If

                            JoinDocs(sDocList)

                        Case "Export"
                            ExportReport()
                        Case "chkseq"
                            Dim lst As New List(Of String)
                            ' Column 3 of every row is collected, ignoring any selection, and
                            ' passed to the SeqForm constructor. The new object is not kept after
                            ' the constructor returns.
                            For i As Long = 0 To oDataTable.Rows.Count - 1
                                Dim sDocNum As String = oDataTable.GetValue(3, CInt(i)).Trim(" ")
                                lst.Add(sDocNum)
                            Next
                            Dim dialog As New SeqForm(oAppSBO, oLng, lst)
                    End Select

                Case Else
            End Select
        Catch ex As Exception
            ' Any error not caught by an inner block is shown in the status bar and logged with
            ' the last step name.
            oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Call LogInfo("Error in sub RepForm::App_ItemEvent: " & CStr(sFuncName) & " : " & ex.Message)

        End Try
    End Sub

End Class
End Namespace
