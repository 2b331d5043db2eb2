' Finds and shows the scanned documents linked to the record on an SAP Business One form, and
' keeps form titles and indicator buttons current after a record is added or updated. For each
' form, Form2Data gives a configuration row and FindDataByConfig gives the document number and
' table name. These two values filter the ScanDocs_<company database> table, queried through
' SqlClient when bSQL is set and through ODBC otherwise. The routines share class-level state:
' bAllowCheckExist, bSQL, sConStr, oGrid and oDataTable. HaveScans only tests whether rows exist,
' while GetDataFromDataSource copies every matching row into oDataTable.
Option Explicit On
Imports SAPbouiCOM
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.Odbc

Namespace sydalin
Partial Public Class SBOHandler


    ''' <summary>
    ''' Returns True only when the form type name exactly equals one of the seventeen names listed;
    ''' any other name, including an empty one, gives False.
    ''' </summary>
    Public Shared Function IsFromA1(sFormName As String) As Boolean
        If sFormName = "A1SALE_ProjectForm" Or sFormName = "A1RENT_SiteForm" Or sFormName = "A1SALE_BuildingForm" Or sFormName = "A1SALE_FloorForm" Or sFormName = "A1SALE_AssetForm" Or sFormName = "A1SALE_PriceListForm" Or
           sFormName = "A1SALE_ContractForm" Or sFormName = "A1SALE_AdditionForm" Or sFormName = "A1SALE_Specification" Or sFormName = "A1RENT_BuildingForm" Or sFormName = "A1RENT_FloorForm" Or sFormName = "A1RENT_AssetForm" Or
           sFormName = "A1RENT_ContractForm" Or sFormName = "A1CONS_ProjectForm" Or sFormName = "A1CONS_Subprojects" Or sFormName = "A1CONS_ContractForm" Or sFormName = "A1CONS_ContractBill" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns True when at least one scan row matches the form's document number and table name;
    ''' bDraft is passed on to FindDataByConfig. A disabled feature, a missing form, a missing
    ''' configuration, missing form data or any query error all give False, so callers cannot tell
    ''' "no scans" apart from "could not check".
    ''' </summary>
    Private Shared Function HaveScans(ByVal oForm As SAPbouiCOM.Form, Optional ByVal bDraft As Boolean = False) As Boolean
        If Not bAllowCheckExist Then Return False

        Dim aRow As DataRow

        Dim oETDocEntry As EditText

        Dim oFormData As FormData

        ' Only hidden forms whose type passes IsFromA1 are skipped here; hidden forms of other
        ' types still go on to the lookup.
        If oForm Is Nothing OrElse (IsFromA1(oForm.TypeEx) AndAlso oForm.Visible = False) Then Return False
        ' sStep names the current step and is written into the error log, so it must be
        ' updated before each risky step.
        Dim sStep As String = "oConfig.Form2Data(oRelatedForm.TypeEx)"
        aRow = Form2Data(oForm)
        If aRow Is Nothing Then Return False

        sStep = "oRelatedForm.Items.Item(formData!IdItem).Specific"
        ' This lookup runs outside the Try blocks, so if the configured item id is missing on the
        ' form, the failure reaches the caller instead of the log.
        oETDocEntry = oForm.Items.Item(aRow("IdItem")).Specific

        sStep = "FindDataByConfig(oRelatedForm)"
        oFormData = FindDataByConfig(oForm, bDraft)
        If oFormData Is Nothing Then Return False

        sStep = "oForm.Title"
        ' The table name is built per company database, for example ScanDocs_DEMO for a database
        ' named DEMO. The name is joined into the SQL text, not passed as a parameter, because
        ' identifiers cannot be bound.
        Dim sScanDocsTable As String = "ScanDocs_" & App.Company.DatabaseName
        Dim sSQLCmd As String = ""
        If bSQL Then
            Dim SqlCon As SqlConnection = Nothing
            Dim SqlCmd As SqlCommand = Nothing
            Dim sqlRS As SqlDataReader = Nothing


            Try
                SqlCon = New SqlConnection(sConStr)
                SqlCon.Open()
                ' TOP 1 is enough because only the presence of a row matters; square brackets let
                ' the table name hold characters that are not valid in a plain identifier.
                sSQLCmd = "SELECT TOP 1 DocNumber FROM [" & sScanDocsTable & "] WHERE DocNumber LIKE @DocNumber AND DocTable LIKE @DocTable"
                SqlCmd = New SqlCommand(sSQLCmd, SqlCon)
                ' A Nothing document number or table name is bound as an empty string. Since the
                ' filter uses LIKE, any % or _ inside these values acts as a wildcard.
                SqlCmd.Parameters.AddWithValue("@DocNumber", If(oFormData.DocumentNumber, ""))
                SqlCmd.Parameters.AddWithValue("@DocTable", If(oFormData.TableName, ""))
                ' With CloseConnection, closing the reader also closes the connection. The Return
                ' statements below still pass through Finally, so cleanup runs on every exit path.
                sqlRS = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
                If sqlRS.HasRows Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                App.SetStatusBarMessage("Error : " & ex.Message, BoMessageTime.bmt_Short, True)
                Globals.LogInfo("Error in sub HaveScans: " & sStep & " : " & Err.Description & vbNewLine & "SQL Query : " & sSQLCmd)
                Return False
            Finally
                Globals.Cleanup(sqlRS, SqlCmd, SqlCon)
            End Try
        Else
            Dim oODBCCon As OdbcConnection = Nothing
            Dim oODBCCmd As OdbcCommand = Nothing
            Dim oODBCRS As OdbcDataReader = Nothing
            Try
                oODBCCon = New OdbcConnection(sConStr)
                oODBCCon.Open()
                ' In the ODBC branch the table is qualified by the schema from GetSyletorDBName,
                ' and both parts are upper-cased and double-quoted. A database named demo
                ' therefore becomes "<SCHEMA>"."SCANDOCS_DEMO".
                sSQLCmd = "SELECT TOP 1 DocNumber FROM """ & GetSyletorDBName().ToUpper() & """.""" & sScanDocsTable.ToUpper() & """ WHERE DocNumber LIKE ? AND DocTable LIKE ?"
                oODBCCmd = New OdbcCommand(sSQLCmd, oODBCCon)
                ' ODBC binds ? markers by position, so the names given here are ignored. The two
                ' parameters must stay in the same order as the two markers in the query.
                oODBCCmd.Parameters.AddWithValue("@DocNumber", If(oFormData.DocumentNumber, ""))
                oODBCCmd.Parameters.AddWithValue("@DocTable", If(oFormData.TableName, ""))
                oODBCRS = oODBCCmd.ExecuteReader(CommandBehavior.CloseConnection)
                If oODBCRS.HasRows Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                App.SetStatusBarMessage("Error : " & ex.Message, BoMessageTime.bmt_Short, True)
                Globals.LogInfo("Error in sub HaveScans: " & sStep & " : " & Err.Description & vbNewLine & "SQL Query : " & sSQLCmd)
                Return False
            Finally
                Globals.Cleanup(oODBCRS, oODBCCmd, oODBCCon)
            End Try
        End If

    End Function

    ''' <summary>
    ''' Replaces the contents of the shared oDataTable with every scan row matching the form's
    ''' document (non-draft lookup) and then resizes the grid's columns. It follows the same
    ''' configuration and lookup steps as HaveScans but reads whole rows instead of testing for one.
    ''' </summary>
    Private Shared Sub GetDataFromDataSource(ByVal oForm As SAPbouiCOM.Form)
        Dim aRow As DataRow
        Dim sSQLCmd As String = ""
        Dim oETDocEntry As EditText

        Dim oFormData As FormData

        If oForm Is Nothing Then Exit Sub
        Dim sStep As String = "oConfig.Form2Data(oRelatedForm.TypeEx)"
        aRow = Form2Data(oForm)
        If aRow Is Nothing Then Exit Sub

        sStep = "oRelatedForm.Items.Item(formData!IdItem).Specific"
        oETDocEntry = oForm.Items.Item(aRow("IdItem")).Specific

        sStep = "FindDataByConfig(oRelatedForm)"
        oFormData = FindDataByConfig(oForm, False)
        If oFormData Is Nothing Then Exit Sub

        ' The grid is checked before any query runs, because the fill ends by calling
        ' AutoResizeColumns on it.
        If oGrid Is Nothing Then Exit Sub

        Dim sScanDocsTable As String = "ScanDocs_" & App.Company.DatabaseName
        sStep = "Fill DataTable"
        Dim oODBCCon As OdbcConnection = Nothing
        Dim oODBCCmd As OdbcCommand = Nothing
        Dim oODBCRS As OdbcDataReader = Nothing

        If bSQL Then
            Dim SqlCon As SqlConnection = Nothing
            Dim SqlCmd As SqlCommand = Nothing
            Dim sqlRS As SqlDataReader = Nothing

            Dim i As Long = 1
            Try
                SqlCon = New SqlConnection(sConStr)
                SqlCon.Open()
                sSQLCmd = "SELECT * FROM [" & sScanDocsTable & "] WHERE DocNumber LIKE @DocNumber AND DocTable LIKE @DocTable"
                SqlCmd = New SqlCommand(sSQLCmd, SqlCon)
                SqlCmd.Parameters.AddWithValue("@DocNumber", If(oFormData.DocumentNumber, ""))
                SqlCmd.Parameters.AddWithValue("@DocTable", If(oFormData.TableName, ""))
                sqlRS = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)

                ' i is the zero-based index of the row just added, so row n of the reader lands in
                ' cell n.
                i = 0

                ' Freezing before Rows.Clear keeps the form from redrawing on each cleared or
                ' added row. The freeze is lifted in the Catch or after the branch.
                oForm.Freeze(True)
                oDataTable.Rows.Clear()

                While sqlRS.Read()
                    ' Rows.Add appends one empty row, and the cells at index i are then filled by
                    ' column name. The reader must therefore return every named column, or that
                    ' read fails and the Catch handles it.
                    oDataTable.Rows.Add()
                    oDataTable.Columns.Item("Code").Cells.Item(i).Value = sqlRS.Item("Code")
                    oDataTable.Columns.Item("DocNumber").Cells.Item(i).Value = sqlRS.Item("DocNumber")
                    oDataTable.Columns.Item("DocTable").Cells.Item(i).Value = sqlRS.Item("DocTable")
                    oDataTable.Columns.Item("Path").Cells.Item(i).Value = sqlRS.Item("Path")
                    oDataTable.Columns.Item("Remarks").Cells.Item(i).Value = sqlRS.Item("Remarks")
                    oDataTable.Columns.Item("Description").Cells.Item(i).Value = sqlRS.Item("Description")
                    oDataTable.Columns.Item("Date").Cells.Item(i).Value = sqlRS.Item("Date")
                    ' Format applies "##:##" to the stored time, so a numeric value such as 1435
                    ' is shown as 14:35.
                    oDataTable.Columns.Item("Time").Cells.Item(i).Value = Format(sqlRS.Item("Time"), "##:##")
                    oDataTable.Columns.Item("UserName").Cells.Item(i).Value = sqlRS.Item("UserName")
                    oDataTable.Columns.Item("Type").Cells.Item(i).Value = sqlRS.Item("Type")
                    i = i + 1
                End While
                sqlRS.Close()
                ' ClearPool discards the pooled connections for this connection's string; only the
                ' SqlClient branch does this.
                SqlConnection.ClearPool(SqlCon)
            Catch ex As Exception
                ' The form is unfrozen here as well, so a failed query does not leave it frozen.
                ' The grid resize below still runs after an error.
                oForm.Freeze(False)
                App.SetStatusBarMessage("Error : " & Err.Description, BoMessageTime.bmt_Short, True)
                Globals.LogInfo("Error in sub GetDataFromDataSource: " & sStep & " : " & ex.Message & vbNewLine & "SQL Query : " & sSQLCmd)
            Finally
                Globals.Cleanup(sqlRS, SqlCmd, SqlCon)
            End Try
        Else
            Dim i As Long = 1
            Try
                oODBCCon = New OdbcConnection(sConStr)
                oODBCCon.Open()
                sSQLCmd = "SELECT * FROM """ & GetSyletorDBName().ToUpper() & """.""" & sScanDocsTable.ToUpper() & """ WHERE DocNumber LIKE ? AND DocTable LIKE ?"
                oODBCCmd = New OdbcCommand(sSQLCmd, oODBCCon)
                oODBCCmd.Parameters.AddWithValue("@DocNumber", If(oFormData.DocumentNumber, ""))
                oODBCCmd.Parameters.AddWithValue("@DocTable", If(oFormData.TableName, ""))
                oODBCRS = oODBCCmd.ExecuteReader(CommandBehavior.CloseConnection)

                i = 0

                oForm.Freeze(True)
                oDataTable.Rows.Clear()

                While oODBCRS.Read()
                    oDataTable.Rows.Add()
                    oDataTable.Columns.Item("Code").Cells.Item(i).Value = oODBCRS.Item("Code")
                    oDataTable.Columns.Item("DocNumber").Cells.Item(i).Value = oODBCRS.Item("DocNumber")
                    oDataTable.Columns.Item("DocTable").Cells.Item(i).Value = oODBCRS.Item("DocTable")
                    oDataTable.Columns.Item("Path").Cells.Item(i).Value = oODBCRS.Item("Path")
                    oDataTable.Columns.Item("Remarks").Cells.Item(i).Value = oODBCRS.Item("Remarks")
                    oDataTable.Columns.Item("Description").Cells.Item(i).Value = oODBCRS.Item("Description")
                    oDataTable.Columns.Item("Date").Cells.Item(i).Value = oODBCRS.Item("Date")
                    oDataTable.Columns.Item("Time").Cells.Item(i).Value = Format(oODBCRS.Item("Time"), "##:##")
                    oDataTable.Columns.Item("UserName").Cells.Item(i).Value = oODBCRS.Item("UserName")
                    oDataTable.Columns.Item("Type").Cells.Item(i).Value = oODBCRS.Item("Type")
                    i = i + 1
                End While
                oODBCRS.Close()
            Catch ex As Exception
                oForm.Freeze(False)
                App.SetStatusBarMessage("Error : " & Err.Description, BoMessageTime.bmt_Short, True)
                Globals.LogInfo("Error in sub GetDataFromDataSource: " & sStep & " : " & ex.Message & vbNewLine & "SQL Query : " & sSQLCmd)
            Finally
                Globals.Cleanup(oODBCRS, oODBCCmd, oODBCCon)
            End Try
        End If

        ' This runs after either branch, on success or failure, and is what unfreezes the form
        ' when no error occurred.
        oGrid.AutoResizeColumns()
        oForm.Freeze(False)

    End Sub


    ''' <summary>
    ''' Acts only after SAP Business One has finished adding or updating a record (BeforeAction
    ''' False). It updates the form title with the document number, refreshes buttons and menus,
    ''' and, when existence checks are enabled, updates the indicator button. Any exception is shown
    ''' in the status bar and logged rather than passed on.
    ''' </summary>
    Private Shared Sub App_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles App.FormDataEvent
        Try

            If BusinessObjectInfo.BeforeAction = False Then
                If BusinessObjectInfo.EventType = BoEventTypes.et_FORM_DATA_ADD Or BusinessObjectInfo.EventType = BoEventTypes.et_FORM_DATA_UPDATE Then
                    Dim oadminForm As SAPbouiCOM.Form = App.Forms.Item(BusinessObjectInfo.FormUID)
                    ' A form that is both hidden and in find mode is left alone; forms without a
                    ' configuration row are also skipped just below.
                    If oadminForm.Visible = False And oadminForm.Mode() = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                        Exit Sub
                    Else
                        Dim aRow As DataRow

                        aRow = Form2Data(oadminForm)
                        If aRow Is Nothing Then Exit Sub
                        Dim bDraft As Boolean = IsDraft(oadminForm)

                        Dim sDocNumber As String
                        ' Title rewriting is limited to form types 150 and 134 and to drafts.
                        If oadminForm.TypeEx = "150" Or oadminForm.TypeEx = "134" Or bDraft Then
                            Dim oFormData As FormData
                            oFormData = FindDataByConfig(oadminForm, bDraft)
                            If oFormData IsNot Nothing Then
                            sDocNumber = oFormData.DocumentNumber
                            If sDocNumber <> "" Then
                                Dim sFormTitlePart = oadminForm.Title          '   'Bridge form: Business partner - Contacts'
                                ' If the title already holds "=", each numeric piece between the =
                                ' signs is replaced by the new number. For example, "Item
                                ' DocEntry=12" splits into "Item DocEntry" and "12", and with
                                ' number 57 it becomes "Item DocEntry=57". Otherwise "
                                ' DocEntry=57" is appended.
                                If sFormTitlePart.ToString.IndexOf("=") >= 0 Then
                                    Dim sFormTitleParts() As String = Split(CType(sFormTitlePart, String), "=")
                                    Dim k As Integer
                                    For k = 0 To sFormTitleParts.Length - 1
                                        If IsNumeric(sFormTitleParts(k)) Then
                                            sFormTitleParts(k) = oFormData.DocumentNumber
                                        End If
                                    Next
                                    sFormTitlePart = Join(sFormTitleParts, "=")
                                    oadminForm.Title = sFormTitlePart
                                Else
                                    oadminForm.Title = oadminForm.Title & " " & "DocEntry=" & oFormData.DocumentNumber
                                End If
                            Else
                                ' An empty document number only raises a status bar message; the
                                ' title is left unchanged and the refresh steps below still run.
                                App.SetStatusBarMessage("Error : Missing DocEntry value", BoMessageTime.bmt_Short, True)
                            End If
                            End If
                        End If

                        ' Buttons and menus are refreshed whether or not existence checks are
                        ' enabled. Only the indicator update depends on bAllowCheckExist.
                        RefreshButtons(oadminForm)
                        RefreshMenu(oadminForm)
                        If bAllowCheckExist = False Then Exit Sub

                        CheckIndicatorButtonStatus(oadminForm, False)


                        BubbleEvent = False


                    End If

                End If
            End If
        Catch ex As Exception
            App.SetStatusBarMessage("Error : " & ex.Message, BoMessageTime.bmt_Short, True)
            Globals.LogInfo("Error in sub SBOHandler::FormDataEvent : " & ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Instance entry point for refreshing the indicator on a given form. It reads the setting from
    ''' oConfigTable.AllowCheckExist() and requires "Y" instead of using the shared bAllowCheckExist
    ''' flag, and it does nothing for a missing form.
    ''' </summary>
    Public Sub RefreshIndicator(ByVal Form As SAPbouiCOM.Form)
        If oConfigTable.AllowCheckExist() <> "Y" Then Exit Sub
        If Form Is Nothing Then Exit Sub
        CheckIndicatorButtonStatus(Form, False)
    End Sub
End Class
End Namespace
