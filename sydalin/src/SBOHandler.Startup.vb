Imports System.IO

Namespace sydalin
Partial Public Class SBOHandler

    ''' <summary>
    ''' Adds the add-on's context-menu entries to one form instance. A single MenuCreationParams
    ''' object is reused: each block overwrites UniqueID, String and Image before AddEx, so Type,
    ''' set once, carries over to every entry. Every ID ends with the form's UniqueID, which lets
    ''' DeleteMenuItemsFromForm remove the entries of this instance only.
    ''' </summary>
    Private Shared Sub AddMenuItemsToForm(ByVal oMenuForm As SAPbouiCOM.Form)

        ' A missing form is only logged, and no entries are added.
        If oMenuForm Is Nothing Then
            LogInfo("SBOHandler::AddMenuItemsToForm oMenuForm is nothing")
            Exit Sub
        End If

        Dim oCreationPackage As SAPbouiCOM.MenuCreationParams
        ' The creation params come from the application object, so App must already be connected
        ' before this method runs.
        oCreationPackage = App.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
        If oCreationPackage Is Nothing Then
            LogInfo("SBOHandler::AddMenuItemsToForm oCreationPackage is nothing")
            Exit Sub
        End If

        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "mnuScan_" & oMenuForm.UniqueID
        ' The text is asked from oLng under the "scan_btn" key, with "Scan..." passed alongside
        ' it.
        oCreationPackage.String = oLng("scan_btn", "Scan...")
        ' Icons are loaded from image files in the folder of the running executable.
        oCreationPackage.Image = Application.StartupPath + "\scan.png"
        ' Any error from AddEx is swallowed, so a failure on one entry does not stop the entries
        ' after it.
        Try
            oMenuForm.Menu.AddEx(oCreationPackage)
        Catch ex As Exception

        End Try


        oCreationPackage.UniqueID = "mnuStop_" & oMenuForm.UniqueID
        oCreationPackage.String = oLng("stop_btn", "Stop Scan")
        oCreationPackage.Image = Application.StartupPath + "\stop.png"
        Try
            oMenuForm.Menu.AddEx(oCreationPackage)
        Catch ex As Exception

        End Try

        oCreationPackage.UniqueID = "mnuSend_" & oMenuForm.UniqueID
        oCreationPackage.String = oLng("send_btn", "Send2ERP")
        oCreationPackage.Image = Application.StartupPath + "\clip.png"
        Try
            oMenuForm.Menu.AddEx(oCreationPackage)
        Catch ex As Exception

        End Try

        oCreationPackage.UniqueID = "mnuDocs_" & oMenuForm.UniqueID
        oCreationPackage.String = oLng("docs_btn", "Docs...")
        oCreationPackage.Image = Application.StartupPath + "\docs.png"
        Try
            oMenuForm.Menu.AddEx(oCreationPackage)
        Catch ex As Exception

        End Try

        ' The copy-documents entry goes only on form types 133 and 141. DeleteMenuItemsFromForm
        ' checks the same two types when removing it.
        If oMenuForm.TypeEx = "133" Or oMenuForm.TypeEx = "141" Then
            oCreationPackage.UniqueID = "mnuLinks_" & oMenuForm.UniqueID
            oCreationPackage.String = oLng("lnks_btn", "Copy documents")
            oCreationPackage.Image = Application.StartupPath + "\copy.png"
            Try
                oMenuForm.Menu.AddEx(oCreationPackage)
            Catch ex As Exception

            End Try
        End If

        ' Type 141 matches here and in the block above, so it gets both copy entries.
        If oMenuForm.TypeEx = "143" Or oMenuForm.TypeEx = "141" Or oMenuForm.TypeEx = "179" Then
            oCreationPackage.UniqueID = "mnuDraft_" & oMenuForm.UniqueID
            oCreationPackage.String = oLng("drft_btn", "Copy draft")
            oCreationPackage.Image = Application.StartupPath + "\copy.png"
            Try
                oMenuForm.Menu.AddEx(oCreationPackage)
            Catch ex As Exception

            End Try
        End If

        oCreationPackage.UniqueID = "mnuBtnShow_" & oMenuForm.UniqueID
        oCreationPackage.String = oLng("btnshow", "Show syletor buttons")
        ' The empty image clears the icon left over from the previous entry on the reused params
        ' object.
        oCreationPackage.Image = ""

        ' Wrapping both the list and the type in commas matches whole entries only. With a list of
        ' "133,1410", the search for ",141," in ",133,1410," returns -1, so type 141 counts as not
        ' hidden and the item is shown ticked.
        If ("," & sFormsHideButtons & ",").IndexOf("," & oMenuForm.TypeEx & ",") = -1 Then
            oCreationPackage.Checked = True
        Else
            oCreationPackage.Checked = False
        End If

        Try
            oMenuForm.Menu.AddEx(oCreationPackage)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds one form type to, or removes it from, the comma-separated list of forms whose buttons
    ''' are hidden. It then writes the new list through oConfigTable, so the shared string and the
    ''' stored setting change together. sFormsHideButtons must not be Nothing, because its Length
    ''' and IndexOf are used.
    ''' </summary>
    Private Shared Sub HideButtons(ByVal sFormType As String, ByVal bHide As Boolean)
        If bHide Then
            ' The same comma-wrapped match means a type that is already listed is not added twice,
            ' and nothing is written.
            If ("," & sFormsHideButtons & ",").IndexOf("," & sFormType & ",") = -1 Then
                ' This avoids a leading comma. "" plus "133" gives "133", and "133" plus "141"
                ' gives "133,141".
                If sFormsHideButtons.Length > 0 Then
                    sFormsHideButtons = sFormsHideButtons & "," & sFormType
                Else
                    sFormsHideButtons = sFormType
                End If

                oConfigTable.FormsHideButtons("") = sFormsHideButtons
            End If
        Else
            ' This test is a plain substring search, so the rebuild runs whenever sFormType
            ' appears anywhere in the text. The loop below drops only entries that equal it
            ' exactly, so removing "141" from "1410" writes "1410" back unchanged.
            If sFormsHideButtons.IndexOf(sFormType) > -1 Then
                Dim oArray
                Dim index As Long

                ' The list is rebuilt from each entry that differs from sFormType, each followed
                ' by a comma. Removing "141" from "133,141,179" gives "133,179,", and every
                ' duplicate copy of the type is dropped.
                oArray = sFormsHideButtons.Split(",")
                sFormsHideButtons = ""
                For index = LBound(oArray) To UBound(oArray)
                    If oArray(index) <> sFormType Then
                        sFormsHideButtons = sFormsHideButtons & oArray(index) & ","
                    End If
                Next index
                ' This removes the trailing comma. If every entry was removed, the result is "".
                sFormsHideButtons = sFormsHideButtons.TrimEnd(",")
                oConfigTable.FormsHideButtons("") = sFormsHideButtons
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts the add-on. It connects to the running Business One client with the command-line key.
    ''' If smadardb.ini is missing, or has no section for the current company, it opens the DB setup
    ''' dialog. Otherwise it builds both connection strings, creates the add-on database, opens its
    ''' tables and builds the menus. b64 selects the 64-bit ODBC driver name used in the connection
    ''' strings.
    ''' </summary>
    Public Shared Sub PrivateMain(ByVal b64 As Boolean)
        Dim sErrDesc As String = ""
        Dim bConnectFailed As Boolean

        bConnectFailed = True

        Dim sConnectionString As String
        ' The whole command-line text becomes the key passed to GuiApi.Connect.
        sConnectionString = Command()
        Dim oApp As SAPbouiCOM.Application = Nothing


        'Read config file to local format
        oConfig = New SyletorInterfaceConfig()
        ' m_b64 is set before any connection string is built, because both string builders read it
        ' to pick the driver name.
        m_b64 = b64


        ' The loop repeats only when the user picks Retry after a failure. bConnectFailed is
        ' cleared at the start of each pass.
        Do While bConnectFailed
            bConnectFailed = False
            Try
                GuiApi = New SAPbouiCOM.SboGuiApi

                ' An empty key throws straight into the Catch below. On the first pass sErrDesc is
                ' still "", so the message box has an empty caption.
                If sConnectionString = "" Then
                    Throw New Exception("SAP software key undefined")
                End If

                ' sErrDesc names the current step. If that step throws, it becomes the caption of
                ' the error message box.
                sErrDesc = "Connect using key"
                GuiApi.Connect(sConnectionString)

                sErrDesc = "Get application instance"
                oApp = GuiApi.GetApplication()
                ' App is the shared WithEvents field, so from here on its events are handled by
                ' this class.
                App = oApp

                Dim sFileSyletorDB As String = Application.StartupPath & "\smadardb.ini"
                Dim fFile As FileInfo = New FileInfo(sFileSyletorDB)
                Dim sDBSection As String
                Dim sMsg As String
                ' Without the settings file, the DB dialog opens with CompleteBuildConnString as
                ' its callback, and that callback leads to AfterDBInit. bRun is set first so that
                ' AfterDBInit does not start a second message loop. The Run call here keeps the
                ' process alive, and Exit Sub skips the startup steps below.
                If Not fFile.Exists Then
                    sMsg = "PrivateMain::smadardb.ini not exists"
                    LogInfo(sMsg)
                    Dim pDB As DB = New DB(oApp, oLng, m_b64)

                    bRun = True

                    pDB.DoModal(AddressOf CompleteBuildConnString)
                    Application.Run()
                    Exit Sub
                Else
                    sDBSection = INIReadSections(sFileSyletorDB)
                    Dim arrSections As Object

                    ' The section names are split on Chr(0) into one array element per name.
                    arrSections = sDBSection.Split(Chr(0))
                    Dim strDatabaseName As String
                    Dim iFind As Boolean
                    Dim iIndex As Long

                    ' The comparison ignores case, so a section "COMPANY1" matches a database
                    ' named "Company1".
                    strDatabaseName = App.Company.DatabaseName
                    iFind = False
                    For iIndex = LBound(arrSections) To UBound(arrSections)
                        If strDatabaseName.ToUpper = arrSections(iIndex).ToUpper Then
                            iFind = True
                            Exit For
                        End If
                    Next iIndex

                    ' When no section matches the company, ReadDBInformation opens the DB dialog
                    ' prefilled from the file. The message loop then keeps the process running, as
                    ' in the missing-file case.
                    If Not iFind Then
                        bRun = True

                        sMsg = "PrivateMain::syletor.ini filie failed"
                        LogInfo(sMsg)
                        ReadDBInformation()

                        Application.Run()
                        Exit Sub
                    End If
                End If

            Catch ex As Exception
                ' GuiApi is cleared so that the next pass creates a new one. Application.Exit
                ' below runs even when Retry is chosen, and the loop still tries again.
                GuiApi = Nothing
                Dim sDesc As String = "Error connecting to SAP Business One." & _
                    "Make sure the application is open, " & vbCrLf & _
                    "and press Retry to try again, or Cancel to exit." & _
                    vbCrLf & vbCrLf & ex.Message
                ' Retry sets the flag so the loop runs once more. Cancel leaves it False, and the
                ' loop ends.
                If MsgBox.Show(sDesc, sErrDesc, MessageBoxButtons.RetryCancel, MessageBoxIcon.Exclamation) = DialogResult.Retry Then
                    bConnectFailed = True
                End If
                GC.Collect()
                Application.Exit()
            End Try
        Loop

        ' If no application object was obtained, for example after Cancel on the first failure,
        ' the add-on exits here.
        If oApp Is Nothing Then
            GC.Collect()
            Application.Exit()
            Exit Sub
        End If

        Try
            oApp.SetStatusBarMessage("Syletor Interface: creating new SAP handler...", SAPbouiCOM.BoMessageTime.bmt_Short, False)


            ' These steps follow the order of AfterDBInit, except that the settings table is
            ' opened before the translation table and UseNum is applied.
            Handler = New SBOHandler(oApp)
            ' BuildConnectionString also sets bSQL from DBType. It may prompt for a password and
            ' store it when none is saved.
            sConStr = BuildConnectionString()

            sSAPConStr = BuildSAPConnectionString()

            ' GetSyletorDBName reads InitialCatalog from "Connection", or from the
            ' company-specific section when that is empty.
            If Not CreateDB(GetSyletorDBName()) Then
                App.SetStatusBarMessage("Syletor DataBase not created ", SAPbouiCOM.BoMessageTime.bmt_Medium, True)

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
                App = Nothing
                GC.Collect()
                Application.Exit()
                Exit Sub
            End If


            oApp.SetStatusBarMessage("Syletor Interface: check Settings table...", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            oConfigTable = New ConfigTable(oApp, GetSyletorDBName(), sConStr, sSAPConStr, bSQL)
            Dim bUseNum As Boolean

            bUseNum = False
            ' Only the exact value "Y" selects the Number item for OJDT. Any other value,
            ' including empty, selects TransId.
            If oConfigTable.UseNum = "Y" Then
                oConfig.SetItemNameByTableName("OJDT", "Number", "141")
            Else
                oConfig.SetItemNameByTableName("OJDT", "TransId", "5")
            End If

            oApp.SetStatusBarMessage("Syletor Interface: check Translate table...", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            oLng = New TransTable(App, GetSyletorDBName(), sConStr, True, bSQL)

            oApp.SetStatusBarMessage("Syletor Interface: check ScanDocs table...", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            oScanDocs = New ScanDocsTable(oApp, sConStr, sSAPConStr, GetSyletorDBName(), bSQL)

            oApp.SetStatusBarMessage("Syletor Interface: All tables created successfully or exist", SAPbouiCOM.BoMessageTime.bmt_Short, False)

            ' The menus come last because they receive the handler and both table objects.
            menuItems = New AddingMenuItems(oApp, Handler, oScanDocs, oConfigTable)

            oApp.SetStatusBarMessage("Syletor Interface: menu created successfully or exists", SAPbouiCOM.BoMessageTime.bmt_Short, False)
        Catch ex As Exception
            ' The error is shown before App is cleared, because the status bar needs the
            ' application object.
            App.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)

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
            App = Nothing
            GC.Collect()
            Application.Exit()
            Exit Sub
        End Try

        ' This is reached only after the Try completed, so oLng is set. The omitted second
        ' argument uses the default message time.
        App.SetStatusBarMessage(oLng("smsl", "Syletor module was successfully loaded!"), , False)

        ' bRun is True only if it was set earlier on the dialog paths. Otherwise Application.Run
        ' blocks here until Application.Exit is called.
        If Not bRun Then
            Application.Run()
            bRun = True
        End If
    End Sub

    ''' <summary>
    ''' Reads the saved settings and opens the DB dialog prefilled with them. The company's own
    ''' section supplies DataSource, InitialCatalog, UserID, Password and CompanyCode. The
    ''' "Connection" section, or "Connection_" plus the company database name, supplies the add-on
    ''' database values.
    ''' </summary>
    Private Shared Sub ReadDBInformation()
        Dim bKill As Boolean
        Dim sMsg As String

        Try
            Dim sFileSyletorDB As String = Application.StartupPath + "\smadardb.ini"
            Dim sType As String
            Dim sSource As String
            Dim sUser As String
            Dim sPass As String
            Dim sDBName As String
            Dim sSection As String
            Dim sKill As String

            sSection = App.Company.DatabaseName
            ' DBType defaults to "SQL". Only the exact text "SQL" sets bSQL.
            sType = INIRead(sFileSyletorDB, "Common", "DBType", "SQL")
            bSQL = (sType = "SQL")
            sSource = INIRead(sFileSyletorDB, sSection, "DataSource")
            sDBName = INIRead(sFileSyletorDB, sSection, "InitialCatalog")
            sUser = INIRead(sFileSyletorDB, sSection, "UserID")
            sPass = INIRead(sFileSyletorDB, sSection, "Password")
            ' Stored passwords are kept encrypted. An empty one is passed on as empty rather than
            ' decrypted.
            If sPass <> "" Then
                sPass = Decrypt(sPass)
            End If

            Dim sCode As String
            sCode = INIRead(sFileSyletorDB, sSection, "CompanyCode")

            sSection = "Connection"
            Dim sSAPSource As String
            Dim sSAPName As String
            Dim sSAPUser As String
            Dim sSAPPass As String

            sSAPSource = INIRead(sFileSyletorDB, sSection, "DataSource")
            ' If "Connection" has no DataSource, all four keys are read from the company-specific
            ' section instead. For example, database "Company1" gives "Connection_Company1".
            If sSAPSource = "" Then
                sSection = "Connection_" & App.Company.DatabaseName
                sSAPSource = INIRead(sFileSyletorDB, sSection, "DataSource")
            End If
            sSAPName = INIRead(sFileSyletorDB, sSection, "InitialCatalog")
            sSAPUser = INIRead(sFileSyletorDB, sSection, "UserID")
            sSAPPass = INIRead(sFileSyletorDB, sSection, "Password")
            If sSAPPass <> "" Then
                sSAPPass = Decrypt(sSAPPass)
            End If

            sKill = INIRead(sFileSyletorDB, "Common", "Kill", "")
            ' Only the exact text "False" gives bKill False. A missing key, read as "", or any
            ' other text gives True.
            bKill = IIf(sKill = "False", False, True)

            Dim pDB As DB = New DB(App, oLng, m_b64)

            pDB.SetInformation(sType, bKill, sSource, sDBName, sUser, sPass, sSAPSource, sSAPName, sSAPUser, sSAPPass, sCode)
            pDB.DoModal(AddressOf CompleteBuildConnString)
        Catch ex As Exception
            ' On any error the dialog is not opened. The error is only shown and logged, and the
            ' caller still enters its message loop.
            App.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            sMsg = "Error in sub ConfigForm::ReadDBInformation: " & ex.Message
            LogInfo(sMsg)
        End Try
    End Sub

    ''' <summary>
    ''' Reads sField from table sTableName for the current SAP user. It returns True only when the
    ''' first row's value is "Y". No rows, any other value, or any error returns False. Only the
    ''' user name has its quotes doubled, so "ab'c" becomes "ab''c"; the field and table names go
    ''' into the SQL text as given.
    ''' </summary>
    Private Shared Function CheckTrans(ByVal sTableName As String, ByVal sField As String) As Boolean
        Dim sSQL As String
        Dim sUserName As String

        sUserName = App.Company.UserName
        sUserName = sUserName.Replace("'", "''")
        sSQL = ""

        ' bSQL picks SqlClient or ODBC. It is set by the connection-string builders, so they must
        ' run before this.
        If bSQL Then
            Dim oCon As SqlClient.SqlConnection = Nothing
            Dim oCmd As SqlClient.SqlCommand = Nothing
            Dim oRS As SqlClient.SqlDataReader = Nothing

            Try
                oCon = New SqlClient.SqlConnection(sConStr)
                oCon.Open()
                sSQL = "SELECT " & sField & " FROM [" & sTableName & "]" & " WHERE UserName LIKE N'" & sUserName & "'"

                oCmd = New SqlClient.SqlCommand(sSQL, oCon)
                ' CloseConnection makes closing the reader also close oCon.
                oRS = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
                If oRS.HasRows Then
                    Dim sTrans As String = ""
                    If oRS.Read Then
                        sTrans = oRS.Item(sField).ToString
                    End If
                    oRS.Close()
                    ' ClearPool drops the pooled connections for this connection; this is done
                    ' only in the SqlClient branch.
                    SqlClient.SqlConnection.ClearPool(oCon)
                    Return (sTrans = "Y")
                End If
            Catch x As Exception
                Dim sMsg As String = "Error in sub SBOHandler::CheckTrans: " & x.Message & vbCrLf & "SQL Query : " & sSQL
                LogInfo(sMsg)
            Finally
                ' Cleanup runs on every path, including the early Return, and releases the reader,
                ' command and connection.
                Cleanup(oRS, oCmd, oCon)
            End Try
        Else
            Dim oCon As Odbc.OdbcConnection = Nothing
            Dim oCmd As Odbc.OdbcCommand = Nothing
            Dim oRS As Odbc.OdbcDataReader = Nothing

            Try
                oCon = New Odbc.OdbcConnection(sConStr)
                oCon.Open()
                ' The ODBC branch qualifies the table by the add-on database name, with both names
                ' upper-cased. Database "syl" and table "Users" give SYL.USERS.
                sSQL = "SELECT " & sField & " FROM " & GetSyletorDBName().ToUpper & "." & sTableName.ToUpper & " WHERE UserName LIKE N'" & sUserName & "'"

                oCmd = New Odbc.OdbcCommand(sSQL, oCon)
                oRS = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
                If oRS.HasRows Then
                    Dim sTrans As String = ""
                    If oRS.Read Then
                        sTrans = oRS.Item(sField).ToString
                    End If
                    oRS.Close()
                    Return (sTrans = "Y")
                End If
            Catch x As Exception
                Dim sMsg As String = "Error in sub SBOHandler::CheckTrans: " & x.Message & vbCrLf & "SQL Query : " & sSQL
                LogInfo(sMsg)
            Finally
                Cleanup(oRS, oCmd, oCon)
            End Try
        End If
        Return False
    End Function


    ''' <summary>
    ''' Reports whether the table exists. SQL Server looks in schema dbo. ODBC looks in the schema
    ''' named after the upper-cased add-on database and matches the upper-cased table name. Any
    ''' error is logged, and the result is False.
    ''' </summary>
    Private Shared Function CheckTableExists(ByVal sTableName As String) As Boolean
        Dim bReturn As Boolean = False
        Dim sSQL As String

        sSQL = ""

        If bSQL Then
            Dim oCon As SqlClient.SqlConnection = Nothing
            Dim oCmd As SqlClient.SqlCommand = Nothing
            Dim oRS As SqlClient.SqlDataReader = Nothing

            Try
                oCon = New SqlClient.SqlConnection(sConStr)
                oCon.Open()
                sSQL = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA='dbo' AND TABLE_NAME like N'" & sTableName & "'"

                oCmd = New SqlClient.SqlCommand(sSQL, oCon)
                oRS = oCmd.ExecuteReader()
                ' HasRows is enough here, so no row is read.
                bReturn = oRS.HasRows

                oRS.Close()
                oCon.Close()
                SqlClient.SqlConnection.ClearPool(oCon)
            Catch x As Exception
                Dim sMsg As String = "Error in sub SBOHandler::CheckTableExists: " & x.Message & vbCrLf & "SQL Query : " & sSQL
                LogInfo(sMsg)
            Finally
                Cleanup(oRS, oCmd, oCon)
            End Try
        Else
            Dim oCon As Odbc.OdbcConnection = Nothing
            Dim oCmd As Odbc.OdbcCommand = Nothing
            Dim oRS As Odbc.OdbcDataReader = Nothing

            Try
                oCon = New Odbc.OdbcConnection(sConStr)
                oCon.Open()
                sSQL = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA= '" & GetSyletorDBName().ToUpper & "' AND TABLE_NAME like N'" & sTableName.ToUpper & "'"

                oCmd = New Odbc.OdbcCommand(sSQL, oCon)
                oRS = oCmd.ExecuteReader()
                bReturn = oRS.HasRows

                oRS.Close()
                oCon.Close()
            Catch x As Exception
                Dim sMsg As String = "Error in sub SBOHandler::CheckTableExists: " & x.Message & vbCrLf & "SQL Query : " & sSQL
                LogInfo(sMsg)
            Finally
                Cleanup(oRS, oCmd, oCon)
            End Try
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Returns "" when neither section has InitialCatalog. The fallback section needs App to be
    ''' connected to a company.
    ''' </summary>
    Private Shared Function GetSyletorDBName() As String
        Dim sSyletorDBname As String
        Dim sFileSyletorDB As String = Application.StartupPath + "\smadardb.ini"
        Dim sDBSection As String = "Connection"

        sSyletorDBname = INIRead(sFileSyletorDB, sDBSection, "InitialCatalog")
        If sSyletorDBname = "" Then
            sDBSection = "Connection_" & App.Company.DatabaseName
            sSyletorDBname = INIRead(sFileSyletorDB, sDBSection, "InitialCatalog")
        End If
        Return sSyletorDBname
    End Function

    ''' <summary>
    ''' Builds the connection string for the company database from the company's own section, and
    ''' sets bSQL as a side effect. When no password is saved, the user is prompted, and the answer
    ''' is stored encrypted for later runs.
    ''' </summary>
    Private Shared Function BuildSAPConnectionString() As String
        Dim sConStr As String
        Dim sFileSyletorDB As String = Application.StartupPath + "\smadardb.ini"
        Dim sType As String
        Dim sDBName As String
        Dim sPass As String
        Dim sSAPSource As String
        Dim sSAPuser As String
        Dim sSection As String

        sSection = App.Company.DatabaseName
        sType = INIRead(sFileSyletorDB, "Common", "DBType", "SQL")
        bSQL = (sType = "SQL")
        sSAPSource = INIRead(sFileSyletorDB, sSection, "DataSource")
        sDBName = INIRead(sFileSyletorDB, sSection, "InitialCatalog")
        sSAPuser = INIRead(sFileSyletorDB, sSection, "UserID")
        sPass = INIRead(sFileSyletorDB, sSection, "Password")
        If sPass = "" Then
            sPass = Interaction.InputBox("Insert password for " & sDBName)
            INIWrite(sFileSyletorDB, sSection, "Password", Encrypt(sPass))
        Else
            sPass = Decrypt(sPass)
        End If

        sConStr = ""

        Dim sDriver As String
        If sType = "SQL" Then
            sConStr = "Data Source=" & sSAPSource & ";Initial Catalog=" & sDBName & ";Persist Security Info=True;User ID=" & sSAPuser & ";Password=" & sPass
        Else
            ' The 32-bit driver name is the default; m_b64 switches to the 64-bit name.
            sDriver = "{HDBODBC32}"
            If m_b64 Then
                sDriver = "{HDBODBC}"
            End If
            sConStr = "DRIVER=" & sDriver & ";SERVERNODE=" & sSAPSource & ";UID=" & sSAPuser & ";PWD=" & sPass
        End If
        Return sConStr
    End Function

    ''' <summary>
    ''' Returns the shared flag set by PrivateMain, so every instance reports the same value.
    ''' </summary>
    Public Function Is64() As Boolean
        Return m_b64
    End Function

    ''' <summary>
    ''' Builds the add-on database connection string. With bCreateDB, Initial Catalog is left blank
    ''' so that the connection can open before the database exists. Both SQL Server forms use a
    ''' 60-second connect timeout, and the ODBC form ignores bCreateDB.
    ''' </summary>
    Public Shared Function BuildConnectionString(Optional ByVal bCreateDB As Boolean = False) As String
        Dim sConStr As String
        Dim sFileSyletorDB As String = Application.StartupPath + "\smadardb.ini"
        Dim sType As String
        Dim sDBName As String
        Dim sUser As String
        Dim sPass As String
        Dim sSource As String
        Dim sDBSection As String = "Connection"

        sType = INIRead(sFileSyletorDB, "Common", "DBType", "SQL")
        bSQL = (sType = "SQL")
        sSource = INIRead(sFileSyletorDB, sDBSection, "DataSource")
        ' The fallback section is chosen by DataSource, while GetSyletorDBName chooses it by
        ' InitialCatalog. The remaining keys are read from whichever section is chosen here.
        If sSource = "" Then
            sDBSection = "Connection_" & App.Company.DatabaseName
            sSource = INIRead(sFileSyletorDB, sDBSection, "DataSource")
        End If

        sDBName = INIRead(sFileSyletorDB, sDBSection, "InitialCatalog")
        sUser = INIRead(sFileSyletorDB, sDBSection, "UserID")
        sPass = INIRead(sFileSyletorDB, sDBSection, "Password")
        ' A missing password is prompted for and saved encrypted under the same section, so the
        ' prompt does not repeat on later runs.
        If sPass = "" Then
            sPass = Interaction.InputBox("Insert password for " & sDBName)
            INIWrite(sFileSyletorDB, sDBSection, "Password", Encrypt(sPass))
        Else
            sPass = Decrypt(sPass)
        End If

        If sType = "SQL" Then
            If bCreateDB Then
                sConStr = "Data Source=" & sSource & ";Initial Catalog= ;Persist Security Info=True;User ID=" & sUser & ";Password=" & sPass + ";Connection Timeout= 60"
            Else
                sConStr = "Data Source=" & sSource & ";Initial Catalog=" & sDBName & ";Persist Security Info=True;User ID=" & sUser & ";Password=" & sPass + ";Connection Timeout= 60"
            End If
        Else
            Dim sDriver As String

            sDriver = "{HDBODBC32}"
            If m_b64 Then
                sDriver = "{HDBODBC}"
            End If
            sConStr = "DRIVER=" & sDriver & ";SERVERNODE=" & sSource & ";UID=" & sUser & ";PWD=" & sPass
        End If
        Return sConStr
    End Function

    ''' <summary>
    ''' This is the callback given to the DB dialog. It only forwards to AfterDBInit, which finishes
    ''' the startup.
    ''' </summary>
    Private Shared Sub CompleteBuildConnString()
        AfterDBInit()
    End Sub

End Class
End Namespace
