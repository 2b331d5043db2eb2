' Handles SAP Business One UI item events for the form with UID "DocsRep", a report that lists
' records from the tables whose rows the user checks in a type grid, and acts only after SAP has
' processed each event. A double-click on a column header stores a sort column and re-runs the
' report by clicking Perform. A double-click on a document-number cell opens that record's own
' form through a menu and searches for the number. Perform reads the date, user and status
' filters, then either builds one UNION ALL query over several tables or fills the grid for a
' single table, and finally updates the count caption. The class fields oForm, oGrid, oGridTypes,
' oDTDocTypes, oDataTable and m_sSortBy are shared with the class's other members, and OK copies
' the filter choices into oConfigTable.
Imports System.Globalization
Imports SAPbouiCOM

Namespace sydalin
Partial Friend Class RepForm

    ''' <summary>
    ''' Attached to the application-wide ItemEvent, so it is called for every form in the client and
    ''' must filter down to its own form before doing any work. BubbleEvent is ByRef, so setting it
    ''' writes back to SAP's event dispatcher.
    ''' </summary>
    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent

        ' Used only by the branch for form type "229", where the first cell of item "7" is
        ' clicked.
        Dim oMatrix As SAPbouiCOM.Matrix

        ' Declared at method scope rather than inside the Perform case, so the outer Catch at the
        ' end can still reach the progress bar and stop it when any step fails.
        Dim progress As SAPbouiCOM.ProgressBar
        ' Each branch sets sProc to the name of the step it has reached. Both Catch blocks log it,
        ' so a log line shows how far the handler got before the exception.
        Dim sProc As String = ""

        Try

            ' Events with a negative FormType are dropped before any other test.
            If pVal.FormType < 0 Then Exit Sub

            ' Only after-action events go on, so item state such as CheckBox.Checked or
            ' ComboBox.Selected already holds the user's new choice when it is read below.
            If pVal.Before_Action = True Then
                Exit Sub
            End If

            ' Only the report form continues. Every other form's events leave here without any
            ' change.
            If FormUID <> "DocsRep" Then
                Exit Sub
            End If

            ' FORM_LOAD, FORM_ACTIVATE and MATRIX_COLLAPSE_PRESSED have empty cases and do
            ' nothing. MATRIX_LINK_PRESSED leaves the sub at once.
            Select Case pVal.EventType

                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD

                Case SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE

                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    Exit Sub

                Case SAPbouiCOM.BoEventTypes.et_MATRIX_COLLAPSE_PRESSED

                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    ResizeForm()

                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If pVal.ItemUID = "doc_grid" Then

                        ' Row -1 is the column-header row of the grid. A header double-click
                        ' chooses a sort column. It does not open a document.
                        If pVal.Row = -1 Then
                            BubbleEvent = False
                            sProc = "SortByColumn"
                            ' The column UID goes through oLng.GetWord, and the result is compared
                            ' with field names. Double-clicks on these four columns are ignored,
                            ' so they never become a sort key.
                            If oLng.GetWord(pVal.ColUID) = "SlpName" Or oLng.GetWord(pVal.ColUID) = "shiptype" _
                            Or oLng.GetWord(pVal.ColUID) = "Row" Or oLng.GetWord(pVal.ColUID) = "remarks" Then
                                Exit Sub
                            End If
                            ' m_sSortBy is a class field read outside this method. The click on
                            ' Perform runs the Perform case of this same handler as a new event.
                            ' The multi-table branch of Perform clears m_sSortBy again before it
                            ' runs the union query.
                            m_sSortBy = oLng.GetWord(pVal.ColUID)
                            Dim oItem As SAPbouiCOM.Item = oForm.Items.Item("Perform")
                            oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Exit Sub
                        End If

                        ' Builds the same "|"-joined list of checked DocType texts as the Perform
                        ' case. For example, one checked row "X" gives "X" with a count of 1, and
                        ' two checked rows give "X|Y" with a count of 2.
                        Dim ocols As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
                        Dim iSelectedRows As Long = 0
                        Dim sDocType As String = ""
                        For iRow As Long = 0 To oGridTypes.Rows.Count - 1
                            If oDTDocTypes.GetValue("Check", iRow) = "Y" Then
                                If iSelectedRows > 0 Then
                                    sDocType &= "|"
                                End If
                                sDocType = sDocType + oDTDocTypes.GetValue("DocType", iRow)
                                iSelectedRows += 1
                            End If
                        Next
                        Dim sSelectedDocType As String = ""
                        ' A type is taken from the checkbox grid only when exactly one row is
                        ' checked. With several checked, it is read per row below. With none
                        ' checked, it stays "".
                        If iSelectedRows = 1 Then
                            sSelectedDocType = sDocType
                        End If

                        Try
                            If pVal.Row > -1 Then
                                sProc = "OpenDocument"
                                ' Only a double-click in the DocNum column, matched by its
                                ' localized UID from oLng, opens a document. Double-clicks in
                                ' other cells do nothing.
                                If pVal.ColUID = oLng("DocNum", "DocNum") Then
                                    Dim sDocNum As String = oGrid.DataTable.GetValue(pVal.ColUID, pVal.Row)
                                    If iSelectedRows > 1 Then
                                        ' With several types checked, the grid holds the union
                                        ' result. Its column index 3 is DocType, the fourth name
                                        ' in aColumns of the Perform case, so each row names its
                                        ' own type.
                                        sSelectedDocType = oGrid.DataTable.GetValue(3, pVal.Row)
                                    End If
                                    ' oConfig.DocTypeToMenu turns the type into a menu UID.
                                    ' Activating that menu opens the target form, which then
                                    ' becomes the active form that is read next.
                                    Dim oMenuItem As SAPbouiCOM.MenuItem = oAppSBO.Menus.Item(oConfig.DocTypeToMenu(sSelectedDocType))

                                    oMenuItem.Activate()

                                    Dim oForm As SAPbouiCOM.Form
                                    oForm = oAppSBO.Forms.ActiveForm

                                    ' If the report is still the active form, no other form
                                    ' opened, so nothing is searched.
                                    If oForm.TypeEx = "DocsRep" Then
                                        Exit Sub
                                    End If

                                    ' Form type "385" is driven through the keyboard. Two TAB key
                                    ' presses are sent first, and the active form is read again
                                    ' afterwards, so oJEForm is whichever form is active after the
                                    ' keys. The number then goes into its item "6", and item "1"
                                    ' is clicked.
                                    If oForm.TypeEx = "385" Then
                                        Dim oItem As SAPbouiCOM.Item

                                        oItem = oForm.Items.Item("18")
                                        oAppSBO.SendKeys("{TAB}")
                                        oAppSBO.SendKeys("{TAB}")

                                        Dim oJEForm As SAPbouiCOM.Form
                                        oJEForm = oAppSBO.Forms.ActiveForm
                                        oItem = oJEForm.Items.Item("6")
                                        Dim oEdit As SAPbouiCOM.EditText = oItem.Specific
                                        oEdit.Value = sDocNum

                                        Dim oSearchBtn As SAPbouiCOM.Button

                                        oItem = oJEForm.Items.Item("1")
                                        oSearchBtn = oItem.Specific

                                        oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    ElseIf oForm.TypeEx = "229" Then
                                        Dim oItem As SAPbouiCOM.Item

                                        Dim oTSForm As SAPbouiCOM.Form
                                        oTSForm = oAppSBO.Forms.ActiveForm
                                        oItem = oTSForm.Items.Item("11")
                                        Dim oEdit As SAPbouiCOM.EditText = oItem.Specific
                                        oEdit.Value = sDocNum
                                        oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                                        oAppSBO.SendKeys("{TAB}")
                                        oItem = oTSForm.Items.Item("7")
                                        oMatrix = oItem.Specific
                                        oMatrix.Columns.Item(0).Cells.Item(1).Click()
                                        oMatrix.Columns.Item(0).Cells.Item(1).Click()
                                        oMatrix.Columns.Item(0).Cells.Item(1).Click()
                                    Else
                                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                        Dim oItem As SAPbouiCOM.Item

                                        oItem = oForm.Items.Item(oConfig.DocTypeToTextBoxId(sSelectedDocType))
                                        Dim oEdit As SAPbouiCOM.EditText = oItem.Specific
                                        oEdit.Value = sDocNum

                                        Dim oSearchBtn As SAPbouiCOM.Button

                                        oItem = oForm.Items.Item(oConfig.DocTypeToButtonId(sSelectedDocType))
                                        oSearchBtn = oItem.Specific

                                        oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    End If

                                End If
                            End If
                        Catch ex As Exception
                            ' The inner Catch reports and logs the failure to open a document. The
                            ' double-click case then ends normally and does not reach the outer
                            ' Catch.
                            oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            LogInfo("Error in sub RepForm::App_ItemEvent: " & sProc & " : " & ex.Message)
                        End Try
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD
                    sProc = "RepForm FORM_UNLOAD"

                    ' On unload, the form reference is passed to KillObject. This is the only
                    ' event that does so.
                    KillObject(oForm)

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    sProc = "RepForm et_CLICK"
                    Try
                        ' Reading tmpEdt first means a missing item throws here, and the empty
                        ' Catch below swallows it. The ItemUID Select that follows still runs in
                        ' every case.
                        Dim oEdit As SAPbouiCOM.EditText = oForm.Items.Item("tmpEdt").Specific
                        ' Because the handler runs after the click, Checked is already the new
                        ' state. Checking chUsr disables the user combo, and Perform then leaves
                        ' sSelUsr as "". Focus is moved to tmpEdt first, because SAP does not
                        ' allow disabling the item that has focus.
                        If pVal.ItemUID = "chUsr" Then
                            Dim oCheck As SAPbouiCOM.CheckBox = oForm.Items.Item("chUsr").Specific
                            oForm.ActiveItem = "tmpEdt"
                            oForm.Items.Item("cmbUsr").Enabled = Not oCheck.Checked
                        End If
                        ' Check2 toggles the number range fields Text3 and Text4. Check1 toggles
                        ' the date fields Text1 and Text2, which Perform parses only while they
                        ' are enabled. In both cases, checked means disabled.
                        If pVal.ItemUID = "Check2" Then
                            Dim oCheck As SAPbouiCOM.CheckBox = oForm.Items.Item("Check2").Specific
                            oForm.ActiveItem = "tmpEdt"
                            oForm.Items.Item("Text3").Enabled = Not oCheck.Checked
                            oForm.Items.Item("Text4").Enabled = Not oCheck.Checked
                        End If
                        If pVal.ItemUID = "Check1" Then
                            Dim oCheck As SAPbouiCOM.CheckBox = oForm.Items.Item("Check1").Specific
                            oForm.ActiveItem = "tmpEdt"
                            oForm.Items.Item("Text1").Enabled = Not oCheck.Checked
                            oForm.Items.Item("Text2").Enabled = Not oCheck.Checked
                        End If
                    Catch ex As Exception

                    End Try
                    ' This second Select runs for every click on the form, including the checkbox
                    ' clicks handled above. Those checkboxes match no case here.
                    Select Case pVal.ItemUID
                        ' A change in the type grid clears the stored sort column, rebuilds the
                        ' cmbStatus choices and enables or disables cmbStatus. With several types
                        ' checked, the whole "|"-joined string is what goes to DocTypeToTableName.
                        Case "gridTypes"
                            m_sSortBy = ""
                            Dim iSelectedRows As Long = 0

                            Dim sDocType As String = ""
                            For iRow As Long = 0 To oGridTypes.Rows.Count - 1
                                If oDTDocTypes.GetValue("Check", iRow) = "Y" Then
                                    If iSelectedRows > 0 Then
                                        sDocType &= "|"
                                    End If
                                    sDocType = sDocType + oDTDocTypes.GetValue("DocType", iRow)
                                    iSelectedRows += 1
                                End If
                            Next

                            sDocType = oConfig.DocTypeToTableName(sDocType)

                            Dim oItem As SAPbouiCOM.Item
                            Dim oCombo1 As SAPbouiCOM.ComboBox
                            Dim bCombo1 As Boolean
                            bCombo1 = False

                            oItem = Nothing
                            ' Looks for cmbStatus by scanning the form's items. After Exit For,
                            ' oItem still points at the match. If there is no match, the sub
                            ' exits, so the code below can rely on oItem being the combo item.
                            For Each oItem In oForm.Items
                                If oItem.UniqueID = "cmbStatus" Then
                                    bCombo1 = True
                                    Exit For
                                End If
                            Next

                            If bCombo1 = True Then
                                oCombo1 = oItem.Specific
                            Else
                                Exit Sub
                            End If

                            ' Removes the first entry by index until none are left. This empties
                            ' the list whatever its length, including zero.
                            Do While oCombo1.ValidValues.Count > 0
                                oCombo1.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
                            Loop

                            ' In the UI API, ValidValues.Add takes the value first and the
                            ' description second. So the translated word is the value and "0", "1"
                            ' and "2" are the descriptions, which Perform maps to "0", "O" and
                            ' "C". OSCL gets its list from FillStatusCombo instead.
                            If sDocType = "OSCL" Then
                                FillStatusCombo(oCombo1)
                            Else
                                oCombo1.ValidValues.Add(oLng("all", "All"), "0")
                                oCombo1.ValidValues.Add(oLng("open", "Open"), "1")
                                oCombo1.ValidValues.Add(oLng("closed", "Closed"), "2")
                            End If

                            Dim oItemEdt As SAPbouiCOM.Item = oForm.Items.Item("tmpEdt")

                            ' For the listed table names the status combo stays enabled. For any
                            ' other name, including a joined multi-type string that matches none
                            ' of them, focus moves to tmpEdt and the combo is disabled. Perform
                            ' then sends status "0".
                            If sDocType = "OINV" Or sDocType = "ODLN" Or sDocType = "ORDR" _
                            Or sDocType = "ORIN" Or sDocType = "ORDN" Or sDocType = "OQUT" Or sDocType = "OPDN" Or sDocType = "ORPC" Or sDocType = "OPOR" _
                            Or sDocType = "OSCL" Or sDocType = "OPCH" Or sDocType = "ORPD" Or sDocType = "OCLG" Then
                                oCombo1.Select(oLng("all", "All"), SAPbouiCOM.BoSearchKey.psk_ByDescription)
                                oItem.Enabled = True
                            Else
                                oCombo1.Select(oLng("all", "All"), SAPbouiCOM.BoSearchKey.psk_ByDescription)
                                oItemEdt.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oItem.Enabled = False
                            End If
                            Exit Sub

                        Case "Delete"
                            ' Declaring the bound as -1 gives an empty array whose UBound is -1.
                            ' With no grid row selected, the removal loop below therefore runs
                            ' zero times.
                            Dim aSelectedRows(-1) As Integer
                            Dim selrows As Integer
                            ' Indexes are collected in ascending order. This order is what lets
                            ' the removal loop go backwards safely.
                            For selrows = 0 To oGrid.Rows.Count - 1
                                If oGrid.Rows.IsSelected(selrows) Then
                                    ReDim Preserve aSelectedRows(UBound(aSelectedRows) + 1)
                                    aSelectedRows(UBound(aSelectedRows)) = selrows
                                End If
                            Next selrows

                            ' Removed from the last selected row back, so the indexes still to
                            ' remove do not move.
                            For selrows = UBound(aSelectedRows) To 0 Step -1
                                oDataTable.Rows.Remove(aSelectedRows(selrows))
                            Next

                            Exit Sub

                        Case "Perform"
                            sProc = "Perform PRESSED"

                            ' The bar is created with a maximum of 50 and starts at 0. Every way
                            ' out of Perform stops it: the no-selection exit, the query-failure
                            ' Catch, the normal end and the outer Catch.
                            progress = oAppSBO.StatusBar.CreateProgressBar("Loading Data", 50, True)
                            progress.Value = 0

                            ' Re-reads the form from the application by its UID when the field is
                            ' empty. Everything below uses oForm.
                            If oForm Is Nothing Then
                                oForm = oAppSBO.Forms.Item("DocsRep")
                            End If

                            ' The form stays frozen until a matching Freeze(False). Each exit path
                            ' below calls it, and so does the outer Catch, so a new early exit
                            ' must do the same or the form stays frozen.
                            oForm.Freeze(True)

                            Dim iSelectedRows As Integer = 0
                            Dim sSpecificTable As String = ""
                            Dim sSpecificTableName As String = ""

                            ' Two lists are built in step. sSpecificTableName holds the DocType
                            ' texts and sSpecificTable holds the table names from DocTypeToTableName.
                            ' For example, two checked rows give "A|B" and "OINV|OPCH". The union
                            ' loop indexes both arrays with one counter, so they must keep the
                            ' same order and count.
                            For iRow As Integer = 0 To oGridTypes.Rows.Count - 1
                                If oDTDocTypes.GetValue("Check", iRow) = "Y" Then
                                    If iSelectedRows > 0 Then
                                        sSpecificTableName &= "|"
                                        sSpecificTable &= "|"
                                    End If
                                    sSpecificTableName = sSpecificTableName + oDTDocTypes.GetValue("DocType", iRow)
                                    sSpecificTable = sSpecificTable + oConfig.DocTypeToTableName(oDTDocTypes.GetValue("DocType", iRow))
                                    iSelectedRows += 1
                                End If
                            Next

                            ' With no type checked, nothing is queried and the grid keeps whatever
                            ' it showed before. Only the bar and the freeze are undone.
                            If iSelectedRows = 0 Then
                                sProc = "Table not selected"
                                BubbleEvent = False
                                progress.Stop()
                                progress = Nothing
                                oForm.Freeze(False)
                                Exit Sub
                            End If

                            Dim oItem As SAPbouiCOM.Item
                            Dim sFromDate, sToDate As DateTime
                            Dim sStartPoint, sEndPoint As String

                            Dim oEdit As SAPbouiCOM.EditText

                            ' A date is parsed only from an enabled field, using exactly
                            ' sDateFormat and the current culture. Both a disabled field and a
                            ' failed parse leave the value at DateTime.MinValue.
                            oItem = oForm.Items.Item("Text1")
                            oEdit = oItem.Specific
                            If oItem.Enabled = True Then
                                DateTime.TryParseExact(oEdit.String, sDateFormat, CultureInfo.CurrentCulture, DateTimeStyles.None, sFromDate)
                            End If

                            oItem = oForm.Items.Item("Text2")
                            oEdit = oItem.Specific
                            If oItem.Enabled = True Then
                                DateTime.TryParseExact(oEdit.String, sDateFormat, CultureInfo.CurrentCulture, DateTimeStyles.None, sToDate)
                            End If

                            oEdit = oForm.Items.Item("Text3").Specific
                            sStartPoint = oEdit.String
                            oEdit = oForm.Items.Item("Text4").Specific
                            sEndPoint = oEdit.String

                            ' sSelUsr has three states that are passed to the builders: "" when
                            ' cmbUsr is disabled, "0" when it is enabled with nothing selected,
                            ' and otherwise the selected entry's description.
                            Dim sUsr As String = ""
                            oItem = oForm.Items.Item("cmbUsr")
                            Dim sSelUsr As String = ""
                            If oItem.Enabled = True Then
                                Dim oCombo As SAPbouiCOM.ComboBox = oItem.Specific
                                Dim vv As ValidValue = oCombo.Selected
                                If vv Is Nothing Then
                                    sSelUsr = "0"
                                Else
                                    sSelUsr = vv.Description
                                End If
                            End If

                            oItem = oForm.Items.Item("cmbStatus")
                            Dim sStatus As String = "0"
                            ' Status rules: a disabled combo leaves sStatus as "0" (All), no selection
                            ' gives "0", "1" becomes "O" and "2" becomes "C". Any other
                            ' description, such as those from FillStatusCombo, passes through
                            ' unchanged. Only OSCL, OCLG and the ship-code group receive this
                            ' value; every other table is passed "0".
                            If oItem.Enabled = True Then
                                Dim oCombo As SAPbouiCOM.ComboBox = oItem.Specific
                                Dim vv As ValidValue = oCombo.Selected
                                If vv Is Nothing Then
                                    sStatus = "0"
                                Else
                                    sStatus = vv.Description
                                End If
                                If sStatus = "1" Then
                                    sStatus = "O"
                                ElseIf sStatus = "2" Then
                                    sStatus = "C"
                                End If
                            End If

                            Dim oCheck As SAPbouiCOM.CheckBox
                            oCheck = oForm.Items.Item("Check2").Specific

                            Dim bWithNum As Boolean = oCheck.Checked

                            oCheck = oForm.Items.Item("Check1").Specific

                            Dim bWithDate As Boolean = oCheck.Checked

                            Dim oQueryString As String = ""

                            ' Both flags start at "N". They become "Y" only when a checked type's
                            ' DocType text equals one of the fixed labels tested below, and they
                            ' feed the IsICT and isIns conditions and the label choice.
                            Dim sARPayment As String = "N"
                            Dim sIsInSeries As String = "N"

                            If iSelectedRows > 1 Then ' Build union query for all selected tables
                                sProc = "selected 2 or more Tables"
                                ' Both arrays come from the same "|"-joined strings, so aTables(i)
                                ' and aTablesName(i) describe the same checked row. iCountTable
                                ' walks aTablesName in step with the For Each over aTables.
                                Dim aTables() As String = Split(sSpecificTable, "|")
                                Dim aTablesName() As String = Split(sSpecificTableName, "|")

                                Dim iTable As Long = 0
                                Dim iCountTable As Integer = 0
                                Dim UnionQuery As String = ""
                                For Each Table As String In aTables

                                    ' UNION ALL needs every part to return the same number of
                                    ' columns in the same order. The grid is built from the four
                                    ' names in aColumns, so each BuildUnionSelect part must line up with
                                    ' DocNum, Comments, DocDate and DocType.
                                    If iTable > 0 Then
                                        UnionQuery &= " UNION ALL "
                                    End If
                                    ' The label tests for OINV and OPCH run before that table's
                                    ' part is built in the same pass, so the flags they set
                                    ' already apply to this part's filter and label.
                                    If Table = "OINV" Then
                                        If aTablesName(iCountTable) = "חשבוניות מס קבלה" Then
                                            sARPayment = "Y"
                                        ElseIf aTablesName(iCountTable) = "חשבוניות שריון" Then
                                            sIsInSeries = "Y"
                                        End If
                                    End If
                                    If Table = "OPCH" Then
                                        If aTablesName(iCountTable) = "חשבונית שריון רכש" Then
                                            sIsInSeries = "Y"
                                        End If
                                    End If
                                    iCountTable += 1

                                    ' Each branch asks BuildAddQueryString for a filter on a
                                    ' number column and a date column. It then passes three source
                                    ' columns, in the order number, text, date, to
                                    ' BuildUnionSelect, with an empty label and status "0". OCRD
                                    ' alone qualifies its filter columns with the table name.
                                    If Table = "OCRD" Then
                                        oQueryString = BuildAddQueryString(Table & ".DocEntry", Table & ".CreateDate")

                                        Dim aCrdCols() As String = {"DocEntry", "CardName", "CreateDate"}
                                        UnionQuery &= BuildUnionSelect("OCRD", aCrdCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "OCTR" Then
                                        oQueryString = BuildAddQueryString("ContractID", "StartDate")

                                        Dim aCtrCols() As String = {"ContractID", "CstmrName", "StartDate"}
                                        UnionQuery &= BuildUnionSelect("OCTR", aCtrCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "OACT" Then
                                        oQueryString = BuildAddQueryString("FormatCode", "CreateDate")

                                        Dim aActCols() As String = {"FormatCode", "AcctName", "CreateDate"}
                                        UnionQuery &= BuildUnionSelect("OACT", aActCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "OBNK" Then
                                        oQueryString = BuildAddQueryString("AcctCode", "DueDate")

                                        Dim aBnkCols() As String = {"AcctCode", "Memo", "DueDate"}
                                        UnionQuery &= BuildUnionSelect("OBNK", aBnkCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "OITM" Then
                                        oQueryString = BuildAddQueryString("DocEntry", "UpdateDate")

                                        Dim aItmCols() As String = {"DocEntry", "ItemName", "UpdateDate"}
                                        UnionQuery &= BuildUnionSelect("OITM", aItmCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "OSCL" Then
                                        oQueryString = BuildAddQueryString("callID", "createDate")

                                        Dim aSclCols() As String = {"callID", "descrption", "createDate"}
                                        UnionQuery &= BuildUnionSelect("OSCL", aSclCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "OCLG" Then
                                        oQueryString = BuildAddQueryString("ClgCode", "CntctDate")

                                        Dim aActCols() As String = {"ClgCode", "Notes", "CntctDate"}
                                        UnionQuery &= BuildUnionSelect("OCLG", aActCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "ODPS" Then
                                        oQueryString = BuildAddQueryString("DeposNum", "DeposDate")

                                        Dim aDpsCols() As String = {"DeposNum", "Memo", "DeposDate"}
                                        UnionQuery &= BuildUnionSelect("ODPS", aDpsCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "OWTR" Then
                                        oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                        Dim aWTRCols() As String = {"DocNum", "Comments", "DocDate"}
                                        UnionQuery &= BuildUnionSelect("OWTR", aWTRCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "OIGN" Then
                                        oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                        Dim aIGNCols() As String = {"DocNum", "Comments", "DocDate"}
                                        UnionQuery &= BuildUnionSelect("OIGN", aIGNCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "OIGE" Then
                                        oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                        Dim aIGECols() As String = {"DocNum", "Comments", "DocDate"}
                                        UnionQuery &= BuildUnionSelect("OIGE", aIGECols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "OJDT" Then
                                        ' For OJDT, the number column is not fixed. It comes from
                                        ' oConfig.TableNameToItemName and is used both in the
                                        ' filter and as the first selected column.
                                        oQueryString = BuildAddQueryString(oConfig.TableNameToItemName(Table), "createDate")

                                        Dim aJDTCols() As String = {oConfig.TableNameToItemName(Table), "Memo", "createDate"}
                                        UnionQuery &= BuildUnionSelect("OJDT", aJDTCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "OIPF" Then
                                        oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                        Dim aIPFCols() As String = {"DocNum", "Descr", "DocDate"}
                                        UnionQuery &= BuildUnionSelect("OIPF", aIPFCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "ORCT" Then
                                        oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                        Dim aRCTCols() As String = {"DocNum", "CardName", "DocDate"}
                                        UnionQuery &= BuildUnionSelect("ORCT", aRCTCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "OHEM" Then
                                        oQueryString = BuildAddQueryString("empID", "startDate")

                                        Dim aHemCols() As String = {"empID", "lastName", "startDate"}
                                        UnionQuery &= BuildUnionSelect("OHEM", aHemCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "OWOR" Then
                                        oQueryString = BuildAddQueryString("DocNum", "DueDate")

                                        Dim aWorCols() As String = {"DocNum", "JrnlMemo", "CreateDate"}
                                        UnionQuery &= BuildUnionSelect("OWOR", aWorCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "OOPR" Then
                                        oQueryString = BuildAddQueryString("OpprId", "OpenDate")

                                        Dim aOrpCols() As String = {"OpprId", "Memo", "OpenDate"}
                                        UnionQuery &= BuildUnionSelect("OOPR", aOrpCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "OBTD" Then
                                        oQueryString = BuildAddQueryString("BatchNum", "DateID")

                                        Dim aBtdCols() As String = {"BatchNum", "MemoID", "DateID"}
                                        UnionQuery &= BuildUnionSelect("OBTD", aBtdCols, oQueryString, "", sSelUsr, "0")
                                    ElseIf Table = "OPKL" Then
                                        oQueryString = BuildAddQueryString("AbsEntry", "PickDate")

                                        Dim aBtdCols() As String = {"AbsEntry", "Remarks", "PickDate"}
                                        UnionQuery &= BuildUnionSelect("OPKL", aBtdCols, oQueryString, "", sSelUsr, "0")

                                        ' Sales Tables
                                    ElseIf Table = "OINV" Or Table = "ODLN" Or Table = "ORDR" Or Table = "ORIN" _
                                                              Or Table = "ORDN" Or Table = "OQUT" Or Table = "OPDN" Then
                                        sProc = "Selected table OINV Or ODLN Or ORDR Or ORIN Or ORDN Or OQUT Or OPDN"
                                        Dim oCheck3 As SAPbouiCOM.CheckBox
                                        oCheck3 = oForm.Items.Item("check3").Specific

                                        oQueryString = BuildAddQueryString("DocNum", "DocDate")
                                        sProc = "After Build Add Query String"
                                        Dim sTblIsIn As String = ""
                                        ' The OINV label starts as a fixed text. sARPayment wins
                                        ' over sIsInSeries when choosing a replacement label.
                                        If Table = "OINV" Then
                                            sTblIsIn = "חשבוניות מס"
                                            If sARPayment = "Y" Then
                                                sTblIsIn = "חשבוניות מס קבלה"
                                            ElseIf sIsInSeries = "Y" Then
                                                sTblIsIn = "חשבוניות שריון"
                                            End If
                                            ' " AND" is added only after an existing filter, so an
                                            ' empty filter does not start with AND. For example,
                                            ' with no filter, sARPayment "Y" and bSQL true, the
                                            ' string becomes  "IsICT" = N'Y' AND isIns = N'N'.
                                            If oQueryString <> "" Then
                                                oQueryString &= " AND"
                                            End If
                                            If bSQL Then
                                                oQueryString &= " ""IsICT"" = N'" & sARPayment & "' AND isIns = N'" & sIsInSeries & "'"
                                            Else
                                                oQueryString &= " ""IsICT"" = N'" & sARPayment & "' AND ""isIns"" = N'" & sIsInSeries & "'"
                                            End If
                                        End If

                                        Dim aActCols() As String = {"DocNum", "Comments", "DocDate"}
                                        UnionQuery &= BuildUnionSelect(Table, aActCols, oQueryString, sTblIsIn, sSelUsr, "0")
                                        sProc = "After Build Add Query String : " & UnionQuery
                                    Else
                                        ' Any table name not matched above lands here, filtered on
                                        ' Table.DocNum and Table.DocDate with the table prefix.
                                        ' OPCH adds an IsIns condition and its own label, and the
                                        ' condition's identifier is written the same way whatever
                                        ' bSQL is.
                                        oQueryString = BuildAddQueryString(Table & ".DocNum", Table & ".DocDate")
                                        Dim sTblIsIn As String = ""
                                        If Table = "OPCH" Then
                                            sTblIsIn = "תעודת רכש"
                                            If sIsInSeries = "Y" Then
                                                sTblIsIn = "חשבונית שריון רכש"
                                            End If
                                            If oQueryString <> "" Then
                                                oQueryString &= " AND"
                                            End If
                                            oQueryString &= " IsIns = N'" & sIsInSeries & "'"
                                        End If

                                        Dim aDocCols() As String = {"DocNum", "Comments", "DocDate"}
                                        UnionQuery &= BuildUnionSelect(Table, aDocCols, oQueryString, sTblIsIn, sSelUsr, "0")

                                    End If

                                    ' iTable counts the parts already added. It is 0 only for the
                                    ' first table, so exactly one " UNION ALL " goes between each
                                    ' pair of parts.
                                    iTable += 1
                                Next

                                Dim aColumns() As String = {"DocNum", "Comments", "DocDate", "DocType"}
                                ' Builds the grid's four-column layout before the query runs. The
                                ' same call is repeated in the Catch so that the fallback path has
                                ' the layout too.
                                BuildColumns("", aColumns, True)
                                sProc = "After Build Columns"
                                oDataTable.Rows.Clear()
                                m_sSortBy = ""
                                Try
                                    oDataTable.ExecuteQuery(UnionQuery)
                                Catch ex As Exception
                                    sProc = "After execute query with error"
                                    BuildColumns("", aColumns, True)
                                    Dim SqlConn As SqlClient.SqlConnection = Nothing
                                    Dim SqlCmd As SqlClient.SqlCommand = Nothing
                                    Dim rs As SqlClient.SqlDataReader = Nothing
                                    Try
                                        'Get connection strings
                                        SqlConn = New SqlClient.SqlConnection(SAPConnectionString)
                                        'Open the connection
                                        SqlConn.Open()
                                        'Begin to build your dynamic SQL statement
                                        SqlCmd = New SqlClient.SqlCommand(UnionQuery, SqlConn)
                                        'Your data reader will be built here
                                        rs = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)

                                        Dim iRow As Integer = 0
                                        iSelectedRows = 0
                                        oForm.Freeze(True)
                                        oDataTable.Rows.Clear()
                                        'Read data while rs is not nothing and contain data

                                        While rs.Read()
                                            sProc = "Read entry"
                                            Dim sTxtValue As String

                                            oDataTable.Rows.Add()
                                            For Each colname As String In aColumns
                                                ' Reader columns are found by the translated caption
                                                ' oLng(colname, colname), so the SQL must alias its
                                                ' columns with those same captions or GetOrdinal
                                                ' throws. A NULL becomes "".
                                                If rs.IsDBNull(rs.GetOrdinal(oLng(colname, colname))) Then
                                                    sTxtValue = String.Empty
                                                Else
                                                    sTxtValue = rs(oLng(colname, colname))
                                                End If
                                                ' Any column whose name contains "Date" is parsed
                                                ' with DateTime.TryParse. An empty or unparsable
                                                ' text stores DateTime.MinValue. All other columns
                                                ' store the text unchanged.
                                                If InStr(colname, "Date") > 0 Then
                                                    Dim sDateValue As Date
                                                    DateTime.TryParse(sTxtValue, sDateValue)

                                                    oDataTable.Columns.Item(colname).Cells.Item(iRow).Value = sDateValue
                                                Else
                                                    oDataTable.Columns.Item(colname).Cells.Item(iRow).Value = sTxtValue
                                                End If
                                            Next

                                            ' Rows.Add appends a row at the end, so iRow always
                                            ' matches the index of the row just added.
                                            iRow += 1
                                        End While
                                        rs.Close()
                                        SqlConn.Close()
                                        oForm.Freeze(False)
                                    Catch ex2 As Exception
                                        If rs IsNot Nothing Then rs.Close()
                                        If SqlConn IsNot Nothing Then SqlConn.Close()
                                        oForm.Freeze(False)
                                        Try
                                            If Not IsNothing(progress) Then
                                                progress.Stop()
                                                progress = Nothing
                                            End If

                                        Catch
                                        End Try

                                        LogInfo("Error in sub RepForm::App_ItemEvent: " & ex2.Message & " : " & UnionQuery & " : " & sProc)

                                        oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                        Exit Sub
                                    End Try
                                End Try
                                oGrid.AutoResizeColumns()
                            Else ' One table selected - build query for specific table

                                ' Single-table path. sSpecificTable and sSpecificTableName hold
                                ' exactly one name each, so the label checks compare whole
                                ' strings. Each branch sends FillTable a wider column list than
                                ' the union does.
                                sProc = sSpecificTable & " Selected"
                                If sSpecificTable = "OINV" Then
                                    If sSpecificTableName = "חשבוניות מס קבלה" Then
                                        sARPayment = "Y"
                                    ElseIf sSpecificTableName = "חשבוניות שריון" Then
                                        sIsInSeries = "Y"
                                    End If
                                End If
                                If sSpecificTable = "OPCH" Then
                                    If sSpecificTableName = "חשבונית שריון רכש" Then
                                        sIsInSeries = "Y"
                                    End If
                                End If
                                If sSpecificTable = "OSCL" Then
                                    oQueryString = BuildAddQueryString("callID", "createDate")
                                    Dim aSclCols() As String = {"callID", "subject", "customer", "custmrName", "descrption", "createDate"}
                                    ' OSCL and OCLG are the only FillTable calls given sStatus.
                                    ' All other tables get "0", so their status filter is ignored
                                    ' even when the combo is enabled.
                                    FillTable("OSCL", aSclCols, oQueryString, sSelUsr, sStatus)
                                ElseIf sSpecificTable = "OCTR" Then
                                    oQueryString = BuildAddQueryString("ContractID", "StartDate")

                                    Dim aCtrCols() As String = {"ContractID", "CstmrCode", "CstmrName", "StartDate"}
                                    FillTable("OCTR", aCtrCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OWOR" Then
                                    oQueryString = BuildAddQueryString("DocNum", "DueDate")

                                    Dim aWorCols() As String = {"DocNum", "JrnlMemo", "CreateDate"}
                                    FillTable("OWOR", aWorCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OACT" Then
                                    oQueryString = BuildAddQueryString("FormatCode", "CreateDate")

                                    Dim aActCols() As String = {"FormatCode", "AcctName", "CreateDate"}
                                    FillTable("OACT", aActCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OBNK" Then
                                    oQueryString = BuildAddQueryString("AcctCode", "DueDate")

                                    Dim aActCols() As String = {"AcctCode", "Sequence", "AcctName", "Memo", "DueDate"}
                                    FillTable("OBNK", aActCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OCLG" Then
                                    oQueryString = BuildAddQueryString("ClgCode", "CntctDate")

                                    Dim aActCols() As String = {"ClgCode", "CardCode", "Notes", "CntctDate", "Recontact", "Closed", "CloseDate"}
                                    FillTable("OCLG", aActCols, oQueryString, sSelUsr, sStatus)
                                ElseIf sSpecificTable = "ODPS" Then
                                    oQueryString = BuildAddQueryString("DeposNum", "DeposDate")

                                    Dim aDpsCols() As String = {"DeposNum", "Memo", "DeposDate"}
                                    FillTable("ODPS", aDpsCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OWTR" Then
                                    oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                    Dim aDocCols() As String = {"DocNum", "Filler", "Comments", "DocDate"}
                                    FillTable("OWTR", aDocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OIGN" Then
                                    oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                    Dim aDocCols() As String = {"DocNum", "Comments", "DocDate"}
                                    FillTable("OIGN", aDocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OIGE" Then
                                    oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                    Dim aDocCols() As String = {"DocNum", "Comments", "DocDate"}
                                    FillTable("OIGE", aDocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "ORIN" Then
                                    oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                    Dim aDocCols() As String = {"DocNum", "CardCode", "CardName", "Comments", "Address", "DocDate"}
                                    FillTable("ORIN", aDocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OPDN" Then
                                    oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                    Dim aDocCols() As String = {"DocNum", "CardCode", "CardName", "Comments", "Address", "DocDate"}
                                    FillTable("OPDN", aDocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OCRD" Then
                                    oQueryString = BuildAddQueryString("DocEntry", "createDate")

                                    Dim aDocCols() As String = {"DocEntry", "CardName", "Address", "Phone1", "createDate"}
                                    FillTable("OCRD", aDocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OITM" Then
                                    oQueryString = BuildAddQueryString("DocEntry", "UpdateDate")

                                    Dim aDocCols() As String = {"DocEntry", "ItemName", "UpdateDate"}
                                    FillTable("OITM", aDocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OJDT" Then
                                    oQueryString = BuildAddQueryString(oConfig.TableNameToItemName(sSpecificTable), "createDate")

                                    Dim sdocCols() As String = {oConfig.TableNameToItemName(sSpecificTable), "Memo", "createDate"}
                                    FillTable("OJDT", sdocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "ORDN" Then
                                    oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                    Dim aDocCols() As String = {"DocNum", "CardCode", "Comments", "DocDate"}
                                    FillTable("ORDN", aDocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OIPF" Then
                                    oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                    Dim aDocCols() As String = {"DocNum", "CardCode", "SuppName", "Descr", "DocDate"}
                                    FillTable("OIPF", aDocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OHEM" Then
                                    oQueryString = BuildAddQueryString("empID", "startDate")

                                    Dim aDocCols() As String = {"empID", "lastName", "firstName", "jobTitle", "mobile", "startDate"}
                                    FillTable("OHEM", aDocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OOPR" Then
                                    oQueryString = BuildAddQueryString("OpprId", "OpenDate")

                                    Dim aOprCols() As String = {"OpprId", "CardCode", "CardName", "Memo", "OpenDate"}
                                    FillTable("OOPR", aOprCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OPQT" Then
                                    oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                    Dim aDocCols() As String = {"DocNum", "CardCode", "CardName", "Comments", "DocDate"}
                                    FillTable("OPQT", aDocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OVPM" Then
                                    oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                    Dim aDocCols() As String = {"DocNum", "CardCode", "CardName", "Comments", "DocDate"}
                                    FillTable("OVPM", aDocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OPKL" Then
                                    oQueryString = BuildAddQueryString("AbsEntry", "PickDate")

                                    Dim aPklCols() As String = {"AbsEntry", "Remarks", "PickDate"}
                                    FillTable("OPKL", aPklCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OBTD" Then
                                    oQueryString = BuildAddQueryString("BatchNum", "DateID")

                                    Dim aObtCols() As String = {"BatchNum", "MemoID", "DateID"}
                                    FillTable("OBTD", aObtCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "ORPC" Then
                                    oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                    Dim aDocCols() As String = {"DocNum", "CardCode", "CardName", "Comments", "DocDate"}
                                    FillTable("ORPC", aDocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "ORPD" Then
                                    oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                    Dim aDocCols() As String = {"DocNum", "CardCode", "CardName", "Comments", "DocDate"}
                                    FillTable("ORPD", aDocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "ORCT" Then
                                    oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                    Dim aDocCols() As String = {"DocNum", "CardCode", "CardName", "Comments", "DocDate"}
                                    FillTable("ORCT", aDocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "ODPO" Then
                                    oQueryString = BuildAddQueryString("DocNum", "DocDate")

                                    Dim aDocCols() As String = {"DocNum", "CardCode", "CardName", "Comments", "DocDate"}
                                    FillTable("ODPO", aDocCols, oQueryString, sSelUsr, "0")
                                ElseIf sSpecificTable = "OINV" Or sSpecificTable = "ODLN" Or sSpecificTable = "ORDR" Or sSpecificTable = "OPCH" Or sSpecificTable = "OPOR" _
                                    Or sSpecificTable = "OQUT" Then
                                    sProc = "Selected table OINV Or ODLN Or ORDR Or OPCH Or OPOR or OPQUT"
                                    Dim oCheck3 As SAPbouiCOM.CheckBox
                                    oCheck3 = oForm.Items.Item("check3").Specific
                                    ' For OINV with check3 ticked, the filter columns get the
                                    ' "tbl." prefix. This is the only place in this group where
                                    ' check3 changes the query.
                                    If sSpecificTable = "OINV" And oCheck3.Checked = True Then
                                        oQueryString = BuildAddQueryString("tbl.DocNum", "tbl.DocDate")
                                    Else
                                        oQueryString = BuildAddQueryString("DocNum", "DocDate")
                                    End If
                                    If sSpecificTable = "OINV" Then
                                        If oQueryString <> "" Then
                                            oQueryString &= " AND"
                                        End If
                                        If bSQL Then
                                            oQueryString &= " IsICT = N'" & sARPayment & "' AND isIns = N'" & sIsInSeries & "'"
                                        Else
                                            oQueryString &= " ""IsICT"" = N'" & sARPayment & "' AND ""isIns"" = N'" & sIsInSeries & "'"
                                        End If
                                    End If
                                    If sSpecificTable = "OPCH" Then
                                        If oQueryString <> "" Then
                                            oQueryString &= " AND"
                                        End If
                                        If bSQL Then
                                            oQueryString &= " IsIns = N'" & sIsInSeries & "'"
                                        Else
                                            oQueryString &= " ""IsIns"" = N'" & sIsInSeries & "'"
                                        End If
                                    End If

                                    ' The ship-code fillers take their arguments in the order
                                    ' table, columns, filter, status, user. That order differs
                                    ' from FillTable's, which puts the user before the status.
                                    ' bSQL chooses between the two fillers, the same flag that
                                    ' chose the identifier quoting above.
                                    Dim aDocCols() As String = {"DocNum", "CardCode", "CardName", "TrnspName", "Comments", "Address", "DocDate"}
                                    If bSQL Then
                                        sProc = "FillTableWithShipCode"
                                        FillTableWithShipCode(sSpecificTable, aDocCols, oQueryString, sStatus, sSelUsr)
                                    Else
                                        FillHanaTableWithShipCode(sSpecificTable, aDocCols, oQueryString, sStatus, sSelUsr)
                                    End If
                                End If

                            End If

                            ' After an empty result the grid can still show one row. If that row's
                            ' first cell is "" or "0", the count becomes 0. For example, a query
                            ' returning nothing leaves one blank row, and the caption shows a
                            ' count of 0 instead of 1.
                            Dim iCount As Long = oGrid.Rows.Count

                            oItem = oForm.Items.Item("Static4")
                            Dim oStatic As SAPbouiCOM.StaticText = oItem.Specific

                            If iCount = 1 AndAlso (oGrid.DataTable.GetValue(0, 0).ToString = "" Or oGrid.DataTable.GetValue(0, 0).ToString = "0") Then
                                iCount = 0
                            End If

                            oStatic.Caption = oLng("Found", "Found") & " " & iCount & " " & oLng("Docs", "Documents")

                            oGrid.AutoResizeColumns()
                            ' Selection mode is set to ms_Auto, and every column is made read-only
                            ' after each run, because the layout may be rebuilt by the fill.
                            oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto

                            Dim oColumn As SAPbouiCOM.GridColumn

                            For Each oColumn In oGrid.Columns
                                oColumn.Editable = False
                            Next

                            ' Errors while stopping the bar are swallowed, so the Freeze(False)
                            ' that follows always runs.
                            Try
                                If Not IsNothing(progress) Then
                                    progress.Stop()
                                    progress = Nothing
                                End If

                            Catch
                            End Try

                            oForm.Freeze(False)
                            Exit Sub

                        Case "OK"
                            sProc = "OK PRESSED"
                            ' OK saves the current choices into oConfigTable: the "|"-joined
                            ' DocType texts, the raw texts of the two date fields and the two
                            ' number fields, and both checkbox states. The saved text is stored as
                            ' typed and is not parsed.
                            Dim iSelectedRows As Long = 0
                            Dim iDocNum As Long = 0
                            Dim sDocType As String = ""
                            For iRow As Long = 0 To oGridTypes.Rows.Count - 1
                                If oDTDocTypes.GetValue("Check", iRow) = "Y" Then
                                    If iSelectedRows > 0 Then
                                        sDocType &= "|"
                                    End If
                                    sDocType = sDocType + oDTDocTypes.GetValue("DocType", iRow)
                                    iSelectedRows += 1
                                End If
                            Next

                            oConfigTable.RepDocType = sDocType

                            Dim oItem As SAPbouiCOM.Item

                            Dim oEdit As SAPbouiCOM.EditText

                            oItem = oForm.Items.Item("Text1")
                            oEdit = oItem.Specific
                            oConfigTable.RepDateFrom = oEdit.String

                            oItem = oForm.Items.Item("Text2")
                            oEdit = oItem.Specific
                            oConfigTable.RepDateTo = oEdit.String

                            oItem = oForm.Items.Item("Text3")
                            oEdit = oItem.Specific
                            oConfigTable.RepNumFrom = oEdit.String

                            oItem = oForm.Items.Item("Text4")
                            oEdit = oItem.Specific
                            oConfigTable.RepNumTo = oEdit.String

                            oItem = oForm.Items.Item("cmbStatus")
                            Dim oComboStatus As SAPbouiCOM.ComboBox = oItem.Specific
                            ' A disabled status combo stores "0". An enabled one stores the
                            ' selected entry's description, which is the code form "0", "1" or "2"
                            ' for the standard list.
                            If oItem.Enabled = True Then
                                oConfigTable.RepDocStatus("") = oComboStatus.Selected.Description
                            Else
                                oConfigTable.RepDocStatus("") = "0"
                            End If

                            Dim oCheck As SAPbouiCOM.CheckBox
                            oCheck = oForm.Items.Item("Check1").Specific

                            oConfigTable.RepByDate = oCheck.Checked

                            Dim oCheck2 As SAPbouiCOM.CheckBox
                            oCheck2 = oForm.Items.Item("Check2").Specific

                            oConfigTable.RepByNum = oCheck2.Checked
                        ' Item "2" closes the form, which then raises the FORM_UNLOAD handled
                        ' above.
                        Case "2"
                            sProc = "Cancel PRESSED"
                            oForm.Close()

                        Case "Print"
                            PrintReport()

                        Case "Export"
                            ExportReport()
                    End Select

            End Select

        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LogInfo("Error in sub RepForm::App_ItemEvent: " & sProc & " : " & ex.Message)
            ' Stops a Perform's progress bar and unfreezes after any error in the handler so the
            ' form stays usable.
            Try
                If Not IsNothing(progress) Then progress.Stop()
            Catch
            End Try
            oForm.Freeze(False)
        End Try
    End Sub

End Class
End Namespace
