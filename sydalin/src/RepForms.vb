' Opens the documents report form with unique id "DocsRep", or builds it. If a form with that id
' is already open, LoadRegular only points oForm at it and returns. Otherwise it creates a
' fixed-border form, registers user data sources, and lays out the bottom buttons, the filter
' controls and two grids. Each filter control is bound by name to one of those data sources, so
' the names passed to UserDataSources.Add and to SetBound must stay in step. Start values come
' from oConfigTable, and the document type in RepDocType decides the status choices and whether
' the status combo is enabled.
Option Strict Off
Option Explicit On

Namespace sydalin
Partial Friend Class RepForm

    ''' <summary>
    ''' The result is the shared oForm field, plus the oGridTypes, oGrid and oDataTable fields set
    ''' on the way. sStep is updated before the main steps so the error log shows how far the build
    ''' got.
    ''' </summary>
    Private Sub LoadRegular()
        Dim sStep As String = ""
        Try

            sStep = "Search for oForm"
            Dim IFormCounter As Int32
            ' Returning here on a match keeps the layout below from running against a form that
            ' already has these data sources and items, which would try to add them a second time.
            For IFormCounter = 0 To oAppSBO.Forms.Count - 1
                If oAppSBO.Forms.Item(IFormCounter).UniqueId = "DocsRep" Then
                    oForm = oAppSBO.Forms.Item(IFormCounter)
                    Return
                End If
            Next

            sStep = "Add a new form oForm"
            Dim oFormCreationParams As SAPbouiCOM.FormCreationParams
            oFormCreationParams = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)

            oFormCreationParams.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Fixed
            oFormCreationParams.UniqueID = "DocsRep"
            oFormCreationParams.FormType = "DocsRep"
            ' The loop above has already returned for an open form with this id, so Item normally
            ' throws here and the Catch creates the form with AddEx.
            Try
                oForm = oAppSBO.Forms.Item("DocsRep")
            Catch
                oForm = oAppSBO.Forms.AddEx(oFormCreationParams)
            End Try
            ' The creation parameters are released once the form exists; nothing below uses them.
            KillObject(oFormCreationParams)

            ' For the data bind of the edit controls
            oForm.DataSources.UserDataSources.Add("Combo", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 30)
            ' Names bound below: Combo2 to cmbStatus, CmbUsr to cmbUsr, Check1 to Check4 and ChUsr
            ' to the checkboxes, FromDate and ToDate to Text1 and Text2, FromNum and ToNum to
            ' Text3 and Text4.
            oForm.DataSources.UserDataSources.Add("Combo2", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 30)
            oForm.DataSources.UserDataSources.Add("FromDate", SAPbouiCOM.BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("ToDate", SAPbouiCOM.BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("FromNum", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 30)
            oForm.DataSources.UserDataSources.Add("ToNum", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 30)
            oForm.DataSources.UserDataSources.Add("Check1", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 1)
            oForm.DataSources.UserDataSources.Add("Check2", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 1)
            oForm.DataSources.UserDataSources.Add("Check3", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 1)
            oForm.DataSources.UserDataSources.Add("Check4", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 1)
            oForm.DataSources.UserDataSources.Add("ChUsr", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 1)
            oForm.DataSources.UserDataSources.Add("CmbUsr", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 30)

            sStep = "Set the oForm properties"
            ' Each caption call passes a key and an English default text; the form's own unique id
            ' is the key for the title.
            oForm.Title = oLng(oForm.UniqueId, "Documents Report")
            oForm.Width = 800
            oForm.Height = 550


            Dim oItem As SAPbouiCOM.Item
            Dim oButton As SAPbouiCOM.Button
            Dim oCheckBox As SAPbouiCOM.CheckBox
            Dim oCombo As SAPbouiCOM.ComboBox

            sStep = "Adding an OK button"
            oItem = oForm.Items.Add("OK", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            ' Bottom row buttons are 65 wide with 10 px gaps, counted from the right edge W =
            ' ClientWidth: Cancel starts at W-95, OK at W-170, Print at W-245, Delete at W-320,
            ' Export at W-395, so each ends 10 px before the next starts.
            oItem.Left = oForm.ClientWidth - 30 - 2 * oItem.Width - 10
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "OK")

            sStep = "Adding an Cancel button"
            ' The id "2" is the one the Business One client treats as its built-in Cancel button,
            ' which closes the form without extra event code.
            oItem = oForm.Items.Add("2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "OK"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Cancel")

            sStep = "Adding an Print button"
            oItem = oForm.Items.Add("Print", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 30 - 3 * oItem.Width - 20
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "2"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Print")

            sStep = "Adding an Delete button"
            oItem = oForm.Items.Add("Delete", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 30 - 4 * oItem.Width - 30
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "Print"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Delete")

            ' export button
            sStep = "Adding an Export button"
            oItem = oForm.Items.Add("Export", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 30 - 5 * oItem.Width - 40
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "Delete"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Export")


            ' Rows are placed at stepCurr + n * stepSize: row 0 at 15 (checkboxes, type label),
            ' row 1 at 44 (dates, type grid), row 2 at 73 (numbers), row 3 at 102 (status), row 4
            ' at 131 (user), row 5 at 160 (Perform, count), row 6 at 189 (result grid).
            Dim stepCurr As Long = 15
            Dim stepSize As Long = 29

            sStep = "Adding grid control for Document Types"
            Dim sStat1 As SAPbouiCOM.StaticText
            oItem = oForm.Items.Add("Static1", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            ' Right-aligned: the right edge of the label sits 15 px inside the client area, the
            ' same as the type grid and the Perform button.
            oItem.Left = oForm.ClientWidth - 15 - oItem.Width
            oItem.Top = stepCurr
            oItem.Height = 19
            sStat1 = oItem.Specific
            sStat1.Caption = oLng("docType", "Document type")

            oItem = oForm.Items.Add("gridTypes", SAPbouiCOM.BoFormItemTypes.it_GRID)
            oItem.Width = 190
            oItem.Left = oForm.ClientWidth - 15 - oItem.Width
            oItem.Top = stepCurr + stepSize
            oItem.Height = 110
            oGridTypes = oItem.Specific
            oGridTypes.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_None

            sStep = "Adding Column items to the FormHideButtons Grid"
            ' BuildDocTypesGrid is called only after oGridTypes has been assigned from the new
            ' grid item.
            BuildDocTypesGrid()
            Dim ReportOnDocumentType As String
            ReportOnDocumentType = oConfigTable.RepDocType
            ' RepDocType may hold several types separated by "|". Only a single type is turned
            ' into a name by DocTypeToTableName. A joined value matches none of the names below, so the
            ' status combo gets All/Open/Closed and is then forced to "0" and disabled.
            Dim docTypeParts() As String = ReportOnDocumentType.Split("|")
            Dim multipleDocTypes As Boolean = False
            If docTypeParts.Length > 1 Then
                multipleDocTypes = True
            Else
                ReportOnDocumentType = oConfig.DocTypeToTableName(ReportOnDocumentType)
            End If
            'CheckBox delivery
            sStep = "Adding checkDelivery"
            oItem = oForm.Items.Add("check3", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 330
            oItem.Top = stepCurr
            oItem.Height = 19
            oCheckBox = oItem.Specific
            oCheckBox.Caption = oLng("reldel", "Check documents in the Invoices as well as the relevant Deliveries")
            oItem.Left = 15
            ' An empty table name in SetBound binds the control to the user data source of that
            ' name rather than to a database table.
            oCheckBox.DataBind.SetBound(True, "", "Check3")

            sStep = "Adding checkVisaOnly"
            oItem = oForm.Items.Add("check4", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 200
            oItem.Top = stepCurr
            oItem.Height = 19
            oCheckBox = oItem.Specific
            oCheckBox.Caption = oLng("visa", "Check credit-only receipt")
            ' With 200 width this puts check4 at ClientWidth - 430, on row 0 to the left of the
            ' type label.
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width - 200
            oCheckBox.DataBind.SetBound(True, "", "Check4")

            ' By Status
            '-----------
            sStep = "Adding Temp Field"
            Dim oEditTemp As SAPbouiCOM.Item
            ' Focus is moved to this edit by Click before items are disabled or after values are
            ' set, so the item being changed does not hold focus.
            oEditTemp = oForm.Items.Add("tmpEdt", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            ' position is outside and invisible
            oEditTemp.Top = -20

            Dim oEdit As SAPbouiCOM.EditText
            sStep = "Adding combo Users"
            ' The user combo starts with value "0" and disabled; chUsr on the same row is linked
            ' to it and starts unchecked.
            oItem = oForm.Items.Add("cmbUsr", SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 120 - oItem.Width - 300
            oItem.Top = stepCurr + 4 * stepSize
            oItem.Height = 19
            oCombo = oItem.Specific
            oCombo.DataBind.SetBound(True, "", "CmbUsr")
            sStep = "Fill Users ComboBox"
            FillUsersCombo(oCombo)
            ' Select by value "0" relies on FillUsersCombo adding an entry with that value; if it
            ' does not, Select throws and the rest of the layout is skipped.
            oCombo.Select("0", SAPbouiCOM.BoSearchKey.psk_ByValue)
            oEditTemp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oItem.Enabled = False

            ' add checkbox
            oItem = oForm.Items.Add("chUsr", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 190
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width - 200
            oItem.Top = stepCurr + +4 * stepSize
            oItem.Height = 19
            oItem.LinkTo = "cmbUsr"
            oCheckBox = oItem.Specific
            oCheckBox.Caption = oLng("chUsr", "Only documents created by")
            oCheckBox = oItem.Specific
            oCheckBox.DataBind.SetBound(True, "", "ChUsr")
            oCheckBox.Checked = False


            ' sStep still reads "Fill Users ComboBox" for all controls from here up to the Perform
            ' button, so an error in them is logged under that step.
            oItem = oForm.Items.Add("cmbStatus", SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 120 - oItem.Width - 300
            oItem.Top = stepCurr + 3 * stepSize
            oItem.Height = 19
            oCombo = oItem.Specific
            oCombo.DataBind.SetBound(True, "", "Combo2")
            oEditTemp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oItem.Enabled = True

            ' OSCL gets its choices from FillStatusCombo; every other type gets All/Open/Closed
            ' with values 0, 1 and 2.
            If ReportOnDocumentType = "OSCL" Then
                FillStatusCombo(oCombo)
            Else
                oCombo.ValidValues.Add(oLng("all", "All"), "0")
                oCombo.ValidValues.Add(oLng("open", "Open"), "1")
                oCombo.ValidValues.Add(oLng("closed", "Closed"), "2")
            End If


            ' Only these table names keep the status combo enabled and preselect the saved status.
            ' Any other name, including a joined value such as "A|B", selects "0" and disables the
            ' combo.
            If ReportOnDocumentType = "OINV" Or
                ReportOnDocumentType = "ODLN" Or
                ReportOnDocumentType = "ORDR" Or
                ReportOnDocumentType = "ORIN" Or
                ReportOnDocumentType = "ORDN" Or
                ReportOnDocumentType = "OQUT" Or
                ReportOnDocumentType = "OPDN" Or
                ReportOnDocumentType = "ORPC" Or
                ReportOnDocumentType = "OPOR" Or
                ReportOnDocumentType = "OSCL" Or
                ReportOnDocumentType = "OPCH" Or
                ReportOnDocumentType = "ORPD" Or
                ReportOnDocumentType = "OCLG" Then

                Dim docStat As String
                ' The saved status must be one of the combo's values, else Select throws and the
                ' remaining controls are not created; for OSCL that means a value added by
                ' FillStatusCombo.
                docStat = oConfigTable.RepDocStatus("")
                If docStat = "0" Then
                    oCombo.Select("0", SAPbouiCOM.BoSearchKey.psk_ByValue)
                Else
                    oCombo.Select(docStat, SAPbouiCOM.BoSearchKey.psk_ByValue)
                End If
                oEditTemp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                oItem.Enabled = True
            Else
                oCombo.Select("0", SAPbouiCOM.BoSearchKey.psk_ByValue)
                oEditTemp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                oItem.Enabled = False
            End If



            oItem = oForm.Items.Add("Text1", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            ' Date and number edits on the right start at W - 120 - 30 - 150 - 200 = W - 500 and
            ' end where their labels begin at W - 350; the labels end at W - 260, where Check1 and
            ' Check2 sit.
            oItem.Left = oForm.ClientWidth - 120 - 30 - oItem.Width - 200
            oItem.Top = stepCurr + stepSize
            oItem.Height = 19
            oEdit = oItem.Specific
            oEdit.DataBind.SetBound(True, "", "FromDate")

            oItem = oForm.Items.Add("Text2", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            ' (W - 200) / 2 is a floating division; with Option Strict Off the result is converted
            ' to the integer Left, so an odd W - 200 gives a half that is rounded to even.
            oItem.Left = (oForm.ClientWidth - 200) / 2 - 120 - oItem.Width
            oItem.Top = stepCurr + stepSize
            oItem.Height = 19
            oEdit = oItem.Specific
            oEdit.DataBind.SetBound(True, "", "ToDate")


            oItem = oForm.Items.Add("Check1", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 30
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width - 200
            oItem.Top = stepCurr + stepSize
            oItem.Height = 19
            oCheckBox = oItem.Specific
            oCheckBox.DataBind.SetBound(True, "", "Check1")
            ' The saved flag decides the start state: checked fills both dates from the config and
            ' enables them, unchecked clears and disables them. Errors in this block are ignored
            ' so the layout continues.
            oCheckBox.Checked = oConfigTable.RepByDate
            oCheckBox.Caption = ""
            Try
                If oCheckBox.Checked = True Then
                    oEdit = oForm.Items.Item("Text1").Specific
                    oEdit.String = oConfigTable.RepDateFrom
                    oEditTemp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text1").Enabled = True
                    oEdit = oForm.Items.Item("Text2").Specific
                    oEdit.String = oConfigTable.RepDateTo
                    oForm.Items.Item("Text2").Enabled = True
                Else
                    oEdit = oForm.Items.Item("Text1").Specific
                    oEdit.String = ""
                    oEditTemp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text1").Enabled = False
                    oEdit = oForm.Items.Item("Text2").Specific
                    oEdit.String = ""
                    oEditTemp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text2").Enabled = False
                End If
            Catch ex As Exception

            End Try

            ' add numbers
            oItem = oForm.Items.Add("Text3", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 120 - 30 - oItem.Width - 200
            oItem.Top = stepCurr + 2 * stepSize
            oItem.Height = 19
            oEdit = oItem.Specific
            oEdit.DataBind.SetBound(True, "", "FromNum")

            oItem = oForm.Items.Add("Text4", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = (oForm.ClientWidth - 200) / 2 - 120 - oItem.Width
            oItem.Top = stepCurr + 2 * stepSize
            oItem.Height = 19
            oEdit = oItem.Specific
            oEdit.DataBind.SetBound(True, "", "ToNum")


            oItem = oForm.Items.Add("Check2", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 30
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width - 200
            oItem.Top = stepCurr + 2 * stepSize
            oItem.Height = 19
            oCheckBox = oItem.Specific
            oCheckBox.DataBind.SetBound(True, "", "Check2")
            ' Same pattern as the date range: RepByNum decides whether Text3 and Text4 get
            ' RepNumFrom and RepNumTo and are enabled, or are cleared and disabled, and errors are
            ' ignored here too.
            oCheckBox.Checked = oConfigTable.RepByNum
            oCheckBox.Caption = ""
            Try
                If oCheckBox.Checked = True Then
                    oEdit = oForm.Items.Item("Text3").Specific
                    oEdit.String = oConfigTable.RepNumFrom
                    oEditTemp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text3").Enabled = True
                    oEdit = oForm.Items.Item("Text4").Specific
                    oEdit.String = oConfigTable.RepNumTo
                    oEditTemp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text4").Enabled = True
                Else
                    oEdit = oForm.Items.Item("Text3").Specific
                    oEdit.String = ""
                    oEditTemp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text3").Enabled = False
                    oEdit = oForm.Items.Item("Text4").Specific
                    oEdit.String = ""
                    oEditTemp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text4").Enabled = False
                End If

            Catch

            End Try

            Dim sStat2 As SAPbouiCOM.StaticText

            oItem = oForm.Items.Add("Static2", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            ' Labels for the left range edits are 90 wide at W - 350, ending just where Check1 and
            ' Check2 begin.
            oItem.Left = oForm.ClientWidth - 30 - 30 - oItem.Width - 200
            oItem.Top = stepCurr + stepSize
            oItem.Height = 19
            oItem.LinkTo = "Text1"
            sStat2 = oItem.Specific
            sStat2.Caption = oLng("dateFrom", "From date")


            oItem = oForm.Items.Add("Static3", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            oItem.Left = oForm.ClientWidth - 30 - 30 - oItem.Width - 200
            oItem.Top = stepCurr + 2 * stepSize
            oItem.Height = 19
            oItem.LinkTo = "Text3"
            sStat2 = oItem.Specific
            sStat2.Caption = oLng("numFrom", "From number")

            oItem = oForm.Items.Add("Static6", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            ' The "to" labels end 15 px before the same centre point (W - 200) / 2 from which
            ' Text2 and Text4 are placed 120 px further left.
            oItem.Left = (oForm.ClientWidth - 200) / 2 - 15 - oItem.Width
            oItem.Top = stepCurr + stepSize
            oItem.Height = 19
            oItem.LinkTo = "Text2"
            sStat2 = oItem.Specific
            sStat2.Caption = oLng("dateTo", "To date")

            oItem = oForm.Items.Add("Static7", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            oItem.Left = (oForm.ClientWidth - 200) / 2 - 15 - oItem.Width
            oItem.Top = stepCurr + 2 * stepSize
            oItem.Height = 19
            oItem.LinkTo = "Text4"
            sStat2 = oItem.Specific
            sStat2.Caption = oLng("numTo", "To number")

            oItem = oForm.Items.Add("Static5", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width - 200
            oItem.Top = stepCurr + 3 * stepSize
            oItem.Height = 19
            oItem.LinkTo = "cmbStatus"
            sStat2 = oItem.Specific
            sStat2.Caption = oLng("docStat", "Document status")


            sStep = "Adding an Perform button"
            oItem = oForm.Items.Add("Perform", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            ' Perform shares the right alignment of the type grid, on row 5 just above the result
            ' grid.
            oItem.Left = oForm.ClientWidth - 15 - oItem.Width
            oItem.Top = stepCurr + 5 * stepSize
            oItem.Height = 19
            oItem.LinkTo = "add"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Perform")


            oItem = oForm.Items.Add("Static4", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 170
            oItem.Left = oForm.ClientWidth - 40 - 65 - oItem.Width
            oItem.Top = stepCurr + 5 * stepSize
            oItem.Height = 19
            oItem.LinkTo = "Text2"
            sStat2 = oItem.Specific
            ' The count text starts as zero, built from two separate captions around " 0 ".
            sStat2.Caption = oLng("Found", "Found") & " 0 " & oLng("Docs", "Documents")


            oItem = oForm.Items.Add("doc_grid", SAPbouiCOM.BoFormItemTypes.it_GRID)
            oItem.Left = 30
            oItem.Top = stepCurr + 6 * stepSize
            oItem.Width = oForm.ClientWidth - 60
            ' The result grid starts on row 6 at 189 and ends 41 px above the bottom, clear of the
            ' button row at ClientHeight - 30; Width ClientWidth - 60 leaves 30 px on each side.
            oItem.Height = oForm.ClientHeight - 41 - (stepCurr + 6 * stepSize)
            oItem.BackColor = 15924476
            oGrid = oItem.Specific

            ' The data table name must be unique on the form; it is added only on the build path,
            ' after every control exists.
            oDataTable = oForm.DataSources.DataTables.Add("MyDataTable")

        Catch ex As Exception
            ' On an error the form stays open and partly built, and oForm is already set. The
            ' message includes sStep to show the last step reached.
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message)
            ' The step text goes to the log together with the message, while the status bar shows
            ' the message alone.
            LogInfo("Error in sub RepForm::LoadRegular: " & sStep & " : " & ex.Message)
        End Try
    End Sub

End Class

End Namespace
