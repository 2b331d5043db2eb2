' Builds and lays out the SAP Business One ScanDocs form, which lists documents in a grid above a
' row of image buttons. LoadRegular first reuses an open form with that unique ID. Otherwise it
' creates one, sizes it from the stored configuration, and adds buttons whose set depends on
' configuration flags. It then adds the OK and Close buttons, a linked-documents checkbox and the
' grid, and calls BuildColumns. BuildColumns must run after oGrid is assigned, because it creates
' the form's ScanDocs data table, binds it to the grid and then configures grid columns by name.
' Both methods report failures to the status bar and the log instead of raising them.
Imports System.Windows.Forms
Imports System.IO
Imports System.Drawing.Imaging

Namespace sydalin
Partial Friend Class DocsForm

    Private WithEvents oCompany As SAPbouiCOM.Company
    Private WithEvents oAppSBO As SAPbouiCOM.Application
    Private oContextMenu As System.Windows.Forms.ContextMenu
    Private oRelatedForm As SAPbouiCOM.Form

    ''' <summary>
    ''' Declared WithEvents so that events raised by the form can be handled by this class;
    ''' LoadRegular points it either at an already open ScanDocs form or at a newly created one.
    ''' </summary>
    Private WithEvents oForm As SAPbouiCOM.Form
    Private oGrid As SAPbouiCOM.Grid
    ''' <summary>
    ''' Created and bound to oGrid by BuildColumns; the grid's columns come from this table, so the
    ''' rows shown in the grid are the rows of this table.
    ''' </summary>
    Private oDataTable As SAPbouiCOM.DataTable

    Private oConfig As SyletorInterfaceConfig
    Private oConfigTable As ConfigTable
    Private oLng As TransTable
    Private sSyletorDB As String
    Private oHandler As SBOHandler
    Private pForm As EmailForm
    Private oCheckBox As SAPbouiCOM.CheckBox

    Private Declare Auto Function LoadLibrary Lib "kernel32" (ByVal LibFilePath As String) As Int32
    Private Declare Function GetLastError Lib "kernel32" Alias "GetLastError" () As Long
    Private Declare Function GetProcAddress Lib "kernel32" (ByVal ModuleHandle As Int32, ByVal ProcName As String) As Int32
    Private Declare Function FreeLibrary Lib "kernel32" Alias "FreeLibrary" (ByVal ModuleHandle As Int32) As Int32

    ''' <summary>
    ''' Builds the form only once: if a form with unique ID ScanDocs is already open, it is reused
    ''' as is and nothing else runs. sFuncName is updated before each step so that the log line
    ''' written on failure names the step that threw.
    ''' </summary>
    Private Sub LoadRegular()
        Dim sFuncName As String = ""
        Try
            sFuncName = "Search for oForm"
            Dim cnt As Integer
            ' Scans the open forms by index; on a match the method returns at once, leaving the
            ' existing items, grid and data table untouched.
            For cnt = 0 To oAppSBO.Forms.Count - 1
                If oAppSBO.Forms.Item(cnt).UniqueID = "ScanDocs" Then
                    oForm = oAppSBO.Forms.Item(cnt)
                    Exit Sub
                End If
            Next

            sFuncName = "Add a new form oForm"
            Dim boCreationParams As SAPbouiCOM.FormCreationParams
            ' The creation params give the form a fixed border and use ScanDocs as both unique ID
            ' and form type, the same ID the search above looks for.
            boCreationParams = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
            boCreationParams.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Fixed
            boCreationParams.UniqueID = "ScanDocs"
            boCreationParams.FormType = "ScanDocs"
            Try
                'If running translation, form might already be loaded
                oForm = oAppSBO.Forms.Item("ScanDocs")
            Catch ex As Exception
                oForm = oAppSBO.Forms.AddEx(boCreationParams)
            End Try
            ' The params object is only needed for AddEx, so it is handed to KillObject as soon as
            ' the form exists.
            KillObject(boCreationParams)

            ' One-character user data source that the Show checkbox is bound to further down; it
            ' has to exist before SetBound is called.
            oForm.DataSources.UserDataSources.Add("ChShow", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)

            sFuncName = "Set the oForm properties"

            Dim dDesktopWidth As Double
            Dim dDesktopHeight As Double

            ' The stored position uses -1 for Left and Top and 0 for Width and Height to mean the
            ' value was never set.
            Dim rFormPos As Rectangle = oConfigTable.ScanDocsFormPos

            oForm.Title = oLng(oForm.UniqueID, "Scanned Documents")
            dDesktopWidth = oAppSBO.Desktop.Width
            dDesktopHeight = oAppSBO.Desktop.Height

            ' Each unset value falls back to a third of the desktop size; e.g. on a 1200 x 900
            ' desktop with nothing stored, the form is placed at left 400, top 300 and sized 400 x
            ' 300.
            oForm.Left = IIf(rFormPos.Left = -1, dDesktopWidth / 3, rFormPos.Left)
            oForm.Width = IIf(rFormPos.Width = 0, dDesktopWidth / 3, rFormPos.Width)
            oForm.Top = IIf(rFormPos.Top = -1, dDesktopHeight / 3, rFormPos.Top)
            oForm.Height = IIf(rFormPos.Height = 0, dDesktopHeight / 3, rFormPos.Height)

            Dim boolAllowLink As Boolean
            Dim iLeft As Int64
            Dim oButton As SAPbouiCOM.Button
            Dim oItem As SAPbouiCOM.Item
            Dim sPath As String

            ' Only the exact value Y enables folder links; any other value, including an empty
            ' one, gives the single Add button layout.
            If oConfigTable.AllowFolderLink("") = "Y" Then
                boolAllowLink = True
            Else
                boolAllowLink = False
            End If
            ' iLeft is the x position of the next image button. Each button is 45 wide and iLeft
            ' grows by 51, leaving a 6-pixel gap. Every button sits at ClientHeight - 51, so its
            ' bottom edge is 6 pixels above the form's bottom.
            iLeft = 20
            sPath = ""

            ' Without folder links there is one add button with ID add; with them there are two,
            ' addFile and folder, which shifts every following image button 51 pixels to the
            ' right.
            If boolAllowLink = False Then
                sFuncName = "Adding an Add button"
                oItem = oForm.Items.Add("add", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                oItem.Left = iLeft
                oItem.Width = 45
                oItem.Top = oForm.ClientHeight - 51
                oItem.Height = 45
                oButton = oItem.Specific
                oButton.Type = SAPbouiCOM.BoButtonTypes.bt_Image
                ' Button images are files in the application's startup folder. A missing file is
                ' recreated from the embedded resource before the path is assigned; an existing
                ' file is used as it is, not overwritten.
                sPath = Application.StartupPath & "\upaddfile.png"
                If Not File.Exists(sPath) Then

                    My.Resources.upaddfile.Save(sPath)
                End If
                oButton.Image = sPath
            Else
                sFuncName = "Adding an Add button"
                oItem = oForm.Items.Add("addFile", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                oItem.Left = iLeft
                oItem.Width = 45
                oItem.Top = oForm.ClientHeight - 51
                oItem.Height = 45
                oButton = oItem.Specific
                oButton.Type = SAPbouiCOM.BoButtonTypes.bt_Image

                sPath = Application.StartupPath & "\upaddfile.png"
                If Not File.Exists(sPath) Then

                    My.Resources.upaddfile.Save(sPath)
                End If
                oButton.Image = sPath

                sFuncName = "Adding an Add button"
                oItem = oForm.Items.Add("folder", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                iLeft = iLeft + 51
                oItem.Left = iLeft
                oItem.Width = 45
                oItem.Top = oForm.ClientHeight - 51
                oItem.Height = 45
                oButton = oItem.Specific
                oButton.Type = SAPbouiCOM.BoButtonTypes.bt_Image
                sPath = Application.StartupPath & "\upaddfolder.png"
                If Not File.Exists(sPath) Then

                    My.Resources.upaddfolder.Save(sPath)
                End If
                oButton.Image = sPath
            End If


            Dim boolAllowDelete As Boolean
            If oConfigTable.AllowDeleteFiles("") = "Y" Then
                boolAllowDelete = True
            Else
                boolAllowDelete = False
            End If

            ' With folder links and delete both enabled, the buttons land at 20 (addFile), 71
            ' (folder), 122 (delete), 173 (preview), 224 (print), 275 (email) and 326 (sign). With
            ' neither, they land at 20 (add), 71 (preview), 122 (print), 173 (email) and 224
            ' (sign).
            If boolAllowDelete = True Then
                sFuncName = "Adding a Delete button"
                oItem = oForm.Items.Add("delete", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                iLeft = iLeft + 51
                oItem.Left = iLeft
                oItem.Width = 45
                oItem.Top = oForm.ClientHeight - 51
                oItem.Height = 45
                ' LinkTo points at whichever button precedes this one in the row: folder when
                ' folder links are enabled, add otherwise.
                oItem.LinkTo = If(boolAllowLink, "folder", "add")
                oButton = oItem.Specific
                oButton.Type = SAPbouiCOM.BoButtonTypes.bt_Image
                sPath = Application.StartupPath & "\updelete.png"
                If Not File.Exists(sPath) Then
                    My.Resources.updelete.Save(sPath)
                End If
                oButton.Image = sPath
            End If

            sFuncName = "Adding a View button"
            oItem = oForm.Items.Add("preview", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            iLeft = iLeft + 51
            oItem.Left = iLeft
            oItem.Width = 45
            oItem.Top = oForm.ClientHeight - 51
            oItem.Height = 45
            oItem.LinkTo = "delete"
            oButton = oItem.Specific
            oButton.Type = SAPbouiCOM.BoButtonTypes.bt_Image
            sPath = Application.StartupPath & "\upview.png"
            If Not File.Exists(sPath) Then
                My.Resources.upview.Save(sPath)
            End If
            oButton.Image = sPath

            sFuncName = "Adding a Print button"
            oItem = oForm.Items.Add("print", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            iLeft = iLeft + 51
            oItem.Left = iLeft
            oItem.Width = 45
            oItem.Top = oForm.ClientHeight - 51
            oItem.Height = 45
            oItem.LinkTo = "preview"
            oButton = oItem.Specific
            oButton.Type = SAPbouiCOM.BoButtonTypes.bt_Image
            sPath = Application.StartupPath & "\upprint.png"
            If Not File.Exists(sPath) Then

                My.Resources.upprint.Save(sPath)
            End If
            oButton.Image = sPath

            '2011.09.22 Add a Mail button 
            sFuncName = "Adding a e-mail button"
            oItem = oForm.Items.Add("email", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            iLeft = iLeft + 51
            oItem.Left = iLeft
            oItem.Width = 45
            oItem.Top = oForm.ClientHeight - 51
            oItem.Height = 45
            oItem.LinkTo = "print"
            oButton = oItem.Specific
            oButton.Type = SAPbouiCOM.BoButtonTypes.bt_Image
            sPath = Application.StartupPath & "\upattach.png"
            If Not File.Exists(sPath) Then

                My.Resources.upattach.Save(sPath)
            End If
            oButton.Image = sPath

            sFuncName = "Adding a sign button"
            oItem = oForm.Items.Add("sign", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            iLeft = iLeft + 51
            oItem.Left = iLeft
            oItem.Width = 45
            oItem.Top = oForm.ClientHeight - 51
            oItem.Height = 45
            oItem.LinkTo = "email"
            oButton = oItem.Specific
            oButton.Type = SAPbouiCOM.BoButtonTypes.bt_Image
            sPath = Application.StartupPath & "\upsign.png"
            If Not File.Exists(sPath) Then

                My.Resources.upsign.Save(sPath)
            End If
            oButton.Image = sPath

            sFuncName = "Adding an OK button"
            ' Item IDs 1 and 2 are the IDs SAP Business One uses for a form's OK and Cancel
            ' buttons. Both are placed from the right edge, so with a client width of 800 OK sits
            ' at 749 and Close at 698. iLeft is still advanced here but no longer decides any
            ' position.
            oItem = oForm.Items.Add("1", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            iLeft = iLeft + 51
            oItem.Left = oForm.ClientWidth - 51
            oItem.Width = 45
            oItem.Top = oForm.ClientHeight - 51
            oItem.Height = 45
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "OK")


            sFuncName = "Adding an Cancel button"
            oItem = oForm.Items.Add("2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            iLeft = iLeft + 51
            oItem.Left = oForm.ClientWidth - 102
            oItem.Width = 45
            oItem.Top = oForm.ClientHeight - 51
            oItem.Height = 45
            oItem.LinkTo = "1"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Close")

            sFuncName = "Adding a CheckBox Dependencies "
            oItem = oForm.Items.Add("Show", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            iLeft = iLeft + 51
            oItem.Width = 145
            ' The checkbox is right-aligned too, 51 * 3 + 145 = 298 pixels from the right edge;
            ' with a client width of 800 it spans 502 to 647, left of the Close button at 698.
            oItem.Left = oForm.ClientWidth - 51 * 3 - 145
            oItem.Top = oForm.ClientHeight - 51
            oItem.Height = 45

            oCheckBox = CType(oItem.Specific, SAPbouiCOM.CheckBox)
            ' Bound to the ChShow user data source added earlier, so the checkbox value is held in
            ' the form's data sources.
            oCheckBox.DataBind.SetBound(True, "", "ChShow")
            oCheckBox.Caption = oLng.Item(oItem.UniqueID, "Show Linked Documents")

            sFuncName = "Adding grid control"
            ' The grid fills the width minus 20 pixels on each side and the height above the
            ' button row.
            oItem = oForm.Items.Add("doc_grid", SAPbouiCOM.BoFormItemTypes.it_GRID)
            oItem.Left = 20
            oItem.Width = oForm.ClientWidth - 40
            oItem.Top = 5
            oItem.Height = oForm.ClientHeight - 55

            oGrid = oItem.Specific
            oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single

            oItem.BackColor = 15924476

            sFuncName = "BuildColumns"
            ' Must follow the assignment of oGrid, because BuildColumns binds its data table to
            ' oGrid and then configures columns through it.
            BuildColumns()
            oGrid.Columns.Item("Code").Visible = False
            oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single
            ' Resizing after BuildColumns lets the column widths follow the captions set there.
            oGrid.AutoResizeColumns()
            ' The initial checked state comes from the ShowLinkedDocs configuration value; only Y
            ' checks it.
            If oConfigTable.ShowLinkedDocs("") = "Y" Then
                oCheckBox.Checked = True
            Else
                oCheckBox.Checked = False
            End If


        Catch ex As Exception
            ' Failures are not rethrown. The user sees a short status bar message, and the log
            ' line carries sFuncName, the last step reached.
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short)

            LogInfo("Error in sub DocsForm::LoadRegular: " & sFuncName & " : " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Defines the grid's data through a form data table. The grid's columns are created from the
    ''' table's columns when the table is assigned to oGrid.DataTable, so the per-column settings
    ''' can only follow that assignment.
    ''' </summary>
    Private Sub BuildColumns()
        ' Any error jumps to ErrHandler, so columns not yet configured at that point keep the
        ' grid's default settings.
        On Error GoTo ErrHandler

        Dim oNewColumn As SAPbouiCOM.DataColumn
        Dim oGridColumn As SAPbouiCOM.GridColumn
        ' The table is registered on the form under the name ScanDocs and starts empty. Every
        ' column is alphanumeric with size 254 except Date, which is typed as a date.
        oDataTable = oForm.DataSources.DataTables.Add("ScanDocs")
        oDataTable.Clear()

        oNewColumn = oDataTable.Columns.Add("Code", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oNewColumn = oDataTable.Columns.Add("DocNumber", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oNewColumn = oDataTable.Columns.Add("Path", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oNewColumn = oDataTable.Columns.Add("DocTable", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oNewColumn = oDataTable.Columns.Add("Remarks", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oNewColumn = oDataTable.Columns.Add("Description", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oNewColumn = oDataTable.Columns.Add("Date", SAPbouiCOM.BoFieldsType.ft_Date, 254)
        oNewColumn = oDataTable.Columns.Add("Time", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oNewColumn = oDataTable.Columns.Add("UserName", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oNewColumn = oDataTable.Columns.Add("Type", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oNewColumn = oDataTable.Columns.Add("Signs", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oNewColumn = oDataTable.Columns.Add("HiddenPath", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)

        ' Assigning the table produces one grid column per data column with the same name, which
        ' the lookups by name below rely on.
        oGrid.DataTable = oDataTable

        ' Code, DocNumber, Type and HiddenPath are hidden in the grid but stay in the table, so
        ' each row still carries their values. Code and DocNumber get fixed captions; the other
        ' captions go through oLng with the column's ID and the English text.
        oGridColumn = oGrid.Columns.Item("Code")
        oGridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oGridColumn.TitleObject.Caption = "Code"
        oGridColumn.Visible = False

        oGridColumn = oGrid.Columns.Item("DocNumber")
        oGridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oGridColumn.TitleObject.Caption = "Document Number"
        oGridColumn.Visible = False

        oGridColumn = oGrid.Columns.Item("Path")
        oGridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oGridColumn.TitleObject.Caption = oLng(oGridColumn.UniqueID, "Path")
        ' When HiddenPath is Y, the visible Path column is read-only; any other value lets users
        ' edit it.
        If oConfigTable.HiddenPath("") = "Y" Then
            oGridColumn.Editable = False
        Else
            oGridColumn.Editable = True
        End If

        oGridColumn = oGrid.Columns.Item("DocTable")
        oGridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oGridColumn.TitleObject.Caption = oLng(oGridColumn.UniqueID, "Document Table")
        oGridColumn.Visible = True

        oGridColumn = oGrid.Columns.Item("Remarks")
        oGridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oGridColumn.TitleObject.Caption = oLng(oGridColumn.UniqueID, "Remarks")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("Description")
        oGridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oGridColumn.TitleObject.Caption = oLng(oGridColumn.UniqueID, "Description")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("Date")
        oGridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oGridColumn.TitleObject.Caption = oLng(oGridColumn.UniqueID, "Date")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("Time")
        oGridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oGridColumn.TitleObject.Caption = oLng(oGridColumn.UniqueID, "Time")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("UserName")
        oGridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oGridColumn.TitleObject.Caption = oLng(oGridColumn.UniqueID, "User")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("Type")
        oGridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oGridColumn.TitleObject.Caption = oLng(oGridColumn.UniqueID, "Type")
        oGridColumn.Visible = False

        Dim oGridSignsAdded As SAPbouiCOM.GridColumn
        oGridSignsAdded = oGrid.Columns.Item("Signs")
        oGridSignsAdded.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oGridSignsAdded.TitleObject.Caption = oLng(oGridSignsAdded.UniqueID, "Signs")
        oGridSignsAdded.Editable = True

        Dim oFullPath As SAPbouiCOM.GridColumn
        ' Carries the same caption as Path but is never shown.
        oFullPath = oGrid.Columns.Item("HiddenPath")
        oFullPath.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oFullPath.TitleObject.Caption = oLng(oFullPath.UniqueID, "Path")
        oFullPath.Visible = False

        ' Ends normal completion here so it does not fall into the error handler.
        Exit Sub
ErrHandler:
        ' Reports through the status bar and the log like LoadRegular does, but reads
        ' Err.Description because this method uses On Error rather than Try.
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short)
        LogInfo("Error in sub DocsForm::BuildColumns: " & Err.Description)

    End Sub
End Class
End Namespace
