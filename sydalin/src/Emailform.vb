' Shows a fixed-size SAP Business One form that lists the contact persons of the business partner
' on one document. The user ticks To, CC or BCC for each contact, and the code opens an Outlook
' message with those recipients and the document files attached. The constructor stores the
' application, the connection string and the driver choice, then calls Show. Show splits the file
' list, builds or reuses the form through LoadRegular and BuildColumns, and fills the grid through
' GetDataFromDataSource. The grid's data table is shared state: BuildColumns fixes its column
' order, both loaders write rows in that order, and SendDocs reads the checkboxes and e-mail by
' column index.
Imports System.Data.SqlClient

Namespace sydalin
''' <summary>
''' Each instance handles item events for the whole application but acts only on the form whose
''' unique ID is EmailForm. Because that ID is fixed, a second instance reuses the same open form
''' instead of opening another.
''' </summary>
Class EmailForm

#Region "Variables"

    ''' <summary>
    ''' Chooses the loader in GetDataFromDataSource: True uses SqlClient with a named parameter, and
    ''' False uses ODBC with a positional parameter and schema-qualified table names.
    ''' </summary>
    Private bSQL As Boolean = True

    ''' <summary>
    ''' Passed unchanged to whichever connection type bSQL selects, so its format has to suit that
    ''' driver.
    ''' </summary>
    Private SAPConnectionString As String

    Private WithEvents oCompany As SAPbouiCOM.Company = Nothing
    Private WithEvents oAppSBO As SAPbouiCOM.Application = Nothing
    ''' <summary>
    ''' Only checked for Nothing before loading; the grid is not filled when it is missing.
    ''' </summary>
    Private oRelatedForm As SAPbouiCOM.Form

    Private WithEvents oForm As SAPbouiCOM.Form = Nothing

    Private oGrid As SAPbouiCOM.Grid = Nothing
    ''' <summary>
    ''' Column order set in BuildColumns is To, CC, BCC, Person, Email, Position, Phone. SendDocs
    ''' reads indexes 0, 1, 2 and 4, so reordering the columns means updating SendDocs too.
    ''' </summary>
    Private oDataTable As SAPbouiCOM.DataTable

    Private oLng As TransTable = Nothing

    ''' <summary>
    ''' Spliced straight into the SQL text in both branches, while the document number goes in as a
    ''' parameter.
    ''' </summary>
    Private sDocTable As String
    Private sDocNumber As String
    ''' <summary>
    ''' File paths from Show's comma-separated list; empty entries may occur and are skipped when
    ''' attaching.
    ''' </summary>
    Private aDocs() As String
#End Region

#Region "Create Regular Form"
    ''********************************************************************
    ''Create Visual Form
    ''********************************************************************
    Private Sub LoadRegular()
        ' Holds the current step so the catch block can log where the failure happened.
        Dim sCurrentProc As String = ""

        Try
            '* Try to find the oForm
            sCurrentProc = "Search for oForm"
            Dim i As Integer
            ' If the form is already open, the grid and its Contacts table are picked up and the
            ' method returns, so buttons and columns are not added a second time.
            For i = 0 To oAppSBO.Forms.Count - 1
                If oAppSBO.Forms.Item(i).UniqueID = "EmailForm" Then
                    '* Found it
                    Me.oForm = oAppSBO.Forms.Item(i)
                    oGrid = oForm.Items.Item("c_grid").Specific
                    oDataTable = oForm.DataSources.DataTables.Item("Contacts")
                    Exit Sub
                End If
            Next i

            '* Add a new oForm
            sCurrentProc = "Add a new form oForm"
            Dim oCreationPackage As SAPbouiCOM.FormCreationParams
            oCreationPackage = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
            oCreationPackage.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Fixed
            oCreationPackage.UniqueID = "EmailForm"
            oCreationPackage.FormType = "EmailForm"
            ' Creates the form only when looking it up by ID throws.
            Try
                oForm = oAppSBO.Forms.Item("EmailForm")

            Catch
                oForm = oAppSBO.Forms.AddEx(oCreationPackage)
            End Try
            Globals.KillObject(oCreationPackage)

            sCurrentProc = "Set the oForm properties"
            ' Caption goes through oLng with the form ID and an English default;
            ' GetDataFromDataSource replaces it once a row with a card code is read.
            oForm.Title = oLng(oForm.UniqueID, "Contact Persons to card number ")
            oForm.Width = 700
            oForm.Height = 400

            Dim item As SAPbouiCOM.Item
            Dim but As SAPbouiCOM.Button

            ' The second button sits 70 to the right: a width of 65 plus a gap of 5.
            Dim nextLeft As Long = 20

            sCurrentProc = "Adding an send email button"
            item = oForm.Items.Add("send", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            item.Left = nextLeft
            item.Width = 65
            ' Button top is 30 above the bottom of the client area, and with a height of 19 the
            ' button ends 11 above it.
            item.Top = oForm.ClientHeight - 30
            item.Height = 19
            but = item.Specific
            but.Type = SAPbouiCOM.BoButtonTypes.bt_Caption
            but.Caption = oLng(item.UniqueID, "Send E-mail")

            sCurrentProc = "Adding an Cancel button"
            item = oForm.Items.Add("cancel", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            ' Moves the cancel button from 20 to 90.
            nextLeft = nextLeft + 70
            item.Left = nextLeft
            item.Width = 65
            item.Top = oForm.ClientHeight - 30
            item.Height = 19
            but = item.Specific
            but.Type = SAPbouiCOM.BoButtonTypes.bt_Caption
            but.Caption = oLng(item.UniqueID, "Cancel")

            Dim f_grid As SAPbouiCOM.Item


            sCurrentProc = "Adding grid control"
            f_grid = oForm.Items.Add("c_grid", SAPbouiCOM.BoFormItemTypes.it_GRID)
            f_grid.Left = 10
            ' Left 10 and width ClientWidth - 20 leave a 10-pixel margin on each side. Height
            ' ClientHeight - 40 from top 5 ends the grid at ClientHeight - 35, 5 above the
            ' buttons.
            f_grid.Width = oForm.ClientWidth - 20
            f_grid.Top = 5
            f_grid.Height = oForm.ClientHeight - 40

            oGrid = f_grid.Specific
            oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single
            f_grid.BackColor = 15924476

            sCurrentProc = "BuildColumns"
            ' BuildColumns looks the grid item up as c_grid and binds to oGrid, so both must be
            ' set before this call.
            BuildColumns()

            oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single
            oGrid.AutoResizeColumns()

        Catch ex As Exception
            ' Errors are shown briefly in the status bar and logged with the step name held in
            ' sCurrentProc.
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Globals.LogInfo("Error in sub EmailForm::LoadRegular: " + sCurrentProc + " : " & ex.Message)
        End Try
    End Sub

#End Region

#Region "BuildColumns"
    ''' <summary>
    ''' Creates the Contacts data table, binds it to the grid and sets each column's type, caption
    ''' and width.
    ''' </summary>
    Private Sub BuildColumns()
        ' Any failure jumps to Catcher, which reports Err.Description in the status bar and log.
        On Error GoTo Catcher
        Dim f_grid As SAPbouiCOM.Item = oForm.Items.Item("c_grid")

        oDataTable = oForm.DataSources.DataTables.Add("Contacts")
        oDataTable.Clear()
        Dim col As SAPbouiCOM.DataColumn
        Dim gcol As SAPbouiCOM.GridColumn
        ' All seven columns are 254-character text; the three checkbox columns keep their state as
        ' text, which SendDocs compares with "Y".
        col = oDataTable.Columns.Add("To", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        col = oDataTable.Columns.Add("CC", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        col = oDataTable.Columns.Add("BCC", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        col = oDataTable.Columns.Add("Person", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        col = oDataTable.Columns.Add("Email", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        col = oDataTable.Columns.Add("Position", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        col = oDataTable.Columns.Add("Phone", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        ' Binding comes before the column lookups below, since they fetch grid columns by the
        ' table's column names.
        oGrid.DataTable = oDataTable

        gcol = oGrid.Columns.Item("To")
        gcol.Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
        gcol.TitleObject.Caption = "To"
        gcol.Visible = True
        gcol.Width = 30

        gcol = oGrid.Columns.Item("CC")
        gcol.Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
        gcol.TitleObject.Caption = "CC"
        gcol.Visible = True
        gcol.Width = 30

        gcol = oGrid.Columns.Item("BCC")
        gcol.Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
        gcol.TitleObject.Caption = "BCC"
        gcol.Visible = True
        gcol.Width = 30

        gcol = oGrid.Columns.Item("Person")
        gcol.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        gcol.TitleObject.Caption = oLng(gcol.UniqueID, "Person")
        gcol.Editable = True
        ' Three checkbox columns of 30 take 90, and the rest is split four ways less 10. For
        ' example, a grid 680 wide gives (680 - 90) / 4 - 10 = 137.5 per text column before
        ' AutoResizeColumns runs.
        gcol.Width = ((f_grid.Width - 90) / 4) - 10

        gcol = oGrid.Columns.Item("Email")
        gcol.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        gcol.TitleObject.Caption = oLng(gcol.UniqueID, "Email")
        gcol.Editable = True
        gcol.Width = ((f_grid.Width - 90) / 4) - 10

        gcol = oGrid.Columns.Item("Position")
        gcol.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        gcol.TitleObject.Caption = oLng(gcol.UniqueID, "Position")
        gcol.Editable = True
        gcol.Width = ((f_grid.Width - 90) / 4) - 10

        gcol = oGrid.Columns.Item("Phone")
        gcol.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        gcol.TitleObject.Caption = oLng(gcol.UniqueID, "Phone")
        gcol.Editable = True
        gcol.Width = ((f_grid.Width - 90) / 4) - 10

        oGrid.AutoResizeColumns()
        Exit Sub

Catcher:

        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub EmailForm::BuildColumns: " + Err.Description)
    End Sub

#End Region

#Region "Show"
    ''' <summary>
    ''' Opens the form straight away by calling Show. The application, language table, driver flag
    ''' and connection string stay fixed for the life of the instance.
    ''' </summary>
    Sub New(ByRef app As SAPbouiCOM.Application, ByRef parent As SAPbouiCOM.Form, ByRef oSBO As SBOHandler, ByVal sSAPConStr As String, ByVal sTable As String, ByVal sDocNum As String, ByVal sDocuments As String, ByVal SQL As Boolean)
        oAppSBO = app
        oCompany = oAppSBO.Company
        oRelatedForm = parent
        oLng = oSBO.TransLang
        bSQL = SQL
        SAPConnectionString = sSAPConStr
        Show(parent, sTable, sDocNum, sDocuments)
    End Sub

    ''' <summary>
    ''' Can be called again with another document to refresh the same form, since LoadRegular reuses
    ''' an open form and GetDataFromDataSource clears the rows before filling.
    ''' </summary>
    Public Sub Show(ByRef parent As SAPbouiCOM.Form, ByVal sTable As String, ByVal sDocNum As String, ByVal sDocuments As String)
        Dim sErrDesc As String

        On Error GoTo Catcher
        sDocTable = sTable
        sDocNumber = sDocNum
        ' A trailing or doubled comma yields an empty entry, which SendDocs skips. A Nothing list
        ' raises here and goes to Catcher before the form is built.
        aDocs = sDocuments.Split(","c)

        ' sErrDesc names the step for the log message in Catcher.
        sErrDesc = "LoadRegular"
        LoadRegular()

        sErrDesc = "GetDataFromDataSource()"

        GetDataFromDataSource()

        sErrDesc = "oForm.Visible = True"
        ' The form is made visible only after the rows are loaded.
        oForm.Visible = True
        Exit Sub

Catcher:

        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub EmailForm::Show: " + sErrDesc + " : " + Err.Description)

    End Sub

#End Region

#Region "GetDataFromDataSource"
    ''********************************************************************
    ''Get the data from the datasource
    ''********************************************************************
    Public Sub GetDataFromDataSource(Optional ByVal sSortBy As String = "")

        Dim sCurrentProc As String = ""
        Dim sQuery As String = ""

        ' Returns quietly if the form, the parent form or the grid is not set, for example when
        ' LoadRegular failed before creating the grid.
        If oForm Is Nothing Then Exit Sub
        If oRelatedForm Is Nothing Then Exit Sub
        If oGrid Is Nothing Then Exit Sub
        If bSQL = True Then
            Dim oConnection As SqlConnection = Nothing
            Dim oCommand As SqlCommand = Nothing
            Dim oDataReader As SqlDataReader = Nothing
            Dim iRowCount As Long

            Try

                oConnection = New SqlConnection(SAPConnectionString)
                oConnection.Open()
                ' Joins contact persons to the document table on CardCode and keeps those of the
                ' one document with the given DocNum. A document without contacts gives no rows
                ' and leaves the grid empty.
                sQuery = "SELECT OCPR.CardCode,[Name],[E_MailL],[Position],[Cellolar] FROM OCPR, " + sDocTable + " WHERE OCPR.CardCode = " + sDocTable + ".CardCode AND " + sDocTable + ".DocNum = @DocNum"
                oCommand = New SqlCommand(sQuery, oConnection)
                oCommand.Parameters.AddWithValue("@DocNum", sDocNumber)
                ' With CloseConnection, closing the reader also closes the connection.
                oDataReader = oCommand.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

                iRowCount = 1
                ' Freezing stops the form from redrawing on every row; it is released in the catch
                ' block or at the end of the method.
                oForm.Freeze(True)
                iRowCount = 0

                ' Rows are cleared first so that reloading does not append to earlier results.
                oDataTable.Rows.Clear()

                Do While oDataReader.Read = True
                    ' Rewritten on every row. Since all rows come from the one joined document,
                    ' the last row sets the shown card code.
                    oForm.Title = oLng(oForm.UniqueID, "Contacts for Card ") + oDataReader("CardCode").ToString
                    ' Appends one row, which the cells at iRowCount then fill; the third contact,
                    ' for example, goes into row index 2. The checkboxes start as "0", which
                    ' SendDocs does not count as ticked.
                    oDataTable.Rows.Add(1)
                    oDataTable.Columns.Item("To").Cells.Item(iRowCount).Value = "0"
                    oDataTable.Columns.Item("CC").Cells.Item(iRowCount).Value = "0"
                    oDataTable.Columns.Item("BCC").Cells.Item(iRowCount).Value = "0"
                    oDataTable.Columns.Item("Person").Cells.Item(iRowCount).Value = oDataReader("Name").ToString
                    oDataTable.Columns.Item("Email").Cells.Item(iRowCount).Value = oDataReader("E_MailL").ToString
                    oDataTable.Columns.Item("Position").Cells.Item(iRowCount).Value = oDataReader("Position").ToString
                    oDataTable.Columns.Item("Phone").Cells.Item(iRowCount).Value = oDataReader("Cellolar").ToString
                    iRowCount = iRowCount + 1
                Loop

                oDataReader.Close()
                SqlClient.SqlConnection.ClearPool(oConnection)

            Catch ex As Exception
                oForm.Freeze(False)
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Globals.LogInfo("Error in sub EmailForm::GetDataFromDataSource: " + sCurrentProc + " : " & ex.Message + vbCrLf + "SQL Query : " + sQuery)
            Finally
                Globals.Cleanup(oDataReader, oCommand, oConnection)
            End Try
            '*****************************SQL *********************************
        Else
            Dim oConnection As System.Data.Odbc.OdbcConnection = Nothing
            Dim oCommand As System.Data.Odbc.OdbcCommand = Nothing
            Dim oDataReader As System.Data.Odbc.OdbcDataReader = Nothing
            Dim iRowCount As Long
            '****************************HANA**

            Try
                oConnection = New System.Data.Odbc.OdbcConnection(SAPConnectionString)
                Dim _dbname As String
                oConnection.Open()
                ' The upper-cased company database name qualifies both tables as their schema.
                _dbname = oAppSBO.Company.DatabaseName.ToUpper
                sQuery = "SELECT ""OCPR"".""CardCode"",""Name"",""E_MailL"",""Position"",""Cellolar"" FROM """ + _dbname + """.""OCPR"",""" + _dbname + """.""" + sDocTable + """ WHERE ""OCPR"".""CardCode"" = """ + sDocTable + """.""CardCode"" AND """ + sDocTable + """.""DocNum"" = ?"
                Globals.LogInfo("GetDataFromDataSource Query: " + sQuery)
                oCommand = New System.Data.Odbc.OdbcCommand(sQuery, oConnection)
                ' ODBC binds parameters by position, so this single value fills the one ? in the
                ' query.
                oCommand.Parameters.AddWithValue("DocNum", sDocNumber)

                oDataReader = oCommand.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

                iRowCount = 1
                oForm.Freeze(True)
                iRowCount = 0

                oDataTable.Rows.Clear()

                Do While oDataReader.Read = True
                    ' A row that fails is logged, and the loop goes on to the next reader row
                    ' instead of abandoning the load.
                    Try
                        oForm.Title = oLng(oForm.UniqueID, "Contacts for Card ") + oDataReader("CardCode").ToString
                        oDataTable.Rows.Add(1)
                        oDataTable.Columns.Item("To").Cells.Item(iRowCount).Value = "0"
                        oDataTable.Columns.Item("CC").Cells.Item(iRowCount).Value = "0"
                        oDataTable.Columns.Item("BCC").Cells.Item(iRowCount).Value = "0"
                        oDataTable.Columns.Item("Person").Cells.Item(iRowCount).Value = oDataReader("Name").ToString
                        oDataTable.Columns.Item("Email").Cells.Item(iRowCount).Value = oDataReader("E_MailL").ToString
                        oDataTable.Columns.Item("Position").Cells.Item(iRowCount).Value = oDataReader("Position").ToString
                        oDataTable.Columns.Item("Phone").Cells.Item(iRowCount).Value = oDataReader("Cellolar").ToString
                        iRowCount = iRowCount + 1
                    Catch ex As Exception
                        Dim i As String = "GetDataFromDataSource Error: " + ex.Message
                        Globals.LogInfo(i)

                    End Try
                Loop
                oDataReader.Close()
            Catch ex As Exception
                oForm.Freeze(False)
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Globals.LogInfo("Error in sub EmailForm::GetDataFromDataSource: " + sCurrentProc + " : " & ex.Message + vbCrLf + "SQL Query : " + sQuery)
            Finally
                Globals.Cleanup(oDataReader, oCommand, oConnection)
            End Try
        End If
        ' Runs after either branch, both after success and after a caught error, so the form is
        ' unfrozen here.
        oGrid.AutoResizeColumns()
        oForm.Freeze(False)
    End Sub
#End Region
#Region "App_Events"
    ''***************************************************************************************
    'Application event section
    ''****************************************************************************************
    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent
        Dim sCurrentProc As String = ""

        ' Acts only after SAP has handled the event, and BubbleEvent is not changed, so no event
        ' is blocked.
        If pVal.Before_Action = True Then Exit Sub
        Try
            If (pVal.FormType < 0) Then Exit Sub
            ' Events from every other form are ignored.
            If pVal.FormUID <> "EmailForm" Then Exit Sub

            If oForm Is Nothing Then Exit Sub

            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD
                    '*******************************************************************************************
                    'FORM UNLOAD
                    sCurrentProc = "EmailFor FORM_UNLOAD"
                    ' On unload, the form object is handed to Globals.KillObject.
                    Globals.KillObject(oForm)
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    '*******************************************************************************************
                    'CLICK
                    sCurrentProc = "oForm ITEM_PRESSED"
                    If oForm Is Nothing Then Exit Sub
                    Select Case pVal.ItemUID
                        Case "cancel"
                            sCurrentProc = "Cancel PRESSED"
                            ' Closing the form leads to the unload case above.
                            oForm.Close()
                        Case "send"
                            sCurrentProc = "Send E-Mail PRESSED"
                            ' Sending only opens a prepared message, and this form stays open.
                            Call SendDocs()
                    End Select

                    '******************************************************************************************
            End Select
        Catch ex As Exception
            Globals.LogInfo("Error in sub EmailForm::App_ItemEvent: " + sCurrentProc + " : " + ex.Message)

        End Try
    End Sub
#End Region
#Region "SendDocs"
    Private Sub SendDocs()
        Dim addTo As Boolean = False
        Dim addBCC As Boolean = False
        Dim addCC As Boolean = False
        Dim sDest As String = ""
        Dim sNotAttached As String = ""
        Dim sTo As String = ""
        Dim i As Integer
        Dim oOutlook As Object
        Dim oNamespace As Object
        Dim oFolder As Object
        Dim oItem As Object
        Dim oRecipients As Object ' Outlook.Recipients
        Dim oTo As Object ' Outlook.Recipient
        Dim oCC As Object ' Outlook.Recipient
        Dim oBCC As Object ' Outlook.Recipient
        Dim sCurrentProc As String = ""

        Try

            ' Late binding through CreateObject needs no compile-time reference, but member names
            ' are checked only at run time. If Outlook cannot start, control goes to the catch
            ' block.
            oOutlook = CreateObject("Outlook.Application")
            oNamespace = oOutlook.GetNamespace("MAPI")
            oFolder = oNamespace.GetDefaultFolder(4)
            oItem = oOutlook.CreateItem(0)
            oRecipients = oItem.Recipients
            Dim sTmpName As String = ""
            ' Checks each row in turn. For example, a row with To and BCC ticked adds its address
            ' twice, with types 1 and 3.
            For i = 0 To oDataTable.Rows.Count - 1 Step 1
                ' Only "Y" counts as ticked. A contact ticked in more than one box
                ' is added once for each box.
                addTo = (oDataTable.GetValue(0, i) = "Y")   'To
                addCC = (oDataTable.GetValue(1, i) = "Y")   'CC
                addBCC = (oDataTable.GetValue(2, i) = "Y")   'BCC
                ' Column 4 is Email in BuildColumns' order.
                sDest = oDataTable.GetValue(4, i)                           'Email

                If addTo = True Then
                    oTo = oRecipients.Add(sDest)
                    ' Types 1, 2 and 3 follow the To, CC and BCC boxes, and Resolve checks each
                    ' address against the address book.
                    oTo.Type = 1
                    oTo.Resolve()
                End If
                If addCC = True Then
                    oCC = oRecipients.Add(sDest)
                    oCC.Type = 2
                    oCC.Resolve()
                End If
                If addBCC = True Then
                    oBCC = oRecipients.Add(sDest)
                    oBCC.Type = 3
                    oBCC.Resolve()
                End If
                ' Subject and body are left empty for the user to fill in.
                oItem.Subject = ""
                oItem.Body = ""
            Next
            Dim j As Integer = 0
            For j = 0 To aDocs.Length - 1 Step 1
                If aDocs(j) <> "" Then
                    ' Existing files are attached, and missing paths are gathered into one
                    ' comma-separated list, such as a.pdf,b.pdf, for a single message box.
                    If IO.File.Exists(aDocs(j)) = True Then
                        oItem.Attachments.Add(aDocs(j))
                    Else
                        If sNotAttached.Length = 0 Then
                            sNotAttached = aDocs(j)
                        Else
                            sNotAttached = sNotAttached + "," + aDocs(j)
                        End If
                    End If
                End If
            Next
            If sNotAttached.Length > 0 Then
                oAppSBO.MessageBox("one or more files missing and cannot be attached : " + sNotAttached, 1, "Ok")
            End If
            ' False shows the message without blocking, so the user edits and sends it; nothing is
            ' sent from this code.
            oItem.Display(False)
            oRecipients = Nothing
            oItem = Nothing
            oFolder = Nothing
            oOutlook = Nothing
        Catch ex As Exception
            ' Any failure before Display leaves the message unshown and is reported in the status
            ' bar and the log.
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Globals.LogInfo("Error in sub EmailForm::SendDocs: " + ex.Message)
        End Try
    End Sub
#End Region

End Class
End Namespace
