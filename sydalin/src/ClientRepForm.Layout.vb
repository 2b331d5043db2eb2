' Builds the ClientRep report form through the SAPbouiCOM UI API, or reuses it if a form with that
' unique ID is already open. LoadRegular creates the form and registers the user data sources that
' the filter controls bind to. It then places the bottom button row, the document-type and status
' combos, the date range, the client grid, the extension and number filters, and the result grid.
' It keeps the client grid, result grid and data table in the fields oGridClients, oGrid and
' oDataTable for the rest of the partial class. sPath records the current step, so a failure can
' be reported where it happened.
Imports System.IO
Imports System.Xml
Namespace sydalin
Partial Friend Class ClientRepForm
    ''' <summary>
    ''' Lays out every control with fixed pixel offsets measured from the form's client width and
    ''' height. Many controls are placed from the right edge, so the layout grows leftward. Any
    ''' exception stops the layout at the point it reached and is reported with the last sPath
    ''' value.
    ''' </summary>
    Private Sub LoadRegular()
        ' Breadcrumb for the catch block. It is overwritten before each major step, so the log
        ' shows which step was running when a call threw.
        Dim sPath As String = ""

        Try

            sPath = "Search for oForm"
            Dim i As Integer
            ' Searches the open forms by index for the ClientRep unique ID. If one exists, it is
            ' reused as is and the whole build below is skipped.
            For i = 0 To oAppSBO.Forms.Count - 1
                If oAppSBO.Forms.Item(i).UniqueID = "ClientRep" Then
                    oForm = oAppSBO.Forms.Item(i)
                    Exit Sub
                End If
            Next

            sPath = "Add a new form oForm"
            Dim fcp As SAPbouiCOM.FormCreationParams
            fcp = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
            fcp.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Fixed
            fcp.UniqueID = "ClientRep"
            fcp.FormType = "ClientRep"
            Try
                ' Forms.Item throws when no form has this ID, so the Catch is the normal path that
                ' creates the form from the parameters above.
                oForm = oAppSBO.Forms.Item("ClientRep")
            Catch
                oForm = oAppSBO.Forms.AddEx(fcp)
            End Try
            ' The creation parameters are handed to KillObject once AddEx has used them.
            KillObject(fcp)

            ' An example of how defining user datasources
            With oForm.DataSources.UserDataSources
                .Add("Combo", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 30)
                .Add("Combo2", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 30)
                .Add("Combo3", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 30)
                .Add("FromDate", SAPbouiCOM.BoDataType.dt_DATE, 254)
                .Add("ToDate", SAPbouiCOM.BoDataType.dt_DATE, 254)
                .Add("FromNum", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 30)
                .Add("ToNum", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 30)
                .Add("Check1", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
                .Add("Check2", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
                .Add("Check3", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
                .Add("ChShow", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
                .Add("ChHide", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
                .Add("TxtHide", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 30)
                .Add("TxtShow", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 30)
                .Add("ChFltr", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
                .Add("ChExt", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
                .Add("TxtExt", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 30)

            End With

            sPath = "Set the oForm properties"
            ' The title and every caption are passed through oLng with a lookup key and English
            ' default text. Several buttons use their own item UID as the key.
            oForm.Title = oLng(oForm.UniqueID, "Client Documents Report")
            oForm.Width = 830
            oForm.Height = 550

            sPath = "Adding an OK button"
            Dim oItem As SAPbouiCOM.Item
            oItem = oForm.Items.Add("OK", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            ' The bottom row is laid out right to left with a 10 px gap between buttons. With W as
            ' ClientWidth, Cancel spans W-95..W-30. OK spans W-170..W-105, because 30+130+10=170.
            oItem.Left = oForm.ClientWidth - 30 - (2 * oItem.Width) - 10
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            Dim oButton As SAPbouiCOM.Button
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "OK")

            sPath = "Adding an Cancel button"
            oItem = oForm.Items.Add("2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            ' Cancel is item UID "2" and is placed hard against the right margin, 30 px in from
            ' the edge.
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "OK"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Cancel")

            sPath = "Adding an Print button"
            oItem = oForm.Items.Add("Print", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            ' Left = W-30-130-20 = W-245, so Print ends at W-180, 10 px before OK starts at W-170.
            oItem.Left = oForm.ClientWidth - 30 - (3 * oItem.Width) - 20
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "2"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Print")

            sPath = "Adding an eMail button"
            oItem = oForm.Items.Add("Email", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 105
            ' The constant 195 is the three 65 px buttons combined. Email spans W-360..W-255,
            ' again 10 px left of Print.
            oItem.Left = oForm.ClientWidth - 30 - 195 - 30 - oItem.Width
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "Print"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Email")

            sPath = "Adding an 'View Special PDF' button"
            oItem = oForm.Items.Add("Specpdf", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 105
            ' 105 is the width of Email and 40 covers the four gaps. This gives W-475..W-370 for
            ' the merged-PDF button.
            oItem.Left = oForm.ClientWidth - 30 - 195 - 105 - 40 - oItem.Width
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "Email"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "View merged PDF file")

            sPath = "Adding an 'Export' button"
            oItem = oForm.Items.Add("Export", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 105
            ' 210 is the two 105 px buttons to its right. This gives W-590..W-485 for Export.
            oItem.Left = oForm.ClientWidth - 30 - 195 - 210 - 50 - oItem.Width
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "Specpdf"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Export")

            ' The Delete button exists only when AllowDeleteFiles returns "Y". Any other value
            ' leaves the row ending at Export.
            If Me.oConfigTable.AllowDeleteFiles("") = "Y" Then
                sPath = "Adding an 'Delete' button"
                oItem = oForm.Items.Add("Delete", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                oItem.Width = 65
                ' 315 is the three wide buttons. Delete spans W-665..W-600, 10 px left of Export.
                oItem.Left = oForm.ClientWidth - 30 - 195 - 315 - 60 - oItem.Width
                oItem.Top = oForm.ClientHeight - 30
                oItem.Height = 19
                oItem.LinkTo = "Export"
                oButton = oItem.Specific
                oButton.Caption = oLng(oItem.UniqueID, "Delete")
            End If

            ' Rows of the filter panel sit at pos0 + n*posincr. Row 0 is at 15, row 1 at 44, row 3
            ' at 102 and row 8 at 247, where the result grid starts.
            Dim pos0, posincr As Long
            pos0 = 15
            posincr = 29

            sPath = "Adding combo control for Document Types"
            oItem = oForm.Items.Add("cmbType", SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 120 - oItem.Width
            oItem.Top = pos0
            oItem.Height = 19
            Dim oCombo As SAPbouiCOM.ComboBox
            oCombo = oItem.Specific
            oCombo.DataBind.SetBound(True, "", "Combo")

            ' Each entry pairs a Hebrew label with a form type code as its value, and it is listed
            ' only when FormEnabled allows that code. If none are allowed, only the combined entry
            ' below remains.
            If Me.FormEnabled("392") Then oCombo.ValidValues.Add("תנועות יומן", "392")
            If Me.FormEnabled("139") Then oCombo.ValidValues.Add("הזמנות", "139")
            If Me.FormEnabled("140") Then oCombo.ValidValues.Add("תעודות משלוח", "140")
            If Me.FormEnabled("133") Then oCombo.ValidValues.Add("חשבוניות מס", "133")
            If Me.FormEnabled("60090") Then oCombo.ValidValues.Add("חשבוניות מס קבלה", "60090")
            If Me.FormEnabled("60091") Then oCombo.ValidValues.Add("חשבוניות שריון", "60091")
            If Me.FormEnabled("179") Then oCombo.ValidValues.Add("חשבוניות מס זיכוי", "179")
            If Me.FormEnabled("180") Then oCombo.ValidValues.Add("החזרות", "180")
            If Me.FormEnabled("149") Then oCombo.ValidValues.Add("הצעות מחיר", "149")

            If Me.FormEnabled("143") Then oCombo.ValidValues.Add("תעודת משלוח רכש", "143")
            If Me.FormEnabled("181") Then oCombo.ValidValues.Add("זיכוי רכש", "181")
            If Me.FormEnabled("142") Then oCombo.ValidValues.Add("הזמנת רכש", "142")
            If Me.FormEnabled("60110") Then oCombo.ValidValues.Add("קריאת שירות", "60110")
            If Me.FormEnabled("141") Then oCombo.ValidValues.Add("תעודת רכש", "141")
            If Me.FormEnabled("60092") Then oCombo.ValidValues.Add("חשבונית שריון רכש", "60092")
            If Me.FormEnabled("182") Then oCombo.ValidValues.Add("החזרת רכש", "182")
            If Me.FormEnabled("170") Then oCombo.ValidValues.Add("קבלות", "170")
            If Me.FormEnabled("992") Then oCombo.ValidValues.Add("תיק יבוא", "992")
            If Me.FormEnabled("940") Then oCombo.ValidValues.Add("העברה בין מחסנים", "940")
            If Me.FormEnabled("651") Then oCombo.ValidValues.Add("פעילות", "651")
            If Me.FormEnabled("60126") Then oCombo.ValidValues.Add("חוזה שירות", "60126")
            If Me.FormEnabled("320") Then oCombo.ValidValues.Add("הזדמנות מכירה", "320")
            ' VB's And does not short-circuit, so FormEnabled is called here even when
            ' IsOPQTExists is false.
            If Me.IsOPQTExists And Me.FormEnabled("540000988") Then oCombo.ValidValues.Add("הצעת מחיר לקניה", "540000988")
            If Me.FormEnabled("426") Then oCombo.ValidValues.Add("תשלומים לספקים", "426")
            If Me.FormEnabled("65309") Then oCombo.ValidValues.Add("חשבון עסקה", "65309")
            ' The value "0" is not a form type code. It is added unconditionally as the combined
            ' deliveries-plus-orders choice, so the combo is never empty.
            oCombo.ValidValues.Add("תעודות משלוח + הזמנות", "0")


            oItem = oForm.Items.Add("Static1", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            oItem.Left = oForm.ClientWidth - 15 - oItem.Width
            oItem.Top = pos0
            oItem.Height = 19
            oItem.LinkTo = "cmbType"
            Dim oStatic As SAPbouiCOM.StaticText
            oStatic = oItem.Specific
            ' The key "doc" is passed literally here rather than the item UID.
            oStatic.Caption = oLng("doc", "Document")

            ' The choose-from-list setup runs before the client grid exists. Later, the grid's
            ' CardCode column refers to a choose-from-list by the UID CFL1.
            AddChooseFromList()
            sPath = "Adding control chooseFromList for Users"

            sPath = "Adding Client List"
            oItem = oForm.Items.Add("grClients", SAPbouiCOM.BoFormItemTypes.it_GRID)
            oItem.Width = 250
            ' ClientWidth / 2 is floating-point division, converted back to an integer on
            ' assignment. The grid ends at the horizontal centre and spans rows 15..165.
            oItem.Left = oForm.ClientWidth / 2 - oItem.Width
            oItem.Top = pos0
            oItem.Height = 150
            ' The grid object is stored in the class field before BuildClientsGrid runs, so that
            ' method can work with oGridClients.
            oGridClients = oItem.Specific
            oGridClients.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single
            BuildClientsGrid()

            oItem = oForm.Items.Add("ChExt", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 200
            oItem.Left = oForm.ClientWidth / 2 - 200
            ' 15 + 150 + 29 = 194 puts the extension filter one row step below the bottom of the
            ' client grid.
            oItem.Top = pos0 + 150 + posincr
            Dim oCheck As SAPbouiCOM.CheckBox
            oCheck = oItem.Specific
            oCheck.DataBind.SetBound(True, "", "ChExt")
            oCheck.Checked = False
            oCheck.Caption = oLng("ChExt", "Show only files with extension")

            oItem = oForm.Items.Add("TxtExt", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            ' The text box spans W/2-360..W/2-210, which leaves 10 px before the checkbox at
            ' W/2-200.
            oItem.Left = oForm.ClientWidth / 2 - 200 - 150 - 10
            oItem.Top = pos0 + 150 + posincr
            oItem.Height = 19
            Dim oEdit As SAPbouiCOM.EditText
            oEdit = oItem.Specific
            ' The extension box defaults to PDF, set through String rather than a data source
            ' binding.
            oEdit.String = "PDF"


            Dim oitemtmp As SAPbouiCOM.Item
            ' An edit item placed at Top -20, above the visible area. It is clicked before other
            ' items are disabled, so focus is held by it rather than by the item being disabled.
            oitemtmp = oForm.Items.Add("tmpEdt", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oitemtmp.Top = -20
            oitemtmp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)

            ' oItem is still TxtExt here. ChExt was just set unchecked, so the extension box
            ' starts disabled.
            If oCheck.Checked = True Then oItem.Enabled = True Else oItem.Enabled = False

            oItem = oForm.Items.Add("Check2", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 150
            ' Check2 and Check3 form a left-hand column at x=10, on rows 0 and 1.
            oItem.Left = 10
            oItem.Top = pos0
            oItem.Height = 19
            oCheck = oItem.Specific
            oCheck.DataBind.SetBound(True, "", "Check2")
            oCheck.Checked = False
            oCheck.Caption = oLng("allCln", "All Clients")

            oItem = oForm.Items.Add("Check3", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 150
            oItem.Left = 10
            oItem.Top = pos0 + posincr
            oItem.Height = 19
            oCheck = oItem.Specific
            oCheck.DataBind.SetBound(True, "", "Check3")
            oCheck.Checked = False
            oCheck.Caption = oLng("misinc", "Include missing documents")


            oItem = oForm.Items.Add("Check1", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 30
            ' Check1 is the unlabeled box that sits right of the From date row. It drives the
            ' enabled state of both date fields below.
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = pos0 + posincr
            oItem.Height = 19
            oCheck = oItem.Specific
            oCheck.DataBind.SetBound(True, "", "Check1")
            oCheck.Caption = ""

            oItem = oForm.Items.Add("Text1", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            ' Both date edits span W-300..W-150 on rows 1 and 2, with their labels to the right at
            ' W-150..W-60.
            oItem.Left = oForm.ClientWidth - 120 - 30 - oItem.Width
            oItem.Top = pos0 + posincr
            oItem.Height = 19
            oEdit = oItem.Specific
            oEdit.DataBind.SetBound(True, "", "FromDate")

            oItem = oForm.Items.Add("Static2", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            oItem.Left = oForm.ClientWidth - 30 - 30 - oItem.Width
            oItem.Top = pos0 + posincr
            oItem.Height = 19
            oItem.LinkTo = "Text1"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("dateFrom", "From date")


            oItem = oForm.Items.Add("Text2", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 120 - 30 - oItem.Width
            oItem.Top = pos0 + 2 * posincr
            oItem.Height = 19
            oEdit = oItem.Specific
            oEdit.DataBind.SetBound(True, "", "ToDate")

            ' oCheck now refers to Check1, the unlabeled box on the date rows. The date fields
            ' are enabled only when it is checked. Otherwise they are emptied and disabled, with
            ' focus moved away first. Errors in this block are swallowed, so the layout carries
            ' on.
            Try

                ' oCheck still points at Check1 here, because the last reassignment before this
                ' block was at Check1.
                If oCheck.Checked = True Then
                    oEdit = oForm.Items.Item("Text1").Specific
                    oitemtmp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text1").Enabled = True
                    oEdit = oForm.Items.Item("Text2").Specific
                    oForm.Items.Item("Text2").Enabled = True
                Else
                    oEdit = oForm.Items.Item("Text1").Specific
                    oEdit.String = ""
                    oitemtmp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text1").Enabled = False
                    oEdit = oForm.Items.Item("Text2").Specific
                    oEdit.String = ""
                    oitemtmp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("Text2").Enabled = False
                End If

            Catch ex As Exception

            End Try

            oItem = oForm.Items.Add("Static6", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            oItem.Left = oForm.ClientWidth - 30 - 30 - oItem.Width
            oItem.Top = pos0 + 2 * posincr
            oItem.Height = 19
            oItem.LinkTo = "Text2"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("dateTo", "To date")

            'Document Status Combo
            oItem = oForm.Items.Add("cmbStatus", SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX)
            ' The status combo sits on row 3, at W-270..W-120, and starts disabled.
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 120 - oItem.Width
            oItem.Top = pos0 + 3 * posincr
            oItem.Height = 19
            oCombo = oItem.Specific
            oCombo.DataBind.SetBound(True, "", "Combo3")
            oitemtmp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oItem.Enabled = False
            ' The value codes are 0=All, 1=Open and 2=Closed. The captions come from oLng, so only
            ' the values are stable.
            oCombo.ValidValues.Add(oLng("all", "All"), "0")
            oCombo.ValidValues.Add(oLng("open", "Open"), "1")
            oCombo.ValidValues.Add(oLng("closed", "Closed"), "2")

            oItem = oForm.Items.Add("StStatu", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 90
            oItem.Left = oForm.ClientWidth - 15 - oItem.Width
            oItem.Top = pos0 + 3 * posincr
            oItem.Height = 19
            oItem.LinkTo = "cmbStatus"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("docStat", "Document status")

            oItem = oForm.Items.Add("ChFltr", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 200
            oItem.Left = oForm.ClientWidth - 15 - oItem.Width
            oItem.Top = pos0 + 4 * posincr
            oItem.Height = 19
            oCheck = oItem.Specific
            ' The number filter checkbox sits on row 4 above the two option rows that it heads.
            oCheck.DataBind.SetBound(True, "", "ChFltr")
            oCheck.Checked = False
            oCheck.Caption = oLng("Fltr", "Filter by Document Number")

            oItem = oForm.Items.Add("ChHide", SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON)
            oItem.Width = 30
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = pos0 + 5 * posincr
            oItem.Height = 19
            Dim optBtn As SAPbouiCOM.OptionBtn
            optBtn = oItem.Specific
            ' ChHide and ChShow each bind to their own one-character source. GroupWith below joins
            ' them, so selecting one clears the other.
            optBtn.DataBind.SetBound(True, "", "ChHide")
            optBtn.Caption = ""
            oitemtmp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            ' The hide option and its text box are disabled on creation. They start inactive, like
            ' the status combo.
            oItem.Enabled = False
            oItem = oForm.Items.Add("TxtHide", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 100
            ' Both number text boxes span W-380..W-280, on rows 5 and 6.
            oItem.Left = oForm.ClientWidth - 250 - 30 - oItem.Width
            oItem.Top = pos0 + 5 * posincr
            oItem.Height = 19
            oEdit = oItem.Specific
            oEdit.DataBind.SetBound(True, "", "TxtHide")
            oitemtmp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oItem.Enabled = False

            oItem = oForm.Items.Add("StHide", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 210
            oItem.Left = oForm.ClientWidth - 30 - 30 - oItem.Width
            oItem.Top = pos0 + 5 * posincr
            oItem.Height = 19
            oItem.LinkTo = "TxtHide"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("fltHide", "Hide documents starting with number")

            oItem = oForm.Items.Add("ChShow", SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON)
            oItem.Width = 30
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = pos0 + 6 * posincr
            oItem.Height = 19
            optBtn = oItem.Specific
            optBtn.DataBind.SetBound(True, "", "ChShow")
            ' Joins ChShow to ChHide's group. ChHide must already exist when this runs.
            optBtn.GroupWith("ChHide")
            optBtn.Caption = ""
            oitemtmp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oItem.Enabled = False
            oItem = oForm.Items.Add("TxtShow", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 100
            oItem.Left = oForm.ClientWidth - 250 - 30 - oItem.Width
            oItem.Top = pos0 + 6 * posincr
            oItem.Height = 19
            oEdit = oItem.Specific
            oEdit.DataBind.SetBound(True, "", "TxtShow")
            oitemtmp.Click(SAPbouiCOM.BoCellClickType.ct_Regular)

            ' This disables TxtShow. oItem is reassigned to StShow only on the next line.
            oItem.Enabled = False
            oItem = oForm.Items.Add("StShow", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 210
            oItem.Left = oForm.ClientWidth - 30 - 30 - oItem.Width
            oItem.Top = pos0 + 6 * posincr
            oItem.Height = 19
            oItem.LinkTo = "TxtShow"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("fltShow", "Show only documents starting with number")

            sPath = "Adding an Perform button"
            oItem = oForm.Items.Add("Perform", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 15 - oItem.Width
            ' Row 7 at y=218 holds Perform at the right edge and the found-count label beside it.
            oItem.Top = pos0 + 7 * posincr
            oItem.Height = 19
            oItem.LinkTo = "add"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Perform")

            sPath = "Adding an Check Sequence button"
            oItem = oForm.Items.Add("chkseq", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 100
            oItem.Left = 15
            ' Check Sequence shares row 3 with the status combo but sits at the left margin.
            oItem.Top = pos0 + 3 * posincr
            oItem.Height = 19
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Check Sequence")


            oItem = oForm.Items.Add("Static4", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 170
            oItem.Left = oForm.ClientWidth - 40 - 65 - oItem.Width
            oItem.Top = pos0 + 7 * posincr
            oItem.Height = 19
            oItem.LinkTo = "Text2"
            oStatic = oItem.Specific
            ' The count label starts at zero. Its text is built from two oLng lookups around the
            ' literal number, so the rest of the class must rebuild the whole string when the
            ' count changes.
            oStatic.Caption = oLng("Found", "Found") + " " + "0" + " " + oLng("Docs", "Documents")

            oItem = oForm.Items.Add("doc_grid", SAPbouiCOM.BoFormItemTypes.it_GRID)
            oItem.Left = 30
            oItem.Top = pos0 + 8 * posincr
            oItem.Width = oForm.ClientWidth - 60
            ' Height = ClientHeight - 41 - 247. The grid ends 41 px above the bottom, which is 11
            ' px above the button row at ClientHeight-30.
            oItem.Height = oForm.ClientHeight - 41 - (pos0 + 8 * posincr)
            oItem.BackColor = &HF2FCFC
            oGrid = oItem.Specific
            ' Data table UIDs must be unique on a form. This runs once, because an existing form
            ' returns early at the top.
            oDataTable = oForm.DataSources.DataTables.Add("MyDataTable")

            ' Check2 was set unchecked during this layout, so the Else branch runs here. The first
            ' branch disables the client grid and wires the CardCode column to CFL1.
            oCheck = oForm.Items.Item("Check2").Specific
            If oCheck.Checked = True Then
                oForm.Items.Item("grClients").Enabled = False
                Dim ocfl1 As SAPbouiCOM.EditTextColumn
                ocfl1 = oGridClients.Columns.Item("CardCode")
                ocfl1.ChooseFromListUID = "CFL1"
                ocfl1.ChooseFromListAlias = "CardCode"
            Else

                ' The grid object is fetched again and the client grid stays enabled for manual
                ' selection.
                oGridClients = oForm.Items.Item("grClients").Specific
                oForm.Items.Item("grClients").Enabled = True
            End If
        Catch ex As Exception
            ' Failures are shown briefly on the status bar as an error and written to the log with
            ' the last breadcrumb. The form is left with whatever items were added before the
            ' failure.
            oAppSBO.SetStatusBarMessage("Error : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            LogInfo("Error in sub RepForm::LoadRegular: " & sPath & " : " & ex.Message)
        End Try

    End Sub


End Class
End Namespace
