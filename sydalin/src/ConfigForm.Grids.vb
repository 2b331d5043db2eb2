' Builds the two grids of the configuration form and checks whether a user code is known to the
' company database. Each grid builder creates a named DataTable on the form, adds every column as
' a 254-character alphanumeric field, and binds it to its grid. It then recasts each grid column
' as an edit box, check box or combo box, taking its caption from oLng. Combo columns get their
' choices from AddItemsToCombo, or from the rows of oConfig.ConfigDataTable through
' AddFormsToCombo. IsUserExists queries OUSR through SqlClient when bSQL is True, and through ODBC
' otherwise.
Imports SAPbouiCOM
Imports System.Data.Odbc
Namespace sydalin
Partial Public Class ConfigForm

#Region "Grid Procedures"

    ''' <summary>
    ''' Sets up the HideButtons grid, in which each row pairs a user with a form name; both cells
    ''' are combo boxes.
    ''' </summary>
    Private Sub BuildFormsHideButtonsGrid()
        ' Any failure jumps to ErrHandle. Setup then stops where it failed, so later columns keep
        ' the type and caption they got when the table was bound.
        On Error GoTo ErrHandle
        Dim oCombo As SAPbouiCOM.ComboBoxColumn
        Dim oColumn As SAPbouiCOM.DataColumn
        Dim oGridColumn As SAPbouiCOM.GridColumn
        Dim sFuncName As String = ""


        ' The new table is kept in oDTHideButtons, so later code can read the grid's rows without
        ' going through the grid.
        oDTHideButtons = oForm.DataSources.DataTables.Add("HideButtons")

        oColumn = oDTHideButtons.Columns.Add("UserName", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDTHideButtons.Columns.Add("FormName", BoFieldsType.ft_AlphaNumeric, 254)


        ' The grid makes its columns from the DataTable when it is bound, so Columns.Item can only
        ' find "UserName" and "FormName" after this assignment.
        oGridHideButtons.DataTable = oDTHideButtons

        oGridColumn = oGridHideButtons.Columns.Item("UserName")
        oGridColumn.Type = BoGridColumnType.gct_ComboBox
        oGridColumn.TitleObject.Caption = oLng.Item("username", "User Name")
        ' The ComboBoxColumn is taken after the column type is switched, so that combo-only
        ' settings such as DisplayType and ValidValues apply to it.
        oCombo = oGridHideButtons.Columns.Item("UserName")
        ' cdt_Value shows the stored value in the cell rather than its description.
        oCombo.DisplayType = BoComboDisplayType.cdt_Value
        AddItemsToCombo(oCombo)

        oGridColumn = oGridHideButtons.Columns.Item("FormName")
        oGridColumn.Type = BoGridColumnType.gct_ComboBox
        oGridColumn.TitleObject.Caption = oLng.Item("FormName", "Form Name")
        oCombo = oGridHideButtons.Columns.Item("FormName")
        oCombo.DisplayType = BoComboDisplayType.cdt_Value
        ' Filled from the configured forms. With cdt_Value, each cell shows the form Name that
        ' AddFormsToCombo adds as the value.
        AddFormsToCombo(oCombo)

        Exit Sub
' Errors are reported in the status bar and the log, and are not raised to the caller. sFuncName
' adds nothing to the log text because it is never changed from "".
ErrHandle:
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description)
        LogInfo("Error in sub DocsForm::BuildFormsHideButtonsGrid: " & sFuncName & " : " & Err.Description)
    End Sub


    ''' <summary>
    ''' Builds the main settings grid: one row per user, with a hidden Code column, a user combo,
    ''' check box flags and editable text settings.
    ''' </summary>
    Private Sub BuildColumns()
        On Error GoTo ErrHandle
        Dim oCombo As SAPbouiCOM.ComboBoxColumn
        Dim oEditText As SAPbouiCOM.EditTextColumn
        Dim oColumn As SAPbouiCOM.DataColumn
        Dim oGridColumn As SAPbouiCOM.GridColumn
        Dim sFuncName As String = ""


        ' All 26 columns are alphanumeric, check box ones included, so every flag and setting is
        ' held as text of up to 254 characters.
        oDataTable = oForm.DataSources.DataTables.Add("SmadSet")

        oColumn = oDataTable.Columns.Add("Code", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("UserName", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("AllowFileName", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("AllowFolderLink", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("AllowDeleteFiles", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("AllowCheckExist", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("AllowCheckTrans", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("AllowAddInfo", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("ToShare", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("PathToXML", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("PathToSendXML", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("IP", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("Port", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("Channel", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("SignerPath", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("AllowAddDesc", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("Timeout", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("AutoArrange", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("AllowAutoScan", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("BaseEntry", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("TmpFldr", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("HiddenPath", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("HideMenu", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("ShowScanMsg", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("ShowLinkedDocs", BoFieldsType.ft_AlphaNumeric, 254)
        oColumn = oDataTable.Columns.Add("ShowCopyLinkedDocs", BoFieldsType.ft_AlphaNumeric, 254)


        ' Binding here creates one grid column for each DataTable column in the same order. Every
        ' Columns.Item lookup below depends on the names added above.
        oGrid.DataTable = oDataTable

        ' Code stays in the table but is hidden and read-only, so it is carried with the row
        ' without the user seeing or changing it.
        oGridColumn = oGrid.Columns.Item("Code")
        oGridColumn.Type = BoGridColumnType.gct_EditText
        oGridColumn.TitleObject.Caption = "Code"
        oGridColumn.Editable = False
        oGridColumn.Visible = False

        oGridColumn = oGrid.Columns.Item("UserName")
        oGridColumn.Type = BoGridColumnType.gct_ComboBox
        oGridColumn.TitleObject.Caption = oLng.Item("username", "User Name")
        oCombo = oGrid.Columns.Item("UserName")
        oCombo.DisplayType = BoComboDisplayType.cdt_Value
        AddItemsToCombo(oCombo)

        oGridColumn = oGrid.Columns.Item("AllowFileName")
        oGridColumn.Type = BoGridColumnType.gct_CheckBox
        oGridColumn.TitleObject.Caption = oLng.Item("fName", "Allow file name edit")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("AllowFolderLink")
        oGridColumn.Type = BoGridColumnType.gct_CheckBox
        oGridColumn.TitleObject.Caption = oLng.Item("fLink", "Allow folder link")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("AllowDeleteFiles")
        oGridColumn.Type = BoGridColumnType.gct_CheckBox
        oGridColumn.TitleObject.Caption = oLng.Item("fDelete", "Allow delete files")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("AllowCheckExist")
        oGridColumn.Type = BoGridColumnType.gct_CheckBox
        oGridColumn.TitleObject.Caption = oLng.Item("checkex", "Allow Check Exist")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("AllowCheckTrans")
        oGridColumn.Type = BoGridColumnType.gct_CheckBox
        oGridColumn.TitleObject.Caption = oLng.Item("checktr", "Allow Check Translation")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("AllowAddInfo")
        oGridColumn.Type = BoGridColumnType.gct_CheckBox
        oGridColumn.TitleObject.Caption = oLng.Item("chadd", "Allow Add Info")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("AllowAddDesc")
        oGridColumn.Type = BoGridColumnType.gct_CheckBox
        oGridColumn.TitleObject.Caption = oLng.Item("alldesc", "Allow Add Description")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("AllowAutoScan")
        oGridColumn.Type = BoGridColumnType.gct_CheckBox
        oGridColumn.TitleObject.Caption = oLng.Item("ascan", "Allow Autoscan")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("ToShare")
        oGridColumn.Type = BoGridColumnType.gct_CheckBox
        oGridColumn.TitleObject.Caption = oLng.Item("toShare", "Copy to shared folder")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("PathToXML")
        oGridColumn.Type = BoGridColumnType.gct_EditText
        ' The same column object is viewed as an EditTextColumn after its type is set.
        ' LinkedObjectType lf_None means the cell shows no link arrow to a business object.
        oEditText = oGridColumn
        oEditText.TitleObject.Caption = oLng.Item("XMLPath", "Path to xml file")
        oEditText.LinkedObjectType = BoLinkedObject.lf_None
        oEditText.Editable = True

        oGridColumn = oGrid.Columns.Item("PathToSendXML")
        oGridColumn.Type = BoGridColumnType.gct_EditText
        oEditText = oGridColumn
        oEditText.TitleObject.Caption = oLng.Item("SendPath", "Path to SendToERP file")
        oEditText.LinkedObjectType = BoLinkedObject.lf_None
        oEditText.Editable = True

        oGridColumn = oGrid.Columns.Item("IP")
        oGridColumn.Type = BoGridColumnType.gct_EditText
        oEditText = oGridColumn
        oEditText.TitleObject.Caption = oLng.Item("IP", "IP")
        oEditText.LinkedObjectType = BoLinkedObject.lf_None
        oEditText.Editable = True

        oGridColumn = oGrid.Columns.Item("Port")
        oGridColumn.Type = BoGridColumnType.gct_EditText
        oEditText = oGridColumn
        oEditText.TitleObject.Caption = oLng.Item("Port", "Port")
        oEditText.LinkedObjectType = BoLinkedObject.lf_None
        oEditText.Editable = True

        oGridColumn = oGrid.Columns.Item("Channel")
        oGridColumn.Type = BoGridColumnType.gct_EditText
        oEditText = oGridColumn
        oEditText.TitleObject.Caption = oLng.Item("Channel", "Channel")
        oEditText.LinkedObjectType = BoLinkedObject.lf_None
        oEditText.Editable = True

        oGridColumn = oGrid.Columns.Item("SignerPath")
        oGridColumn.Type = BoGridColumnType.gct_EditText
        oEditText = oGridColumn
        oEditText.TitleObject.Caption = oLng.Item("SigPath", "Path to Digital Signer")
        oEditText.LinkedObjectType = BoLinkedObject.lf_None
        oEditText.Editable = True

        oGridColumn = oGrid.Columns.Item("Timeout")
        oGridColumn.Type = BoGridColumnType.gct_EditText
        oEditText = oGridColumn
        oEditText.TitleObject.Caption = oLng.Item("Timeout", "Timeout")
        oEditText.LinkedObjectType = BoLinkedObject.lf_None
        oEditText.Editable = True

        oGridColumn = oGrid.Columns.Item("AutoArrange")
        oGridColumn.Type = BoGridColumnType.gct_CheckBox
        oGridColumn.TitleObject.Caption = oLng.Item("Arrange", "AutoArrange")
        oGridColumn.Editable = True

        ' Unlike the other columns, this caption is a fixed string and is not looked up through
        ' oLng.
        oGridColumn = oGrid.Columns.Item("BaseEntry")
        oGridColumn.Type = BoGridColumnType.gct_CheckBox
        oGridColumn.TitleObject.Caption = "BaseEntry"
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("TmpFldr")
        oGridColumn.Type = BoGridColumnType.gct_EditText
        oEditText = oGridColumn
        oEditText.TitleObject.Caption = oLng.Item("TmpFldr", "Temp Folder")
        oEditText.LinkedObjectType = BoLinkedObject.lf_None
        oEditText.Editable = True

        oGridColumn = oGrid.Columns.Item("HiddenPath")
        oGridColumn.Type = BoGridColumnType.gct_CheckBox
        oGridColumn.TitleObject.Caption = oLng.Item("Hidden", "Hidden Path")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("HideMenu")
        oGridColumn.Type = BoGridColumnType.gct_CheckBox
        oGridColumn.TitleObject.Caption = oLng.Item("HidMenu", "Hide Menu")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("ShowScanMsg")
        oGridColumn.Type = BoGridColumnType.gct_CheckBox
        oGridColumn.TitleObject.Caption = oLng.Item("ShowSMsg", "Show Scan Message")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("ShowLinkedDocs")
        oGridColumn.Type = BoGridColumnType.gct_CheckBox
        oGridColumn.TitleObject.Caption = oLng.Item("ShowLnks", "Show Linked Docs")
        oGridColumn.Editable = True

        oGridColumn = oGrid.Columns.Item("ShowCopyLinkedDocs")
        oGridColumn.Type = BoGridColumnType.gct_CheckBox
        oGridColumn.TitleObject.Caption = oLng.Item("ShowCopy", "Show Copy Linked Docs")
        oGridColumn.Editable = True

        Exit Sub
' As in the grid above, a failure part way through leaves the remaining columns untyped. The error
' is only reported, not rethrown.
ErrHandle:
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description)
        LogInfo("Error in sub DocsForm::BuildColumns: " & sFuncName & " : " & Err.Description)
    End Sub


    ''' <summary>
    ''' Populate combo with forms
    ''' </summary>
    Private Sub AddFormsToCombo(ByVal oColumn As SAPbouiCOM.ComboBoxColumn)
        Dim i As Integer
        ' Reads the form list from the configuration table. Each row must supply "Name" and
        ' "FormType" columns.
        Dim oRows As DataRowCollection = oConfig.ConfigDataTable.Rows

        ' An empty configuration table adds no choices and leaves the combo with no items.
        For i = 0 To oRows.Count - 1
            Try
                ' Name becomes the value and FormType the description. The empty Catch skips any
                ' row whose Add throws and goes on to the next one, so a bad row never stops the
                ' loop.
                oColumn.ValidValues.Add(oRows(i).Item("Name"), oRows(i).Item("FormType"))
            Catch ex As Exception
            End Try
        Next
     End Sub

    ''' <summary>
    ''' Returns True when OUSR has at least one row whose USER_CODE equals sUserName. Returns False
    ''' when no row matches or when the query fails.
    ''' </summary>
    Private Function IsUserExists(ByVal sUserName As String) As Boolean
        Dim oDR As SqlClient.SqlDataReader
        Dim oCommand As SqlClient.SqlCommand
        Dim oConnection As SqlClient.SqlConnection
        Dim sSQL As String = ""

        ' False is the default result, so every early Exit Function that does not set True reports
        ' that the user does not exist.
        IsUserExists = False

        ' Both the Try and the Catch of this branch end with Exit Function. Because of that, the
        ' ODBC code below runs only when bSQL is False.
        If bSQL = True Then

            oConnection = Nothing : oCommand = Nothing : oDR = Nothing
            Try
                oConnection = New SqlClient.SqlConnection(SAPConnectionString)
                oConnection.Open()
                ' This branch compares with =, the same as the ODBC
                ' branch.
                sSQL = "SELECT USER_CODE FROM OUSR where USER_CODE = @UserName"
                oCommand = New SqlClient.SqlCommand(sSQL, oConnection)
                ' A Nothing user name is sent as an empty string rather than as a null parameter.
                oCommand.Parameters.AddWithValue("@UserName", If(sUserName, ""))
                oDR = Nothing
                ' CloseConnection ties the connection to the reader, so closing the reader also
                ' closes the connection.
                oDR = oCommand.ExecuteReader(CommandBehavior.CloseConnection)
                If oDR.Read Then
                    IsUserExists = True
                End If
                oDR.Close()
                ' Clears the connection pool for this connection string, so the next open starts a
                ' fresh physical connection.
                SqlClient.SqlConnection.ClearPool(oConnection)
                ' Leaving from inside Try still runs the Finally block, so Cleanup runs on the
                ' success path too.
                Exit Function
            Catch ex As Exception
                ' On failure the user sees the message in the status bar, and the log also records
                ' the SQL text that failed.
                oAppSBO.SetStatusBarMessage("Error in sub AddItemsToCombo: " & " :" & ex.Message, BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub ConfigForm::AddItemsToCombo: " & " " & ex.Message & vbNewLine & "SQL Query : " & sSQL)
                Exit Function
            Finally
                ' Runs even when the failure came before some objects were made, so Cleanup can
                ' receive variables that are still Nothing.
                Cleanup(oDR, oCommand, oConnection)
            End Try
        End If

        Dim oODBCConnection As Odbc.OdbcConnection
        Dim oODBCCommand As Odbc.OdbcCommand
        Dim oODBCDataReader As Odbc.OdbcDataReader

        oODBCConnection = Nothing : oODBCCommand = Nothing : oODBCDataReader = Nothing
        Try
            oODBCConnection = New Odbc.OdbcConnection(SAPConnectionString)
            oODBCConnection.Open()
            ' Qualifies OUSR with the company database name in upper case; a database named
            ' "sbodemo" gives "SBODEMO.OUSR". The ? is a positional placeholder.
            sSQL = "SELECT USER_CODE FROM " + oAppSBO.Company.DatabaseName.ToUpper + ".OUSR where USER_CODE = ?"
            oODBCCommand = New Odbc.OdbcCommand(sSQL, oODBCConnection)
            ' ODBC binds parameters by position, so this single value fills the one ?. The
            ' "@UserName" name plays no part in matching.
            oODBCCommand.Parameters.AddWithValue("@UserName", If(sUserName, ""))
            oODBCDataReader = oODBCCommand.ExecuteReader(CommandBehavior.CloseConnection)
            If oODBCDataReader.Read Then
                IsUserExists = True
            End If
            oODBCDataReader.Close()
            ' Here the result comes only from whether Read found a row, since only existence is
            ' tested and the returned USER_CODE is never read.
            Exit Function
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error in sub AddItemsToCombo: " & " :" & ex.Message, BoMessageTime.bmt_Medium, True)
            LogInfo("Error in sub ConfigForm::AddItemsToCombo: " & " " & ex.Message & vbNewLine & "SQL Query : " & sSQL)
            Exit Function
        Finally
            ' Always runs, whether the query succeeded, failed, or left through Exit Function.
            Cleanup(oODBCDataReader, oODBCCommand, oODBCConnection)
        End Try
    End Function
#End Region

End Class
End Namespace
