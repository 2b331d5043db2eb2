Namespace sydalin
Partial Public Class SBOHandler


    ''' <summary>
    ''' Assigning the shared App field also attaches App_AppEvent, because that handler is declared
    ''' with Handles App.AppEvent. App is assigned before SetFilters runs.
    ''' </summary>
    Public Sub New(ByVal oApp As SAPbouiCOM.Application)
        App = oApp
        SetFilters()
    End Sub

    ''' <summary>
    ''' Turns a Base64 string back into UTF-8 text using DES in the stream's default mode. It must
    ''' use the same key prefix, the same IV and UTF-8, as Encrypt does, or the round trip fails. On
    ''' any error, including bad Base64 or a wrong padding block, the exception message is returned
    ''' in place of the plaintext, so callers get a string either way.
    ''' </summary>
    Public Shared Function Decrypt(ByVal stringToDecrypt As String) As String
        ' now the sensitive string you want to decrypt:
        Dim key As String = "<ENCRYPTION_KEY>"
        ' This array is only a placeholder. The Base64 decode below replaces it with an array
        ' sized to the real ciphertext.
        Dim inputByteArray(stringToDecrypt.Length) As Byte
        Dim cs As Security.Cryptography.CryptoStream

        ' The decryptor is chained onto a MemoryStream in Write mode. Ciphertext written in comes
        ' out as plaintext bytes in ms. FlushFinalBlock must run before ms.ToArray, or the last
        ' block and its padding would be missing.
        Try
            ' Convert the DES key to a byte array
            Dim desKey() As Byte = Text.Encoding.UTF8.GetBytes(Left(key, 8))

            ' Create a DES decrypter
            Dim des As New Security.Cryptography.DESCryptoServiceProvider
            ' set the input to the base64 decoded string
            inputByteArray = Convert.FromBase64String(stringToDecrypt)

            ' Open a Memory Stream to hold the output of the decrypt operation
            Dim ms As New IO.MemoryStream

            ' Define an Initialization Vector
            Dim bIV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

            ' Create a decrypt stream, passing in:  The Memory stream, the 
            ' DES to use for the input key and the initialation vector.
            cs = New Security.Cryptography.CryptoStream(ms, des.CreateDecryptor(desKey, bIV), Security.Cryptography.CryptoStreamMode.Write)

            ' write the byte array the encrypted object
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            ' flush to decrypt the last block
            cs.FlushFinalBlock()

            ' define an encoding system to get the bytes from the memory stream
            Dim oEncoding As Text.Encoding = Text.Encoding.UTF8
            ' The plaintext bytes are read back as UTF-8, matching how Encrypt turned the input
            ' into bytes.
            Decrypt = oEncoding.GetString(ms.ToArray)

        Catch e As Exception
            ' Failures are not rethrown. The message text becomes the function's return value.
            Decrypt = e.Message
        End Try

    End Function

    ''' <summary>
    ''' The mirror of Decrypt. The text is taken as UTF-8 bytes, DES-encrypted with the first eight
    ''' characters of the key and the fixed IV, and returned as Base64 so the result can be stored
    ''' as plain text. On failure the exception message is returned in place of the ciphertext.
    ''' </summary>
    Private Shared Function Encrypt(ByVal stringToEncrypt As String) As String
        ' now the sensitive string you want to encrypt:
        Dim key As String = "<ENCRYPTION_KEY>"
        ' DES needs an 8-byte key, which is why only Left(key, 8) is used. Any characters past the
        ' eighth have no effect on the result.
        Dim cs As Security.Cryptography.CryptoStream

        Try
            ' Convert the DES key to a byte array
            Dim desKey() As Byte = System.Text.Encoding.UTF8.GetBytes(Left(key, 8))

            ' Create a DES encrypter
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider

            ' Convert the sensitive string to a byte array
            Dim inputByteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(stringToEncrypt)


            ' Open a Memory Stream to hold the output of the encrypt operation
            Dim ms As New System.IO.MemoryStream

            ' Define an Initialization Vector
            Dim bIV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

            ' Create an encrypt stream, passing in:  The Memory stream, the 
            ' DES to use for the input key, and the initialation vector.
            cs = New System.Security.Cryptography.CryptoStream(ms, des.CreateEncryptor(desKey, bIV), System.Security.Cryptography.CryptoStreamMode.Write)

            ' write the byte array the encrypted object
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            ' flush to encrypt the last block
            cs.FlushFinalBlock()

            ' convert the encrypted result (a byte array) into a safe
            ' base64 string representation.
            Encrypt = Convert.ToBase64String(ms.ToArray)

        Catch ex As Exception
            ' As in Decrypt, the caller receives the error text as though it were the encrypted
            ' value.
            Encrypt = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reacts only to shutdown and server-termination events and ignores all other application
    ''' events. Shared objects are released in a fixed order, ending with App, then a collection is
    ''' forced.
    ''' </summary>
    Private Shared Sub App_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes) Handles App.AppEvent
        Select Case EventType
            Case SAPbouiCOM.BoAppEventTypes.aet_ShutDown, SAPbouiCOM.BoAppEventTypes.aet_ServerTerminition

                ' Each shared reference is set to Nothing so the UI API COM objects it holds can
                ' be released by the GC.Collect call below.
                Try

                    menuItems = Nothing

                    oConfig = Nothing

                    pForm = Nothing
                    pConfigForm = Nothing
                    pRepForm = Nothing

                    GuiApi = Nothing
                    oScanDocs = Nothing
                    oConfigTable = Nothing
                    oLng = Nothing

                    Handler = Nothing

                    ' App is cleared last because the error path above may still need it. Setting
                    ' it to Nothing also detaches this handler.
                    App = Nothing


                    GC.Collect() ' force final cleanup!
                Catch ex As Exception
                    ' A cleanup failure is written both to the application log and through
                    ' Globals.LogInfo, and shutdown still continues.
                    My.Application.Log.WriteEntry(ex.Message, TraceEventType.Error)
                    Globals.LogInfo(ex)
                End Try
                ' Sits outside the Try, so the Windows Forms message loop is ended even when
                ' cleanup threw.
                System.Windows.Forms.Application.Exit()
        End Select

    End Sub
    ''' <summary>
    ''' Builds the documents panel on a form. It places a grid, creates and fills its columns, then
    ''' lays out a row of buttons. The buttons shown depend on two configuration flags. Every added
    ''' item is limited to pane 9, so it appears only when the form shows that folder.
    ''' </summary>
    Private Shared Sub AddItemsToPanel(ByVal oForm As SAPbouiCOM.Form)

        Try
            Dim oItem As SAPbouiCOM.Item
            Dim oButton As SAPbouiCOM.Button
            Dim bAllowDeleteFiles As Boolean


            Dim bAllowLinkFoldr As Boolean
            ' With folder linking enabled, separate Add File and Add Folder buttons replace the
            ' single Add button.
            If oConfigTable.AllowFolderLink("") = "Y" Then
                bAllowLinkFoldr = True
            Else
                bAllowLinkFoldr = False
            End If

            Dim iButtonsLeftPosition As Long = 14
            Dim iButtonsHeight As Long

            Dim sFuncName As String = "Adding grid control"

            ' The grid copies the left, top and width of existing item "38" so it lines up with
            ' it. Its height is fixed at 115.
            oItem = oForm.Items.Add("doc_grid", SAPbouiCOM.BoFormItemTypes.it_GRID)
            oItem.Width = oForm.Items.Item("38").Width
            oItem.Top = oForm.Items.Item("38").Top
            oItem.Height = 115
            oItem.Left = oForm.Items.Item("38").Left

            ' oGrid is a shared field. BuildColumns and GetDataFromDataSource depend on it being
            ' set here first.
            oGrid = oItem.Specific

            oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single

            oItem.BackColor = 15924476
            oItem.FromPane = 9
            oItem.ToPane = 9

            sFuncName = "BuildColumns"

            ' Must run before GetDataFromDataSource. It creates the "ScanDocs" DataTable and binds
            ' it to the grid that the data is loaded into.
            BuildColumns(oForm)


            GetDataFromDataSource(oForm)

            ' Resizing runs after the data is loaded, so column widths follow the actual content.
            oGrid.AutoResizeColumns()

            ' All buttons share this top position and a height of 19.
            iButtonsHeight = 291

            '----------Add button

            If bAllowLinkFoldr = False Then


                sFuncName = "Adding an Add button"
                oItem = oForm.Items.Add("add", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                oItem.Left = iButtonsLeftPosition
                oItem.Width = 65
                oItem.Top = iButtonsHeight
                oItem.Height = 19
                oButton = oItem.Specific
                oButton.Caption = oLng(oItem.UniqueID, "Add")
                oItem.FromPane = 9
                oItem.ToPane = 9


            Else


                '--------------Add File button

                sFuncName = "Adding an Add button"
                oItem = oForm.Items.Add("addFile", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                oItem.Left = iButtonsLeftPosition
                oItem.Width = 65
                oItem.Top = iButtonsHeight
                oItem.Height = 19
                oButton = oItem.Specific
                oButton.Caption = oLng(oItem.UniqueID, "Add File")
                oItem.FromPane = 9
                oItem.ToPane = 9

                '--------------Add Folder button
                sFuncName = "Adding an Add button"
                oItem = oForm.Items.Add("folder", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                ' Each further button moves 70 to the right of the previous one. With a width of
                ' 65, that leaves a gap of 5. For example, with folder linking and deletion both
                ' on: Add File at 14, Add Folder at 84, Delete at 154, View at 224. With both off:
                ' Add at 14, View at 84.
                iButtonsLeftPosition = iButtonsLeftPosition + 70
                oItem.Left = iButtonsLeftPosition
                oItem.Width = 65
                oItem.Top = iButtonsHeight
                oItem.Height = 19
                oButton = oItem.Specific
                oButton.Caption = oLng(oItem.UniqueID, "Add Folder")
                oItem.FromPane = 9
                oItem.ToPane = 9

            End If

            '------ Filter configuration - 
            If oConfigTable.AllowDeleteFiles("") = "Y" Then
                ' Only the exact value "Y" enables deletion. Any other value leaves the Delete
                ' button out, and View then moves one slot left.
                bAllowDeleteFiles = True
            Else
                bAllowDeleteFiles = False
            End If

            If bAllowDeleteFiles = True Then
                sFuncName = "Adding a Delete button"
                oItem = oForm.Items.Add("delete", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                iButtonsLeftPosition = iButtonsLeftPosition + 70
                oItem.Left = iButtonsLeftPosition
                oItem.Width = 65
                oItem.Top = iButtonsHeight
                oItem.Height = 19
                oItem.LinkTo = "add"
                oButton = oItem.Specific
                oButton.Caption = oLng(oItem.UniqueID, "Delete")
                oItem.FromPane = 9
                oItem.ToPane = 9
            End If

            '--------------View button

            sFuncName = "Adding a View button"
            ' The View button is always added, whatever the configuration flags are.
            oItem = oForm.Items.Add("view", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            iButtonsLeftPosition = iButtonsLeftPosition + 70
            oItem.Left = iButtonsLeftPosition
            oItem.Width = 65
            oItem.Top = iButtonsHeight
            oItem.Height = 19
            oItem.LinkTo = "add"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "View")
            oItem.FromPane = 9
            oItem.ToPane = 9


        Catch ex As Exception
            ' Any failure stops the remaining layout, so items added before the error stay on the
            ' form. The error is shown on the status bar and logged.
            App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Globals.LogInfo("Error in sub SBOHandler::AddItemsToPanel : " & ex.Message)

        End Try

    End Sub


    ''' <summary>
    ''' Picks the configuration row that describes the given form. Form type "139" whose combo "81"
    ''' holds "6" is treated as a draft. Form type "385" uses a different lookup, keyed on whether
    ''' combo "14" holds "A". All other forms use their own type and IsDraft. The result may be
    ''' Nothing, which callers check for.
    ''' </summary>
    Private Shared Function Form2Data(ByRef oTabForm As SAPbouiCOM.Form) As DataRow
        Form2Data = Nothing

        ' When type "139" has any combo value other than "6", control falls through to the general
        ' lookup at the end.
        If oTabForm.TypeEx = "139" Then
            Dim oItem As SAPbouiCOM.Item = oTabForm.Items.Item("81")
            Dim oCombo As SAPbouiCOM.ComboBox = oItem.Specific
            Dim sDocTypeCombo As String = oCombo.Selected.Value
            If sDocTypeCombo = "6" Then
                Return oConfig.Form2Data(oTabForm.TypeEx, True)
            End If
        End If

        If oTabForm.TypeEx = "385" Then
            Dim bIsSupplier As Boolean = False
            Dim oItem As SAPbouiCOM.Item = oTabForm.Items.Item("14")
            Dim oCombo As SAPbouiCOM.ComboBox = oItem.Specific
            Dim oValueObject As SAPbouiCOM.ValidValue
            oValueObject = oCombo.Selected
            ' Calls oCombo.Selected directly, so this assumes combo "14" has a selection.
            Return oConfig.Form2DanaBank(oValueObject.Value = "A")
        End If

        Return oConfig.Form2Data(oTabForm.TypeEx.ToString, IsDraft(oTabForm))

    End Function


    'Usage: call each time we enter a new form with all it's transactionic data
    Private Shared Function FindDataByConfig(ByRef oTabForm As SAPbouiCOM.Form, Optional ByVal bDraft As Boolean = False) As FormData
        ' The configuration row supplies IdItem, the control that holds the document number, and
        ' TableName, the table it belongs to.
        Dim oRow As DataRow = Form2Data(oTabForm)
        If oRow Is Nothing Then Return Nothing

        Dim oItem As SAPbouiCOM.Item = oTabForm.Items.Item(oRow.Item("IdItem"))
        ' Only edit-text controls are accepted. Any other item type, or no configuration row,
        ' gives Nothing.
        If oItem.Type <> SAPbouiCOM.BoFormItemTypes.it_EDIT Then Return Nothing
        Dim FindCondData As New FormData
        FindCondData.ControlKey = oRow.Item("IdItem")
        FindCondData.TableName = oRow.Item("TableName")
        Dim sDocumentNumber As String = oItem.Specific.Value
        sDocumentNumber = ReplaceCardId(sDocumentNumber, oTabForm.TypeEx)
        If oTabForm.TypeEx = "385" Then
            ' For type "385" the ReplaceCardId result is discarded. The raw control value is used
            ' with dashes removed, so "12-34" becomes "1234".
            sDocumentNumber = Replace(oItem.Specific.Value, "-", "")
        End If

        'In case of marketing document -> need to know which document of the matrix has been selected
        If oTabForm.TypeEx = "229" Then
            oItem = oTabForm.Items.Item("8")
            With CType(oItem.Specific, SAPbouiCOM.Matrix)
                ' Matrix rows are 1-based. The loop does not stop at a match, so the last selected
                ' row's first-column value wins. With single selection that is the only selected
                ' row.
                For i_row As Integer = 1 To .Columns.Item(1).Cells.Count
                    If .IsRowSelected(i_row) Then
                        sDocumentNumber = .Columns.Item(1).Cells.Item(i_row).Specific.Value
                    End If
                Next
            End With
        End If

        ' For drafts, DocEntry from the first row of the form's first DB data source serves as
        ' both entry and number. The table is forced to "ODRF", overriding the configured one.
        If bDraft Then
            FindCondData.DocumentEntry = oTabForm.DataSources.DBDataSources.Item(0).GetValue("DocEntry", 0)
            FindCondData.DocumentNumber = FindCondData.DocumentEntry
            FindCondData.TableName = "ODRF"
        Else
            FindCondData.DocumentNumber = sDocumentNumber
        End If
        Return FindCondData

    End Function

    ''' <summary>
    ''' Returns True when the name exactly matches one of the listed table names. Any other name
    ''' reaches End Function and gets the Boolean default, False.
    ''' </summary>
    Public Shared Function IsTableA1(ByVal sTableName As String) As Boolean

        If sTableName = "A1GEN_PROJ_SITE" Or sTableName = "A1SALE_BUILDING" Or sTableName = "A1SALE_FLOOR" Or _
         sTableName = "A1SALE_ASSET" Or sTableName = "A1SALE_PRICE_LIST" Or sTableName = "A1SALE_CONTRACT" Or _
         sTableName = "A1SALE_ADD_TO_CON" Or sTableName = "A1SALE_SPECIFICTON" Or sTableName = "A1RENT_BUILDING" Or _
         sTableName = "A1RENT_FLOOR" Or sTableName = "A1RENT_ASSET" Or sTableName = "A1RENT_CONTRACT" Or _
         sTableName = "A1GEN_PROJ_SITE" Or sTableName = "A1CONS_SUBPROJECTS" Or sTableName = "A1CONS_CONTRACTS" Or _
         sTableName = "A1CONS_CNTRC_BILLS" Then
            Return True
        End If

    End Function


    ''' <summary>
    ''' Creates the target database or schema on whichever server type bSQL selects. Returns True on
    ''' success. It also returns True when the error's Err.Number is 5, since that error is not
    ''' treated as a failure. Any other error is logged, shown on the status bar, and gives False.
    ''' </summary>
    Private Shared Function CreateDB(ByVal sDBName As String) As Boolean
        Dim strConection2DB As String = BuildConnectionString(True)
        Dim sqlstr As String = ""

        Dim SBOCommand As Odbc.OdbcCommand
        Dim SBOConnection As Odbc.OdbcConnection
        Dim SBOReader As Odbc.OdbcDataReader

        ' For the non-SQL Server path, an ODBC "create schema" is issued with the name
        ' upper-cased. The name is wrapped in double quotes, with any embedded quote doubled so it
        ' stays part of the identifier.
        If bSQL = False Then

            SBOConnection = Nothing
            SBOCommand = Nothing
            SBOReader = Nothing


            Try
                'Create DB 
                SBOConnection = New Odbc.OdbcConnection(strConection2DB)
                SBOConnection.Open()
                SBOCommand = SBOConnection.CreateCommand

                sqlstr = "create schema """ & Replace(sDBName.ToUpper, """", """""") & """;"

                SBOCommand.CommandText = sqlstr
                SBOCommand.ExecuteNonQuery()
                SBOConnection.Close()
            Catch ex As Exception
                If Err.Number <> 5 Then
                    Globals.LogInfo("Error in sub SBOHandler::CreateDB: " & ex.Message & vbNewLine & "SQL Query : " & sqlstr)
                    App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    Return False
                End If
            Finally
                ' The reader is never opened on this path and stays Nothing. The cleanup runs
                ' whether or not the statement succeeded.
                Globals.Cleanup(SBOReader, SBOCommand, SBOConnection)
            End Try

        Else

            Dim SBOSqlConnection As SqlClient.SqlConnection = Nothing
            Dim SBOSqlCommand As SqlClient.SqlCommand = Nothing
            Dim SBOSQLReader As SqlClient.SqlDataReader = Nothing


            Try
                'Create DB done
                SBOSqlConnection = New SqlClient.SqlConnection(strConection2DB)
                SBOSqlConnection.Open()
                SBOSqlCommand = SBOSqlConnection.CreateCommand()

                ' The existence check compares against the @DBName parameter, so running it twice
                ' does nothing the second time. The CREATE DATABASE name cannot be a parameter, so
                ' it is bracketed, with any "]" doubled.
                sqlstr = "IF NOT EXISTS (SELECT * FROM master..sysdatabases WHERE Name = @DBName) CREATE DATABASE [" & Replace(sDBName, "]", "]]") & "]"

                Globals.LogInfo("SBOHandler::CreateDB Start to create DB: " & vbNewLine & "SQL Query : " & sqlstr)

                SBOSqlCommand.CommandText = sqlstr
                SBOSqlCommand.Parameters.AddWithValue("@DBName", sDBName)
                SBOSqlCommand.ExecuteNonQuery()

                SBOSqlConnection.Close()
                ' Clearing the pool drops the pooled physical connection, rather than leaving it
                ' open against the server.
                SBOSqlConnection.ClearPool(SBOSqlConnection)
                Globals.LogInfo("SBOHandler::CreateDB DB created successfully or exists")

            Catch ex As Exception

                ' Same rule as the ODBC branch: only an error whose number is not 5 makes the
                ' function return False.
                If Err.Number <> 5 Then
                    Globals.LogInfo("Error in sub SBOHandler::CreateDB: " & ex.Message & vbNewLine & "SQL Query : " & sqlstr)
                    App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    Return False
                End If

            Finally

                Globals.Cleanup(SBOSQLReader, SBOSqlCommand, SBOSqlConnection)

            End Try

        End If

        Return True

    End Function

    ''' <summary>
    ''' Creates the "ScanDocs" DataTable on the form, binds it to the shared oGrid, and sets each
    ''' column's type, caption and visibility. The grid column names must match the DataTable column
    ''' names used here. Adding a DataTable with an ID already on the form fails, so this runs once
    ''' per form.
    ''' </summary>
    Private Shared Sub BuildColumns(ByVal oForm As SAPbouiCOM.Form)

        ' Uses unstructured error handling. Any failing step jumps to ErrHandler, and the columns
        ' after it are left unconfigured.
        On Error GoTo ErrHandler

        Dim Dcolumn As SAPbouiCOM.DataColumn
        Dim oCol As SAPbouiCOM.GridColumn

        oDataTable = oForm.DataSources.DataTables.Add("ScanDocs")
        Dcolumn = oDataTable.Columns.Add("Code", SAPbouiCOM.BoFieldsType.ft_Text, 254)
        Dcolumn = oDataTable.Columns.Add("DocNumber", SAPbouiCOM.BoFieldsType.ft_Text, 254)
        Dcolumn = oDataTable.Columns.Add("DocTable", SAPbouiCOM.BoFieldsType.ft_Text, 254)
        Dcolumn = oDataTable.Columns.Add("Path", SAPbouiCOM.BoFieldsType.ft_Text, 254)
        Dcolumn = oDataTable.Columns.Add("Remarks", SAPbouiCOM.BoFieldsType.ft_Text, 254)
        Dcolumn = oDataTable.Columns.Add("Description", SAPbouiCOM.BoFieldsType.ft_Text, 254)
        ' The Date column is stored as a date field, but the grid shows it as a plain edit-text
        ' column below.
        Dcolumn = oDataTable.Columns.Add("Date", SAPbouiCOM.BoFieldsType.ft_Date, 254)
        Dcolumn = oDataTable.Columns.Add("Time", SAPbouiCOM.BoFieldsType.ft_Text, 254)
        Dcolumn = oDataTable.Columns.Add("UserName", SAPbouiCOM.BoFieldsType.ft_Text, 254)
        Dcolumn = oDataTable.Columns.Add("Type", SAPbouiCOM.BoFieldsType.ft_Text, 254)


        oGrid.DataTable = oDataTable

        ' Code, DocNumber and DocTable stay hidden. They carry key values for each row without
        ' showing them to the user.
        oCol = oGrid.Columns.Item("Code")

        oCol.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oCol.TitleObject.Caption = "Code"
        oCol.Visible = False

        oCol = oGrid.Columns.Item("DocNumber")

        oCol.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oCol.TitleObject.Caption = "Document Number"
        oCol.Visible = False

        oCol = oGrid.Columns.Item("DocTable")

        oCol.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oCol.TitleObject.Caption = "Document Table"
        oCol.Visible = False


        oCol = oGrid.Columns.Item("Path")

        oCol.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        ' Visible columns get their caption from oLng, keyed by the column's UniqueID, with the
        ' English text as the fallback argument.
        oCol.TitleObject.Caption = oLng(oCol.UniqueID, "Path")
        oCol.Editable = True

        oCol = oGrid.Columns.Item("Remarks")

        oCol.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oCol.TitleObject.Caption = oLng(oCol.UniqueID, "Remarks")
        oCol.Editable = True

        oCol = oGrid.Columns.Item("Description")

        oCol.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oCol.TitleObject.Caption = oLng(oCol.UniqueID, "Description")
        oCol.Editable = True


        oCol = oGrid.Columns.Item("Date")

        oCol.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oCol.TitleObject.Caption = oLng(oCol.UniqueID, "Date")
        oCol.Editable = True

        oCol = oGrid.Columns.Item("Time")

        oCol.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oCol.TitleObject.Caption = oLng(oCol.UniqueID, "Time")
        oCol.Editable = True


        oCol = oGrid.Columns.Item("UserName")

        oCol.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oCol.TitleObject.Caption = oLng(oCol.UniqueID, "User")
        oCol.Editable = True


        oCol = oGrid.Columns.Item("Type")

        oCol.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        oCol.TitleObject.Caption = oLng(oCol.UniqueID, "Type")
        oCol.Editable = True

        ' Exits before the handler so that a successful run does not fall into the error
        ' reporting.
        Exit Sub
ErrHandler:
        ' Err.Description holds the failure text. It is shown on the status bar and written to the
        ' log.
        App.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub DocsForm::BuildColumns: " & Err.Description)


    End Sub
End Class
End Namespace
