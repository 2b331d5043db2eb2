' Builds the SmadSet settings form inside the SAP Business One client, or reuses it when a form
' with that unique ID is already open. LoadRegular sizes the form first and then adds every
' button, text field, check box and both grids. Their positions come from the client width and
' height and from a row grid of iTop plus multiples of iRowStep. Current settings are read from
' oConfigTable, and the form, the two grids and the password box are kept in the shared fields
' oForm, oGrid, oGridHideButtons and oPass. Whether oConfigTable.UserPass is empty decides which
' controls start enabled, and each stage writes its name into sError so a failure can be logged
' with its place.
Namespace sydalin
Partial Public Class ConfigForm

    '''''''''''''''''''''''''''''''''''''''''''''''''''
    'Loading of the regular form
    Private Sub LoadRegular()
        ' sError holds a label for the current stage and is read only in the Catch block, to say
        ' where an exception was raised.
        Dim sError As String = ""
        Try
            Dim i As Integer
            sError = "Search for oForm"
            ' Open forms are scanned by unique ID, and an already open settings form is reused.
            ' The sub then returns at once, so none of the layout below runs twice and sPassTmp
            ' keeps its value.
            For i = 0 To oAppSBO.Forms.Count - 1
                If oAppSBO.Forms.Item(i).UniqueID = "SmadSet" Then
                    oForm = oAppSBO.Forms.Item(i)
                    Exit Sub
                End If
            Next i
            sError = "Add a new form oForm"
            Dim oCreationPackage As SAPbouiCOM.FormCreationParams
            oCreationPackage = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
            oCreationPackage.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Fixed
            oCreationPackage.UniqueID = "SmadSet"
            oCreationPackage.FormType = "SmadSet"

            ' Forms.Item throws when no form has that unique ID, which is the expected case after
            ' the scan above, so the Catch creates the form with AddEx from the fixed-border
            ' parameters.
            Try
                oForm = oAppSBO.Forms.Item("SmadSet")
            Catch
                oForm = oAppSBO.Forms.AddEx(oCreationPackage)
            End Try
            ' The creation parameters are no longer needed once the form exists.
            KillObject(oCreationPackage)

            Dim oItem As SAPbouiCOM.Item
            Dim oButton As SAPbouiCOM.Button

            Dim oCheckBox As SAPbouiCOM.CheckBox
            sError = "Set the oForm properties"
            ' Every caption below goes through oLng with a key, mostly the item's unique ID, and
            ' English default text.
            oForm.Title = oLng(oForm.UniqueID, "Syletor Settings")

            ' The size must be set before any item is placed, because the bottom buttons take
            ' their Top from ClientHeight and the right-aligned items take their Left from
            ' ClientWidth. The height is 15 + 11 * 29 + 270 = 604.
            oForm.Width = 670
            Dim iTop As Long
            Dim iRowStep As Long
            iTop = 15
            iRowStep = 29
            oForm.Height = iTop + 11 * iRowStep + 270 'MaxY

            ' These one-character user data sources must exist before the two check boxes bind to
            ' them by name further down.
            oForm.DataSources.UserDataSources.Add("adddesc", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
            oForm.DataSources.UserDataSources.Add("usenum", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)

            sError = "Adding an Cancel button"
            ' This bottom-right pair is aligned to the right edge. OK ends 25 pixels from the
            ' edge, and Cancel's Left of ClientWidth - 25 - 130 - 10 puts its right edge 10 pixels
            ' left of OK.
            oItem = oForm.Items.Add("Cancel", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 25 - 2 * oItem.Width - 10
            oItem.Top = oForm.ClientHeight - 25
            oItem.Height = 19
            oItem.LinkTo = "add"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Cancel")

            sError = "Adding an OK button"
            ' Unique ID 1 is the one SAP Business One uses for a form's standard OK button.
            oItem = oForm.Items.Add("1", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 25 - oItem.Width
            oItem.Top = oForm.ClientHeight - 25
            oItem.Height = 19
            oItem.LinkTo = "add"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "OK")

            sError = "Adding a DB Parameters button"
            ' The four maintenance buttons along the bottom left are upid at 30, db at 140, verify
            ' at 250 and deldupl at 360. Each is 100 wide, leaving 10-pixel gaps, and all start
            ' disabled; only the empty-password branch below enables them.
            oItem = oForm.Items.Add("db", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 100
            oItem.Left = 140
            oItem.Top = oForm.ClientHeight - 25
            oItem.Height = 19
            oItem.Enabled = False
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "DB Parameters")

            sError = "Adding a Update Cards button"
            oItem = oForm.Items.Add("upid", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 100
            oItem.Left = 30
            oItem.Top = oForm.ClientHeight - 25
            oItem.Height = 19
            oItem.Enabled = False
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Update links to Cards")


            sError = "Adding a Verify button"
            oItem = oForm.Items.Add("verify", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 100
            oItem.Left = 250
            oItem.Top = oForm.ClientHeight - 25
            oItem.Height = 19
            oItem.Enabled = False
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Verify Files")

            sError = "Adding a DeleteDoubles button"
            oItem = oForm.Items.Add("deldupl", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 100
            oItem.Left = 360
            oItem.Top = oForm.ClientHeight - 25
            oItem.Height = 19
            oItem.Enabled = False
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Delete duplicates")

            sError = "Adding an Change password button"
            ' On the top row, Change Password sits at 30. Measured from the right edge come the
            ' Password label at ClientWidth - 130, the password box at ClientWidth - 240 (added
            ' last) and Login at ClientWidth - 315, each 10 pixels apart.
            oItem = oForm.Items.Add("ch_pass", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 100
            oItem.Left = 30
            oItem.Top = iTop
            oItem.Height = 19
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Change Password")

            sError = "Adding login button"
            oItem = oForm.Items.Add("login", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 30 - 100 - 10 - 100 - 10 - 65
            oItem.Top = iTop
            oItem.Height = 19
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Login")


            sError = "Adding a Password Static Text items"
            oItem = oForm.Items.Add("Static1", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Left = oForm.ClientWidth - 30 - 100
            oItem.Width = 100
            oItem.Top = iTop
            oItem.Height = 19
            oItem.LinkTo = "pass"
            Dim oStatic As SAPbouiCOM.StaticText
            oStatic = oItem.Specific
            oStatic.Caption = oLng("password", "Password")

            sError = "Adding controls for shared documents folder"
            ' On the second row, the folder box starts at 50, where the 20-pixel browse button at
            ' 30 ends. Its width of ClientWidth - 230 makes it end at ClientWidth - 180, where its
            ' label starts.
            oItem = oForm.Items.Add("share", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Left = 50
            oItem.Width = oForm.ClientWidth - 230
            oItem.Top = iTop + iRowStep
            oItem.Height = 19
            Dim oEdit As SAPbouiCOM.EditText
            oEdit = oItem.Specific
            oEdit.String = oConfigTable.ShareFolder

            oItem = oForm.Items.Add("Static2", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Left = oForm.ClientWidth - 30 - 150
            oItem.Width = 150
            oItem.Top = iTop + iRowStep
            oItem.Height = 19
            oItem.LinkTo = "share"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("share", "Shared Documents folder")

            oItem = oForm.Items.Add("browse", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 20
            oItem.Left = 30
            oItem.Top = iTop + iRowStep
            oItem.Height = 19
            oButton = oItem.Specific
            oButton.Caption = "..."

            ' On the third row, adddesc is right-aligned and usenum sits 300 + 10 pixels further
            ' left. SetBound links each check box to the user data source of the same name, and
            ' Checked is true only when the stored flag is exactly Y.
            oItem = oForm.Items.Add("adddesc", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 300
            oItem.Left = oForm.ClientWidth - 30 - 300
            oItem.Top = iTop + 2 * iRowStep
            oItem.Height = 19
            oCheckBox = oItem.Specific
            oCheckBox.DataBind.SetBound(True, "", "adddesc")
            oCheckBox.Caption = oLng("desc", "Add Description before scan")
            oCheckBox.Checked = (oConfigTable.AddDesc = "Y")

            oItem = oForm.Items.Add("usenum", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 300
            oItem.Left = oForm.ClientWidth - 30 - 300 - 10 - 300
            oItem.Top = iTop + 2 * iRowStep
            oItem.Height = 19
            oCheckBox = oItem.Specific
            oCheckBox.DataBind.SetBound(True, "", "usenum")
            oCheckBox.Caption = oLng("usenum", "Use field Number from OJDT table")
            oCheckBox.Checked = (oConfigTable.UseNum = "Y")

            sError = "Adding grid control"
            ' The first grid's object is kept in oGrid for the column setup below, and single
            ' selection mode allows one selected row at a time.
            oItem = oForm.Items.Add("Matrix1", SAPbouiCOM.BoFormItemTypes.it_GRID)
            oItem.Left = 15
            oItem.Width = 620
            ' Rows are offsets of iTop in steps of iRowStep. This grid starts at 15 + 3 * 29 = 102, and
            ' its buttons sit directly below at 102 + 160 = 262.
            oItem.Top = iTop + 3 * iRowStep
            oItem.Height = 160
            oGrid = oItem.Specific
            oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single


            sError = "Adding an Add button"
            ' The four grid buttons under Matrix1 run right to left as Delete, Add, Import and
            ' Export, each 65 wide with 10-pixel gaps. For example, Import's Left of ClientWidth -
            ' 25 - 195 - 20 leaves its right edge 10 pixels short of Add.
            oItem = oForm.Items.Add("add", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 25 - 2 * oItem.Width - 10
            oItem.Top = iTop + 3 * iRowStep + 160
            oItem.Height = 19
            oItem.Enabled = False
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Add")

            sError = "Adding a Delete button"
            oItem = oForm.Items.Add("delete", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 25 - oItem.Width
            oItem.Top = iTop + 3 * iRowStep + 160
            oItem.Height = 19
            oItem.Enabled = False
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Delete")

            sError = "Adding an import button"
            oItem = oForm.Items.Add("import", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 25 - 3 * oItem.Width - 20
            oItem.Top = iTop + 3 * iRowStep + 160
            oItem.Height = 19
            oItem.Enabled = False
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Import")

            sError = "Adding a export button"
            oItem = oForm.Items.Add("Export", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 25 - 4 * oItem.Width - 30
            oItem.Top = iTop + 3 * iRowStep + 160
            oItem.Height = 19
            oItem.Enabled = False
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Export")

            sError = "Adding a caption for a hide buttons table"
            ' This caption for the second grid sits one row step below the first grid's buttons.
            oItem = oForm.Items.Add("btnhide", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 510
            oItem.Left = oForm.ClientWidth - 510 - 30
            oItem.Top = iTop + 4 * iRowStep + 160
            oItem.Height = 20
            oStatic = oItem.Specific
            oStatic.Caption = oLng(oItem.UniqueID, "Hide Syletor buttons from forms by user")

            sError = "Adding grid control for FormsHideButton"
            ' The second grid sits two row steps below the first grid's buttons and is 110 tall,
            ' so its Add and Delete buttons use the first pair's Lefts with 110 added to Top.
            oItem = oForm.Items.Add("Matrix2", SAPbouiCOM.BoFormItemTypes.it_GRID)
            oItem.Left = 15
            oItem.Width = 620
            oItem.Top = iTop + 5 * iRowStep + 160
            oItem.Height = 110
            oGridHideButtons = oItem.Specific
            oGridHideButtons.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single

            sError = "Adding an Add button"
            oItem = oForm.Items.Add("add2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 25 - 2 * oItem.Width - 10
            oItem.Top = iTop + 5 * iRowStep + 160 + 110
            oItem.Height = 19
            oItem.Enabled = False
            oButton = oItem.Specific
            ' add2 and delete2 reuse the add and delete language keys, so they show the same
            ' captions as the first pair.
            oButton.Caption = oLng("add", "Add")

            sError = "Adding a Delete button"
            oItem = oForm.Items.Add("delete2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 25 - oItem.Width
            oItem.Top = iTop + 5 * iRowStep + 160 + 110
            oItem.Height = 19
            oItem.Enabled = False
            oButton = oItem.Specific
            oButton.Caption = oLng("delete", "Delete")

            ' Three info lines show the executable path, the product version and the assembly
            ' version, each spanning the client width minus 30 pixels on either side.
            oItem = oForm.Items.Add("fullpath", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = oForm.ClientWidth - 60
            oItem.Left = oForm.ClientWidth - oItem.Width - 30
            ' Info lines follow at 464, 493 and 522, each one iRowStep lower than the last.
            oItem.Top = iTop + 6 * iRowStep + 160 + 110
            oItem.Height = 20
            oStatic = oItem.Specific
            oStatic.Caption = "Full Path : " + System.Windows.Forms.Application.ExecutablePath

            oItem = oForm.Items.Add("version", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = oForm.ClientWidth - 60
            oItem.Left = oForm.ClientWidth - oItem.Width - 30
            oItem.Top = iTop + 7 * iRowStep + 160 + 110
            oItem.Height = 19
            oStatic = oItem.Specific
            oStatic.Caption = "Current Version : " + System.Windows.Forms.Application.ProductVersion

            oItem = oForm.Items.Add("dllver", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = oForm.ClientWidth - 60
            oItem.Left = oForm.ClientWidth - oItem.Width - 30
            oItem.Top = iTop + 8 * iRowStep + 160 + 110
            oItem.Height = 20
            oStatic = oItem.Specific
            ' The add-on's own assembly is the program itself (sydalin.exe), as in the full path above.
            Dim oAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(System.Windows.Forms.Application.ExecutablePath)
            ' The version shown is taken from the name of the assembly loaded from the executable
            ' path, not from ProductVersion above.
            Dim oVersion As Version = oAssembly.GetName().Version
            oStatic.Caption = "Current oAssembly Version : " + oVersion.ToString

            sError = "Adding Column items to the properties Grid"
            ' Columns are built only after both grids exist and before the enable rules below
            ' touch Matrix1.
            BuildColumns()

            sError = "Adding Column items to the FormHideButtons Grid"
            BuildFormsHideButtonsGrid()
            ' An empty UserPass enables every restricted control. With a password set, Matrix1,
            ' both add and delete pairs, db, adddesc and the maintenance buttons are disabled,
            ' while import, Export and usenum stay enabled.
            Dim sTemp As String = oConfigTable.UserPass

            If sTemp = "" Then
                oItem = oForm.Items.Item("Matrix1")
                oItem.Enabled = True
                oItem = oForm.Items.Item("add")
                oItem.Enabled = True
                oItem = oForm.Items.Item("delete")
                oItem.Enabled = True
                oItem = oForm.Items.Item("import")
                oItem.Enabled = True
                oItem = oForm.Items.Item("Export")
                oItem.Enabled = True
                oItem = oForm.Items.Item("add2")
                oItem.Enabled = True
                oItem = oForm.Items.Item("delete2")
                oItem.Enabled = True

                oItem = oForm.Items.Item("db")
                oItem.Enabled = True
                oItem = oForm.Items.Item("adddesc")
                oItem.Enabled = True
                oItem = oForm.Items.Item("usenum")
                oItem.Enabled = True
                oItem = oForm.Items.Item("deldupl")
                oItem.Enabled = True
                oItem = oForm.Items.Item("verify")
                oItem.Enabled = True
                oItem = oForm.Items.Item("upid")
                oItem.Enabled = True
            Else
                oItem = oForm.Items.Item("Matrix1")
                oItem.Enabled = False
                oItem = oForm.Items.Item("add")
                oItem.Enabled = False
                oItem = oForm.Items.Item("delete")
                oItem.Enabled = False
                oItem = oForm.Items.Item("import")
                oItem.Enabled = True
                oItem = oForm.Items.Item("Export")
                oItem.Enabled = True
                oItem = oForm.Items.Item("add2")
                oItem.Enabled = False
                oItem = oForm.Items.Item("delete2")
                oItem.Enabled = False

                oItem = oForm.Items.Item("db")
                oItem.Enabled = False
                oItem = oForm.Items.Item("usenum")
                oItem.Enabled = True
                oItem = oForm.Items.Item("adddesc")
                oItem.Enabled = False
                oItem = oForm.Items.Item("deldupl")
                oItem.Enabled = False
                oItem = oForm.Items.Item("verify")
                oItem.Enabled = False
                oItem = oForm.Items.Item("upid")
                oItem.Enabled = False
            End If

            sError = "Adding password box"
            ' The password box is added last with an empty string, and sPassTmp is cleared with
            ' it, so a freshly built form starts with no entered password.
            oItem = oForm.Items.Add("pass", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Left = oForm.ClientWidth - 30 - 100 - 10 - 100
            oItem.Width = 100
            oItem.Top = iTop
            oItem.Height = 19
            oPass = oItem.Specific
            oPass.String = ""
            sPassTmp = ""

        Catch ex As Exception
            ' A failure stops the layout at that stage; the user sees the message in the status
            ' bar, and the log gets the stage label from sError.
            oAppSBO.SetStatusBarMessage("Error : " + ex.Message)

            LogInfo("Error in sub ConfigForm::LoadRegular: " + sError + " : " + ex.Message)

        End Try
    End Sub

End Class
End Namespace
