Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports SAPbouiCOM


Namespace sydalin
''' <summary>
''' Builds and drives a modal form in the SAP Business One UI that collects connection details for
''' two databases: the company database (txt1 to txt5) and a second database (stxt1 to stxt4). Its
''' buttons save these details to an INI file in the application folder, create the second database
''' and its tables, install stored procedure scripts or start an external editor. Every connection
''' string used for database work comes from the second database's fields. The SQL or HANA option
''' decides which driver path each operation takes.
''' </summary>
Public Class DB

    ''' <summary>
    ''' Declared WithEvents so that App_ItemEvent and App_MenuEvent receive the application's
    ''' events. Events from every open form pass through those handlers for as long as this object
    ''' lives.
    ''' </summary>
    Private WithEvents oAppSBO As SAPbouiCOM.Application

    ''' <summary>
    ''' The input form. CreateDBInput sets it, and the close event sets it back to Nothing. After
    ''' that, App_ItemEvent returns at once for every event.
    ''' </summary>
    Private oDBInput As SAPbouiCOM.Form = Nothing
    Private pTestSPForm As TestSPForm = Nothing
    ''' <summary>
    ''' True from the end of a successful CreateDBInput until the form closes. While it is set,
    ''' events from other forms pull focus back to this form and all menu events are cancelled.
    ''' </summary>
    Private bModalInputBox As Boolean
    ''' <summary>
    ''' Translation table for captions. When it is Nothing, the English default text is used.
    ''' CreateDBandTables replaces it with a table built against the newly created database.
    ''' </summary>
    Private oLng As TransTable = Nothing
    ''' <summary>
    ''' Callback stored by DoModal. It runs from the close event only when the close followed a
    ''' successful OK.
    ''' </summary>
    Private fnAddDBInfoDelegate As AddDBInfoDelegate
    Private szDataSource As String
    Private szInitCatalog As String
    Private szUser As String
    Private szPassword As String
    ''' <summary>
    ''' Starts as True so that any close without OK does not run the callback. Only the OK click
    ''' sets it to False.
    ''' </summary>
    Private bCancel As Boolean = True
    Private bSAP As Boolean
    Private bCreateDB As Boolean
    ''' <summary>
    ''' Hold the real passwords typed into txt4 and stxt4. The edit fields only ever show one
    ''' asterisk per character. These buffers are what WriteInfoToIni encrypts and what
    ''' BuildConnectionString uses.
    ''' </summary>
    Private sSAPPassTmp As String = ""
    Private sSyletorPassTmp As String = ""
    ''' <summary>
    ''' References kept so that the key handler can rewrite the masked text of the two password
    ''' fields directly.
    ''' </summary>
    Private oSAPPass As SAPbouiCOM.EditText
    Private oSyletorPass As SAPbouiCOM.EditText
    ''' <summary>
    ''' Connection string of the second database. CreateDBandTables assigns it, and CheckTableExists
    ''' and CheckTrans read it, so those two only reach the right database after that assignment.
    ''' </summary>
    Private sConStr As String = ""
    Private sSAPConStr As String = ""
    ''' <summary>
    ''' Holds the option last read by BuildConnectionString: True for SQL Server, False for HANA.
    ''' Methods that build a connection string then branch on this flag.
    ''' </summary>
    Private bSQL As Boolean = True
    Private bAllowCheckTrans As Boolean = True

    Private oScanDocs As ScanDocsTable
    Private oConfigTable As ConfigTable
    ''' <summary>
    ''' ANSI kernel32 INI-file writer, used only through INIWrite.
    ''' </summary>
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' ANSI kernel32 INI-file reader, used only through INIRead. It returns the number of
    ''' characters copied into the buffer.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Chooses the HANA ODBC driver name in BuildConnectionString: the 64-bit name when True, the
    ''' 32-bit name otherwise.
    ''' </summary>
    Private m_b64 As Boolean = False
    ''' <summary>
    ''' Stores the application, the translation table and the driver flag, then builds and shows the
    ''' form at once. DoModal attaches the completion callback later.
    ''' </summary>
    Public Sub New(ByRef app As SAPbouiCOM.Application, ByRef oLng_ As TransTable, ByVal b64 As Boolean)
        oAppSBO = app
        oLng = oLng_
        m_b64 = b64
        Show()
    End Sub
    ''' <summary>
    ''' Builds the form and makes it visible. A runtime error jumps to the handler, which reports
    ''' the step held in sFuncName. Return Nothing in a Boolean function yields False, so callers
    ''' get True only when both steps succeed.
    ''' </summary>
    Public Function Show() As Boolean
        On Error GoTo L0
        Dim sFuncName As String = "CreateDBInput"
        CreateDBInput()
        sFuncName = "oDBInput.Visible = True"
        oDBInput.Visible = True
        Return True
L0:
        oAppSBO.SetStatusBarMessage("Error : " + Err.Description, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        LogInfo("Error in sub DBForm::Show: " & sFuncName & " : " & Err.Description)
        Return Nothing
    End Function
    ''' <summary>
    ''' Fills an already built form from values supplied by the caller, because every item is looked
    ''' up by its ID. Any sDBType other than "SQL" selects HANA. Each password field gets one
    ''' asterisk per character while the real value goes into its buffer: "abc1" shows as "****". An
    ''' empty password runs the loop zero times and leaves the field empty.
    ''' </summary>
    Public Sub SetInformation(ByVal sDBType As String, ByVal bKill As Boolean, ByVal sDataSource As String, ByVal sInitialCatalog As String, ByVal sUserID As String, ByVal sPassword As String, ByVal sSDataSource As String, ByVal sSInitialCatalog As String, ByVal sSUserID As String, ByVal sSPassword As String, ByVal sCompCode As String)
        Dim oText As SAPbouiCOM.EditText
        Dim i As Long
        Dim sTmpPass As String
        Dim oCheck As SAPbouiCOM.CheckBox

        Dim oOptionBtn As SAPbouiCOM.OptionBtn
        If sDBType = "SQL" Then
            oOptionBtn = oDBInput.Items.Item("SQL").Specific
        Else
            oOptionBtn = oDBInput.Items.Item("HANA").Specific
        End If
        oOptionBtn.Selected = True

        oCheck = oDBInput.Items.Item("Kill").Specific
        oCheck.Checked = bKill

        oText = oDBInput.Items.Item("txt1").Specific
        oText.String = sDataSource

        oText = oDBInput.Items.Item("txt2").Specific
        oText.String = sInitialCatalog

        oText = oDBInput.Items.Item("txt3").Specific
        oText.String = sUserID

        oText = oDBInput.Items.Item("txt4").Specific
        sTmpPass = ""
        For i = 1 To sPassword.Length
            sTmpPass = sTmpPass & "*"
        Next
        oText.String = sTmpPass
        sSAPPassTmp = sPassword

        oText = oDBInput.Items.Item("stxt1").Specific
        oText.String = sSDataSource

        oText = oDBInput.Items.Item("stxt2").Specific
        oText.String = sSInitialCatalog

        oText = oDBInput.Items.Item("stxt3").Specific
        oText.String = sSUserID

        oText = oDBInput.Items.Item("stxt4").Specific
        sTmpPass = ""
        For i = 1 To sSPassword.Length
            sTmpPass = sTmpPass & "*"
        Next

        oText.String = sTmpPass
        sSyletorPassTmp = sSPassword

        oText = oDBInput.Items.Item("txt5").Specific
        oText.String = sCompCode

    End Sub
    ''' <summary>
    ''' Creates or reuses the modal form "dbinp" and places every control at fixed coordinates
    ''' derived from yPos, OLineHeight, xPos and OLeft. The item IDs chosen here are the keys used
    ''' by SetInformation, WriteInfoToIni, BuildConnectionString and the event handler, so renaming
    ''' one means changing each lookup. Errors are caught, shown on the status bar and logged with
    ''' the step name held in sFuncName.
    ''' </summary>
    Public Sub CreateDBInput()
        Dim sFuncName As String = "StartDBInput"
        Try
            sFuncName = "Create the form"
            Dim oCreationPackage As SAPbouiCOM.FormCreationParams
            oCreationPackage = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
            oCreationPackage.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Modal
            oCreationPackage.UniqueID = "dbinp"
            oCreationPackage.FormType = "dbinp"
            ' Forms.Item throws when no open form has this ID. In that case the catch block
            ' creates the form from the creation parameters.
            Try
                oDBInput = oAppSBO.Forms.Item("dbinp")
            Catch
                oDBInput = oAppSBO.Forms.AddEx(oCreationPackage)
            End Try
            ' The parameters object is only needed by AddEx. It is handed to KillObject once the
            ' form has been obtained.
            KillObject(oCreationPackage)

            sFuncName = "Add DataSource SQL"
            ' These user data sources back the two option buttons and the checkbox. Their names
            ' must match the SetBound calls further down.
            oDBInput.DataSources.UserDataSources.Add("SQL", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
            sFuncName = "Add DataSource HANA"
            oDBInput.DataSources.UserDataSources.Add("HANA", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
            sFuncName = "Add DataSource KillConnection"
            oDBInput.DataSources.UserDataSources.Add("KillCon", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)

            Dim oOptionBtn As SAPbouiCOM.OptionBtn
            Dim oCheck As SAPbouiCOM.CheckBox
            Dim oTmpItem As SAPbouiCOM.Item
            Dim oTxt As SAPbouiCOM.StaticText
            Dim OLineHeight As Integer
            Dim yPos As Integer
            Dim xPos As Integer
            Dim OLeft As Integer

            ' Layout base values. yPos is the top of the current row and OLineHeight is the row
            ' pitch. xPos is the left edge of the edit fields and OLeft is the offset from an edit
            ' field to its label.
            yPos = 30
            OLineHeight = 29
            xPos = 15
            OLeft = 145

            If oLng Is Nothing Then
                oDBInput.Title = "DB Information"
            Else
                oDBInput.Title = oLng("dbinp", "DB Information")
            End If
            ' Worked height: 30 + 11 × 29 + 10 = 359. yPos later becomes 49, so the button row
            ' sits at 49 + 8 × 29 + 10 = 291 and ends at 311, inside the form.
            oDBInput.Height = yPos + 11 * OLineHeight + 10
            oDBInput.Width = 650

            'Add a radio button
            sFuncName = "Add HANA option control"
            oTmpItem = oDBInput.Items.Add("HANA", SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON)
            ' Controls on the top row are placed from the right edge of a 650-wide form. HANA
            ' starts at 650 - 25 - 150 - 10 - 150 = 315, SQL at 475 and the Kill checkbox at 55.
            oTmpItem.Left = oDBInput.Width - 25 - 150 - 10 - 150
            oTmpItem.Top = yPos - 20
            oTmpItem.Height = 20
            oTmpItem.Width = 150
            oOptionBtn = oTmpItem.Specific
            oOptionBtn.Caption = "HANA"
            oOptionBtn.DataBind.SetBound(True, "", "HANA")

            'Add a radio button
            sFuncName = "Add SQL option control"
            oTmpItem = oDBInput.Items.Add("SQL", SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON)
            oTmpItem.Left = oDBInput.Width - 25 - 150
            oTmpItem.Top = yPos - 20
            oTmpItem.Height = 20
            oTmpItem.Width = 150
            oOptionBtn = oTmpItem.Specific
            oOptionBtn.Caption = "SQL"
            oOptionBtn.DataBind.SetBound(True, "", "SQL")
            ' Grouping with HANA makes the two buttons mutually exclusive, and SQL is selected by
            ' default. BuildConnectionString and WriteInfoToIni decide the database type only from
            ' whether SQL is selected.
            oOptionBtn.GroupWith("HANA")
            oOptionBtn.Selected = True

            'Add a check box Kill Connection
            sFuncName = "Add Kill Connection option control"
            oTmpItem = oDBInput.Items.Add("Kill", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oTmpItem.Left = oDBInput.Width - 25 - 150 - 10 - 150 - 10 - 250
            oTmpItem.Top = yPos - 20
            oTmpItem.Height = 20
            oTmpItem.Width = 250
            oCheck = oTmpItem.Specific
            If IsNothing(oLng) Then
                oCheck.Caption = "Force closing of connections immediately"
            Else
                oCheck.Caption = oLng(oTmpItem.UniqueID, "Force closing of connections immediately")
            End If
            oCheck.DataBind.SetBound(True, "", "KillCon")
            ' Checked by default. WriteInfoToIni saves its state under the Kill key of the Common
            ' section.
            oCheck.Checked = True
            'Add a frame for SAP DB inputs
            yPos = yPos - 10 + OLineHeight
            ' yPos has just moved to 30 - 10 + 29 = 49. The company frame starts 10 above that and
            ' spans four rows: height 4 × 29 + 10 = 126, width (650 - 10) / 2 - 20 = 300.
            sFuncName = "Add SAP DB controls"
            oTmpItem = oDBInput.Items.Add("frSAP", SAPbouiCOM.BoFormItemTypes.it_RECTANGLE)
            oTmpItem.Left = 10
            oTmpItem.Top = yPos - 10
            oTmpItem.Height = 4 * OLineHeight + 10
            oTmpItem.Width = (oDBInput.Width - 10) / 2 - 20

            'Add title to the SAP DB frame
            oTmpItem = oDBInput.Items.Add("stSAP", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oTmpItem.Width = 45
            ' The frame title sits near the right end of the left frame: 640 / 2 - 25 - 45 = 250.
            oTmpItem.Left = (oDBInput.Width - 10) / 2 - 25 - oTmpItem.Width
            oTmpItem.Top = yPos - 20
            oTmpItem.Height = 20
            oTmpItem.TextStyle = SAPbouiCOM.BoTextStyle.ts_BOLD
            oTxt = oTmpItem.Specific
            If oLng Is Nothing Then
                oTxt.Caption = "SAP DB    "
            Else
                oTxt.Caption = oLng(oTmpItem.UniqueID, "SAP DB")
            End If

            'Add Server\instance text field
            oTmpItem = oDBInput.Items.Add("txt1", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oTmpItem.Left = xPos
            oTmpItem.Width = 130
            oTmpItem.Top = yPos
            oTmpItem.Height = 20

            'Add a static text to Server\instance text field
            oTmpItem = oDBInput.Items.Add("source", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oTmpItem.Left = xPos + OLeft
            oTmpItem.Width = 130
            oTmpItem.Top = yPos
            oTmpItem.Height = 20
            ' Each label is placed OLeft (145) to the right of its 130-wide edit, at 15 + 145 =
            ' 160, and linked to that edit.
            oTmpItem.LinkTo = "txt1"
            oTxt = oTmpItem.Specific
            If oLng Is Nothing Then
                oTxt.Caption = "Server\Instance"
            Else
                oTxt.Caption = oLng(oTmpItem.UniqueID, "Server\Instance")
            End If

            'Add initial catalog text field
            oTmpItem = oDBInput.Items.Add("txt2", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oTmpItem.Left = xPos
            oTmpItem.Width = 130
            oTmpItem.Top = yPos + OLineHeight
            oTmpItem.Height = 20

            'Add a static text to Initial catalog
            oTmpItem = oDBInput.Items.Add("catalog", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oTmpItem.Left = xPos + OLeft
            oTmpItem.Width = 130
            oTmpItem.Top = yPos + OLineHeight
            oTmpItem.Height = 20
            oTmpItem.LinkTo = "txt2"
            oTxt = oTmpItem.Specific
            If oLng Is Nothing Then
                oTxt.Caption = "Initial Catalog"
            Else
                oTxt.Caption = oLng(oTmpItem.UniqueID, "Initial Catalog")
            End If

            'Add a User text field
            oTmpItem = oDBInput.Items.Add("txt3", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oTmpItem.Left = xPos
            oTmpItem.Width = 130
            oTmpItem.Top = yPos + 2 * OLineHeight
            oTmpItem.Height = 20

            oTmpItem = oDBInput.Items.Add("dbuser", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oTmpItem.Left = xPos + OLeft
            oTmpItem.Width = 130
            oTmpItem.Top = yPos + 2 * OLineHeight
            oTmpItem.Height = 20
            oTmpItem.LinkTo = "txt3"
            oTxt = oTmpItem.Specific
            If oLng Is Nothing Then
                oTxt.Caption = "User"
            Else
                oTxt.Caption = oLng(oTmpItem.UniqueID, "User")
            End If

            oTmpItem = oDBInput.Items.Add("txt4", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oTmpItem.Left = xPos
            oTmpItem.Width = 130
            oTmpItem.Top = yPos + 3 * OLineHeight
            oTmpItem.Height = 20
            ' Both the edit field and its real-value buffer start empty, so the mask and the
            ' buffer begin in step.
            oSAPPass = oTmpItem.Specific
            oSAPPass.String = ""
            sSAPPassTmp = ""

            oTmpItem = oDBInput.Items.Add("dbpass", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oTmpItem.Left = xPos + OLeft
            oTmpItem.Width = 130
            oTmpItem.Top = yPos + 3 * OLineHeight
            oTmpItem.Height = 20
            oTmpItem.LinkTo = "txt4"
            oTxt = oTmpItem.Specific
            If oLng Is Nothing Then
                oTxt.Caption = "Password"
            Else
                oTxt.Caption = oLng(oTmpItem.UniqueID, "Password")
            End If

            'Add a company code text field
            oTmpItem = oDBInput.Items.Add("txt5", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oTmpItem.Left = 10
            oTmpItem.Width = 145
            ' The company code sits on the button row at top 291, below the script rows. The two
            ' "All" installs refuse to run while it is empty.
            oTmpItem.Top = yPos + 8 * OLineHeight + 10
            oTmpItem.Height = 20

            'Add a static text for the company code field
            oTmpItem = oDBInput.Items.Add("comcode", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oTmpItem.Left = xPos + OLeft
            oTmpItem.Width = 80
            oTmpItem.Top = yPos + 8 * OLineHeight + 10
            oTmpItem.Height = 20
            oTmpItem.LinkTo = "txt5"
            oTxt = oTmpItem.Specific
            If oLng Is Nothing Then
                oTxt.Caption = "Company Code"
            Else
                oTxt.Caption = oLng(oTmpItem.UniqueID, "Company Code")
            End If

            sFuncName = "Adding a StoredProcedure controls"
            'Add a StoredProcedure text field
            oTmpItem = oDBInput.Items.Add("txtSP", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            ' The four script rows occupy rows 4 to 7 below the frames, starting at top 49 + 116 +
            ' 10 = 175. Each edit starts at 650 - 25 - 150 - 10 - 430 = 35 and its label at 475.
            ' Its "..." button is at 650 - 25 - 130 - 10 - 20 - 5 - 450 = 10, just left of the
            ' edit.
            oTmpItem.Left = oDBInput.Width - 25 - 150 - 10 - 430
            oTmpItem.Width = 430
            oTmpItem.Top = yPos + 4 * OLineHeight + 10
            oTmpItem.Height = 20

            'Add a static text for the StoredProcedure field
            oTmpItem = oDBInput.Items.Add("lblSP", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oTmpItem.Left = oDBInput.Width - 25 - 150
            oTmpItem.Width = 150
            oTmpItem.Top = yPos + 4 * OLineHeight + 10
            oTmpItem.Height = 20
            oTmpItem.LinkTo = "txtSP"
            oTxt = oTmpItem.Specific
            If oLng Is Nothing Then
                oTxt.Caption = "Path to SP file"
            Else
                oTxt.Caption = oLng(oTmpItem.UniqueID, "Path to StoredProcedure file")
            End If

            'Add a button for Browse Path
            sFuncName = "Adding an Browse button"
            oTmpItem = oDBInput.Items.Add("Browse", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oTmpItem.Left = oDBInput.Width - 25 - 130 - 10 - 20 - 5 - 450
            oTmpItem.Width = 20
            oTmpItem.Top = yPos + 4 * OLineHeight + 10
            oTmpItem.Height = 20
            Dim btn As SAPbouiCOM.Button
            btn = oTmpItem.Specific
            btn.Caption = "..."

            sFuncName = "Adding a RollbackStoredProcedure controls"
            'Add a SP rollback field
            oTmpItem = oDBInput.Items.Add("txtRB", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oTmpItem.Left = oDBInput.Width - 25 - 150 - 10 - 430
            oTmpItem.Width = 430
            oTmpItem.Top = yPos + 5 * OLineHeight + 10
            oTmpItem.Height = 20

            'Add a static text for the  rollback field
            oTmpItem = oDBInput.Items.Add("lblRB", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oTmpItem.Left = oDBInput.Width - 25 - 150
            oTmpItem.Width = 150
            oTmpItem.Top = yPos + 5 * OLineHeight + 10
            oTmpItem.Height = 20
            oTmpItem.LinkTo = "txtRB"
            oTxt = oTmpItem.Specific
            If oLng Is Nothing Then
                oTxt.Caption = "Path to RollBack file"
            Else
                oTxt.Caption = oLng(oTmpItem.UniqueID, "Path to RollBack file")
            End If

            'Add a button for Browse Path
            sFuncName = "Adding an Browse button"
            oTmpItem = oDBInput.Items.Add("btnRB", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oTmpItem.Left = oDBInput.Width - 25 - 130 - 10 - 20 - 5 - 450
            oTmpItem.Width = 20
            oTmpItem.Top = yPos + 5 * OLineHeight + 10
            oTmpItem.Height = 20
            btn = oTmpItem.Specific
            btn.Caption = "..."

            sFuncName = "Adding a StoredProcedure for All companiex controls"
            'Add a StoredProcedure text field
            oTmpItem = oDBInput.Items.Add("txtSPAll", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oTmpItem.Left = oDBInput.Width - 25 - 150 - 10 - 430
            oTmpItem.Width = 430
            oTmpItem.Top = yPos + 6 * OLineHeight + 10
            oTmpItem.Height = 20

            'Add a static text for the StoredProcedure field
            oTmpItem = oDBInput.Items.Add("lblSPAll", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oTmpItem.Left = oDBInput.Width - 25 - 150
            oTmpItem.Width = 150
            oTmpItem.Top = yPos + 6 * OLineHeight + 10
            oTmpItem.Height = 20
            oTmpItem.LinkTo = "txtSPAll"
            oTxt = oTmpItem.Specific
            If oLng Is Nothing Then
                oTxt.Caption = "Path to SP All"
            Else
                oTxt.Caption = oLng(oTmpItem.UniqueID, "Path to StoredProcedure All")
            End If

            'Add a button for Browse Path
            sFuncName = "Adding an Browse button"
            oTmpItem = oDBInput.Items.Add("BrowseAll", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oTmpItem.Left = oDBInput.Width - 25 - 130 - 10 - 20 - 5 - 450
            oTmpItem.Width = 20
            oTmpItem.Top = yPos + 6 * OLineHeight + 10
            oTmpItem.Height = 20
            btn = oTmpItem.Specific
            btn.Caption = "..."

            sFuncName = "Adding a RollbackStoredProcedure controls"
            'Add a SP rollback field
            oTmpItem = oDBInput.Items.Add("txtRBAll", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oTmpItem.Left = oDBInput.Width - 25 - 150 - 10 - 430
            oTmpItem.Width = 430
            oTmpItem.Top = yPos + 7 * OLineHeight + 10
            oTmpItem.Height = 20

            'Add a static text for the  rollback field
            oTmpItem = oDBInput.Items.Add("lblRBAll", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oTmpItem.Left = oDBInput.Width - 25 - 150
            oTmpItem.Width = 150
            oTmpItem.Top = yPos + 7 * OLineHeight + 10
            oTmpItem.Height = 20
            oTmpItem.LinkTo = "txtRBAll"
            oTxt = oTmpItem.Specific
            If oLng Is Nothing Then
                oTxt.Caption = "Path to RollBack All"
            Else
                oTxt.Caption = oLng(oTmpItem.UniqueID, "Path to RollBack All")
            End If

            'Add a button for Browse Path
            sFuncName = "Adding an Browse button"
            oTmpItem = oDBInput.Items.Add("btnRBAll", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oTmpItem.Left = oDBInput.Width - 25 - 130 - 10 - 20 - 5 - 450
            oTmpItem.Width = 20
            oTmpItem.Top = yPos + 7 * OLineHeight + 10
            oTmpItem.Height = 20
            btn = oTmpItem.Specific
            btn.Caption = "..."

            'Add a frame for Syletor inputs
            sFuncName = "Add Syletor Controls"
            ' The second database's frame mirrors the company frame on the right half. Edits start
            ' at 640 / 2 + 10 = 330, the frame at 325 and the labels at 330 + 145 = 475.
            xPos = (oDBInput.Width - 10) / 2 + 10
            oTmpItem = oDBInput.Items.Add("frSMAD", SAPbouiCOM.BoFormItemTypes.it_RECTANGLE)
            oTmpItem.Left = (oDBInput.Width - 10) / 2 + 5
            oTmpItem.Top = yPos - 10
            oTmpItem.Height = 4 * OLineHeight + 10
            oTmpItem.Width = (oDBInput.Width - 10) / 2 - 20

            'Add title to the frame of Syletor DB
            oTmpItem = oDBInput.Items.Add("stSmad", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oTmpItem.Width = 60
            ' The title is placed at the right of the right frame: 650 - 10 - 30 - 60 = 550.
            oTmpItem.Left = oDBInput.Width - 10 - 30 - oTmpItem.Width
            oTmpItem.Top = yPos - 20
            oTmpItem.Height = 20
            oTmpItem.TextStyle = SAPbouiCOM.BoTextStyle.ts_BOLD
            oTxt = oTmpItem.Specific
            If oLng Is Nothing Then
                oTxt.Caption = "Syletor DB"
            Else
                oTxt.Caption = oLng(oTmpItem.UniqueID, "Syletor DB")
            End If

            'Add Server\instance text field
            oTmpItem = oDBInput.Items.Add("stxt1", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oTmpItem.Left = xPos
            oTmpItem.Width = 130
            oTmpItem.Top = yPos
            oTmpItem.Height = 20

            'Add a static text to Server\instance text field
            oTmpItem = oDBInput.Items.Add("ssource", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oTmpItem.Left = xPos + OLeft
            oTmpItem.Width = 130
            oTmpItem.Top = yPos
            oTmpItem.Height = 20
            oTmpItem.LinkTo = "stxt1"
            oTxt = oTmpItem.Specific
            If oLng Is Nothing Then
                oTxt.Caption = "Server\Instance"
            Else
                oTxt.Caption = oLng(oTmpItem.UniqueID, "Server\Instance")
            End If

            'Add initial catalog text field
            oTmpItem = oDBInput.Items.Add("stxt2", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oTmpItem.Left = xPos
            oTmpItem.Width = 130
            oTmpItem.Top = yPos + OLineHeight
            oTmpItem.Height = 20

            'Add a static text to Initial catalog
            oTmpItem = oDBInput.Items.Add("scatalog", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oTmpItem.Left = xPos + OLeft
            oTmpItem.Width = 130
            oTmpItem.Top = yPos + OLineHeight
            oTmpItem.Height = 20
            oTmpItem.LinkTo = "stxt2"
            oTxt = oTmpItem.Specific
            If oLng Is Nothing Then
                oTxt.Caption = "Initial Catalog"
            Else
                oTxt.Caption = oLng(oTmpItem.UniqueID, "Initial Catalog")
            End If

            'Add a User text field
            oTmpItem = oDBInput.Items.Add("stxt3", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oTmpItem.Left = xPos
            oTmpItem.Width = 130
            oTmpItem.Top = yPos + 2 * OLineHeight
            oTmpItem.Height = 20

            oTmpItem = oDBInput.Items.Add("sdbuser", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oTmpItem.Left = xPos + OLeft
            oTmpItem.Width = 130
            oTmpItem.Top = yPos + 2 * OLineHeight
            oTmpItem.Height = 20
            oTmpItem.LinkTo = "stxt3"
            oTxt = oTmpItem.Specific
            If oLng Is Nothing Then
                oTxt.Caption = "User"
            Else
                oTxt.Caption = oLng(oTmpItem.UniqueID, "User")
            End If

            oTmpItem = oDBInput.Items.Add("stxt4", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oTmpItem.Left = xPos
            oTmpItem.Width = 130
            oTmpItem.Top = yPos + 3 * OLineHeight
            oTmpItem.Height = 20
            ' Kept in a field for the same masking as txt4, with its own buffer sSyletorPassTmp.
            oSyletorPass = oTmpItem.Specific
            oSyletorPass.String = ""
            sSyletorPassTmp = ""

            oTmpItem = oDBInput.Items.Add("sdbpass", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oTmpItem.Left = xPos + OLeft
            oTmpItem.Width = 130
            oTmpItem.Top = yPos + 3 * OLineHeight
            oTmpItem.Height = 20
            oTmpItem.LinkTo = "stxt4"
            oTxt = oTmpItem.Specific
            If oLng Is Nothing Then
                oTxt.Caption = "Password"
            Else
                oTxt.Caption = oLng(oTmpItem.UniqueID, "Password")
            End If

            'Add an OK button
            oTmpItem = oDBInput.Items.Add("OK", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            ' Buttons are laid out right to left, each 65 wide with 10-pixel gaps: Cancel at 560,
            ' OK at 485, Create DB at 410, Create SP at 335 and SP Editor at 260.
            oTmpItem.Left = oDBInput.Width - 25 - 65 - 10 - 65
            oTmpItem.Width = 65
            oTmpItem.Top = yPos + 8 * OLineHeight + 10
            oTmpItem.Height = 20
            Dim btn_ As SAPbouiCOM.Button
            btn_ = oTmpItem.Specific
            If oLng Is Nothing Then
                btn_.Caption = "OK"
            Else
                btn_.Caption = oLng(oTmpItem.UniqueID, "OK")
            End If

            'Add a Cancel button
            oTmpItem = oDBInput.Items.Add("2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oTmpItem.Left = oDBInput.Width - 25 - 65
            oTmpItem.Width = 65
            oTmpItem.Top = yPos + 8 * OLineHeight + 10
            oTmpItem.Height = 20
            oTmpItem.LinkTo = "1"
            btn_ = oTmpItem.Specific
            If oLng Is Nothing Then
                btn_.Caption = "Cancel"
            Else
                btn_.Caption = oLng(oTmpItem.UniqueID, "Cancel")
            End If

            'Add a Create DB button
            oTmpItem = oDBInput.Items.Add("CrDB", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oTmpItem.Left = oDBInput.Width - 25 - 65 - 10 - 65 - 10 - 65
            oTmpItem.Width = 65
            oTmpItem.Top = yPos + 8 * OLineHeight + 10
            oTmpItem.Height = 20
            btn_ = oTmpItem.Specific
            If oLng Is Nothing Then
                btn_.Caption = "Create DB"
            Else
                btn_.Caption = oLng(oTmpItem.UniqueID, "Create DB")
            End If

            'Add a Create SP button
            oTmpItem = oDBInput.Items.Add("SP", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oTmpItem.Left = oDBInput.Width - 25 - 65 - 10 - 65 - 10 - 65 - 10 - 65
            oTmpItem.Width = 65
            oTmpItem.Top = yPos + 8 * OLineHeight + 10
            oTmpItem.Height = 20
            btn_ = oTmpItem.Specific
            If oLng Is Nothing Then
                btn_.Caption = "Create SP"
            Else
                btn_.Caption = oLng(oTmpItem.UniqueID, "Create SP")
            End If

            'Add a Edit SP button
            oTmpItem = oDBInput.Items.Add("EditSP", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oTmpItem.Left = oDBInput.Width - 25 - 65 - 10 - 65 - 10 - 65 - 10 - 65 - 10 - 65
            oTmpItem.Width = 65
            oTmpItem.Top = yPos + 8 * OLineHeight + 10
            oTmpItem.Height = 20
            btn_ = oTmpItem.Specific
            If oLng Is Nothing Then
                btn_.Caption = "SP Editor"
            Else
                btn_.Caption = oLng(oTmpItem.UniqueID, "SP Editor")
            End If

            ' Turns on the modal behaviour in App_ItemEvent and App_MenuEvent. It is reached only
            ' when every step above succeeded.
            bModalInputBox = True
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " + Err.Description, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LogInfo("Error in sub DBForm::CreateDBInput: " & sFuncName & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Returns a connection string for the second database, built from stxt1 to stxt3 plus the
    ''' buffered password and never from the company fields. It also sets bSQL from the option
    ''' buttons, so callers test bSQL only after calling it. With "srv", "DocDB" and "sa", the SQL
    ''' form begins "Data Source=srv;Initial Catalog=DocDB;". With bCreateDB the catalog is left
    ''' blank, so the login does not name the database about to be created.
    ''' </summary>
    Private Function BuildConnectionString(Optional ByVal bCreateDB As Boolean = False) As String
        Dim sDBType As String = "SQL"
        Dim oOptionBtn As SAPbouiCOM.OptionBtn
        oOptionBtn = oDBInput.Items.Item("SQL").Specific
        If Not oOptionBtn.Selected Then
            sDBType = "HANA"
        End If
        bSQL = (sDBType = "SQL")
        ' This local shadows the sConStr field, so the function leaves the field unchanged.
        Dim sConStr As String
        Dim oText As SAPbouiCOM.EditText
        oText = oDBInput.Items.Item("stxt1").Specific
        Dim sDataSource As String = oText.String

        oText = oDBInput.Items.Item("stxt2").Specific
        Dim sInitialCatalog As String = oText.String

        oText = oDBInput.Items.Item("stxt3").Specific
        Dim sUserID As String = oText.String
        Dim sPassword As String = sSyletorPassTmp
        Dim sDriver As String

        If sDBType = "SQL" Then
            If Not bCreateDB Then
                sConStr = "Data Source=" & sDataSource & ";Initial Catalog=" & sInitialCatalog & ";Persist Security Info=True;User ID=" & sUserID & ";Password=" & sPassword & ";Connection Timeout= 60"
            Else
                sConStr = "Data Source=" & sDataSource & ";Initial Catalog= ;Persist Security Info=True;User ID=" & sUserID & ";Password=" & sPassword & ";Connection Timeout=60"
            End If
        Else
            sDriver = "{HDBODBC32}"
            If m_b64 Then
                sDriver = "{HDBODBC}"
            End If
            ' The HANA form uses the ODBC keys DRIVER, SERVERNODE, UID and PWD. The catalog field
            ' is not part of it.
            sConStr = "DRIVER=" & sDriver & ";SERVERNODE=" & sDataSource & ";UID=" & sUserID & ";PWD=" & sPassword

        End If
        Return sConStr
    End Function
    ''' <summary>
    ''' Handles item events from every form. It keeps the input form in front while it is modal and
    ''' masks typing in the password fields. After the UI's own action, it dispatches clicks on this
    ''' form and handles its close. Leaving before BubbleEvent is set to False lets the UI process
    ''' the event normally.
    ''' </summary>
    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent
        If oDBInput Is Nothing Then
            Exit Sub
        End If
        ' While the form is modal, an event from any other form except "TestSP" selects this form
        ' again. The event itself still continues through the code below.
        If bModalInputBox And FormUID <> oDBInput.UniqueID And FormUID <> "TestSP" Then
            If Not oDBInput Is Nothing Then
                oDBInput.Select()
            End If

        End If


        ' Keystrokes in the password fields are caught before the UI applies them. The character
        ' is appended to the buffer and an asterisk to the field, and BubbleEvent = False then
        ' discards the original key. Tab leaves first so that it still moves focus. Enter is
        ' swallowed, and Backspace clears the whole field and buffer. Typing "ab" shows "**" and
        ' buffers "ab".
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_KEY_DOWN And (pVal.ItemUID = "stxt4" Or pVal.ItemUID = "txt4") And pVal.Before_Action Then
            Select Case pVal.CharPressed
                Case Keys.Tab
                    Exit Sub
                Case Keys.Enter
                Case Keys.Back
                    If pVal.ItemUID = "txt4" Then
                        oSAPPass.String = ""
                        sSAPPassTmp = ""
                    Else
                        If pVal.ItemUID = "stxt4" Then
                            oSyletorPass.String = ""
                            sSyletorPassTmp = ""
                        End If
                    End If
                Case Else
                    Try
                        If pVal.ItemUID = "txt4" Then
                            oSAPPass.String = oSAPPass.String & "*"
                            ' Chr converts the key code. A code it cannot convert raises, and the
                            ' error is shown in a message box instead of ending the handler.
                            sSAPPassTmp &= Chr(pVal.CharPressed)
                        Else
                            If pVal.ItemUID = "stxt4" Then
                                oSyletorPass.String = oSyletorPass.String & "*"
                                sSyletorPassTmp &= Chr(pVal.CharPressed)
                            End If
                        End If
                    Catch ex As Exception
                        oAppSBO.MessageBox(ex.Message, 1, "Ok", "", "")
                    End Try
            End Select
            BubbleEvent = False
            Exit Sub
        End If
        ' Everything below runs after the UI has handled the event, and only for events of this
        ' form.
        If Not pVal.Before_Action Then
            If FormUID = oDBInput.UniqueID Then
                Select Case pVal.EventType
                    Case SAPbouiCOM.BoEventTypes.et_CLICK
                        Select Case pVal.ItemUID
                            ' OK requires different names in the two Initial Catalog fields. If
                            ' they match, focus moves to stxt2 and nothing is saved. Otherwise the
                            ' values go to the INI and the form closes. The close event then runs
                            ' the callback, because bCancel is now False.
                            Case "OK"
                                bCancel = False
                                Dim oText As SAPbouiCOM.EditText
                                oText = oDBInput.Items.Item("txt2").Specific
                                Dim sDB_ As String = oText.String
                                oText = oDBInput.Items.Item("stxt2").Specific
                                If sDB_ = oText.String Then
                                    oAppSBO.SetStatusBarMessage("Database names must be different", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                    oText.Active = True
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                WriteInfoToIni()
                                oDBInput.Close()

                            Case "2"
                                bCancel = True
                            ' Starts SPEditor.exe from this assembly's folder with three quoted
                            ' arguments. They are the second database's name read from the INI,
                            ' the connection string built from the form, and "1" for SQL or "0"
                            ' for HANA. The name therefore reflects the last saved values, not
                            ' unsaved edits. The process is started and not waited on.
                            Case "EditSP"

                                Dim oStartInfo As New ProcessStartInfo()
                                Dim executing_assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
                                Dim executable As String = executing_assembly.Location
                                executable = Path.Combine(Path.GetDirectoryName(executable), "SPEditor.exe")
                                oStartInfo.FileName = executable
                                Dim sConStrSP As String = BuildConnectionString(False)
                                Dim sSql As String = IIf(bSQL, "1", "0")
                                oStartInfo.Arguments = """" & GetSyletorDBName() & """" & " " & """" & sConStrSP & """" & " " & """" & sSql & """"
                                oStartInfo.UseShellExecute = False
                                oStartInfo.RedirectStandardError = False
                                oStartInfo.RedirectStandardOutput = False

                                Dim proc As Process = Process.Start(oStartInfo)

                            ' Installs each script whose path field is filled, in a fixed order:
                            ' per-company procedure, per-company rollback, shared insert, shared
                            ' rollback. The two shared installs are skipped with a message when
                            ' the company code is empty, yet they still count as a selection. The
                            ' final message therefore appears only when all four paths are empty.
                            Case "SP"
                                Dim oItem As SAPbouiCOM.EditText
                                oItem = oDBInput.Items.Item("txtSP").Specific
                                Dim oItemDb As SAPbouiCOM.EditText
                                oItemDb = oDBInput.Items.Item("txt2").Specific
                                Dim oItemDbSmd As SAPbouiCOM.EditText
                                oItemDbSmd = oDBInput.Items.Item("stxt2").Specific
                                Dim oItemRB As SAPbouiCOM.EditText
                                oItemRB = oDBInput.Items.Item("txtRB").Specific
                                Dim oItemRBAll As SAPbouiCOM.EditText
                                oItemRBAll = oDBInput.Items.Item("txtRBAll").Specific
                                Dim oItemSPAll As SAPbouiCOM.EditText
                                oItemSPAll = oDBInput.Items.Item("txtSPAll").Specific
                                Dim oItemComp As SAPbouiCOM.EditText
                                oItemComp = oDBInput.Items.Item("txt5").Specific
                                Dim rt As Boolean = False

                                If oItem.String.Length > 0 Then
                                    InstallSP(oItem.String, oItemDb.String, oItemDbSmd.String)
                                    rt = True
                                End If
                                If oItemRB.String.Length > 0 Then
                                    InstallSP(oItemRB.String, oItemDb.String, oItemDbSmd.String)
                                    rt = True
                                End If

                                If oItemSPAll.String.Length > 0 Then
                                    If oItemComp.String.Length = 0 Then
                                        oAppSBO.MessageBox("Missing company code", 1, "Ok", "", "")
                                    Else
                                        InstallSPAll(oItemSPAll.String, oItemDb.String, oItemDbSmd.String, oItemComp.String)
                                    End If
                                    rt = True
                                End If
                                If oItemRBAll.String.Length > 0 Then
                                    If oItemComp.String.Length = 0 Then
                                        oAppSBO.MessageBox("Missing company code", 1, "Ok", "", "")
                                    Else
                                        InstallRBAll(oItemRBAll.String, oItemDb.String, oItemDbSmd.String, oItemComp.String)
                                    End If
                                    rt = True
                                End If

                                If Not rt Then
                                    oAppSBO.MessageBox("Please select at least one sql file", 1, "Ok", "", "")
                                End If
                            ' Saves the form values first, then creates the database and tables
                            ' from them. A failed creation still leaves the INI updated, and the
                            ' table objects read the database name back from that file.
                            Case "CrDB"
                                WriteInfoToIni()
                                CreateDBandTables()
                            ' Clicking a password field clears both the field and its buffer, so a
                            ' new password is always typed from the start.
                            Case "txt4"
                                oSAPPass.String = ""
                                sSAPPassTmp = ""
                            Case "stxt4"
                                oSyletorPass.String = ""
                                sSyletorPassTmp = ""
                            ' Each browse button picks one existing .sql file, starting in the
                            ' application folder, and writes its path into the matching edit. Any
                            ' result other than OK from the dialog leaves the field unchanged.
                            Case "Browse"
                                Dim oDialogBox As New OpenFileDialog()
                                With oDialogBox
                                    .Title = "Stored Procedure file"
                                    .Filter = "Stored Procedure files (*.sql)|*.sql"
                                    .FilterIndex = 1
                                    .CheckFileExists = True
                                    .Multiselect = False
                                    .InitialDirectory = System.Windows.Forms.Application.StartupPath
                                End With
                                Dim oDialog As New CommonDialog
                                If oDialog.STAShowDialog(oDialogBox) <> DialogResult.OK Then
                                    Exit Sub
                                End If
                                Dim oText As SAPbouiCOM.EditText
                                oText = oDBInput.Items.Item("txtSP").Specific
                                oText.Value = oDialogBox.FileName
                            Case "btnRB"
                                Dim oDialogBox As New OpenFileDialog()
                                With oDialogBox
                                    .Title = "Stored Procedure file"
                                    .Filter = "Stored Procedure files (*.sql)|*.sql"
                                    .FilterIndex = 1
                                    .CheckFileExists = True
                                    .Multiselect = False
                                    .InitialDirectory = System.Windows.Forms.Application.StartupPath
                                End With
                                Dim oDialog As New CommonDialog
                                If oDialog.STAShowDialog(oDialogBox) <> DialogResult.OK Then
                                    Exit Sub
                                End If
                                Dim oText As SAPbouiCOM.EditText
                                oText = oDBInput.Items.Item("txtRB").Specific
                                oText.Value = oDialogBox.FileName
                            Case "BrowseAll"
                                Dim oDialogBox As New OpenFileDialog()
                                With oDialogBox
                                    .Title = "Stored Procedure file"
                                    .Filter = "Stored Procedure files (*.sql)|*.sql"
                                    .FilterIndex = 1
                                    .CheckFileExists = True
                                    .Multiselect = False
                                    .InitialDirectory = System.Windows.Forms.Application.StartupPath
                                End With
                                Dim oDialog As New CommonDialog
                                If oDialog.STAShowDialog(oDialogBox) <> DialogResult.OK Then
                                    Exit Sub
                                End If
                                Dim oText As SAPbouiCOM.EditText
                                oText = oDBInput.Items.Item("txtSPAll").Specific
                                oText.Value = oDialogBox.FileName
                            Case "btnRBAll"
                                Dim oDialogBox As New OpenFileDialog()
                                With oDialogBox
                                    .Title = "Stored Procedure file"
                                    .Filter = "Stored Procedure files (*.sql)|*.sql"
                                    .FilterIndex = 1
                                    .CheckFileExists = True
                                    .Multiselect = False
                                    .InitialDirectory = System.Windows.Forms.Application.StartupPath
                                End With
                                Dim oDialog As New CommonDialog
                                If oDialog.STAShowDialog(oDialogBox) <> DialogResult.OK Then
                                    Exit Sub
                                End If
                                Dim oText As SAPbouiCOM.EditText
                                oText = oDBInput.Items.Item("txtRBAll").Specific
                                oText.Value = oDialogBox.FileName
                        End Select
                    ' Ends the modal state and runs the callback only after a successful OK. It
                    ' then drops the form reference, so later events leave at the top of this
                    ' handler.
                    Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                        If bModalInputBox Then
                            bModalInputBox = False
                        End If
                        If Not bCancel And Not fnAddDBInfoDelegate Is Nothing Then
                            fnAddDBInfoDelegate()
                        End If
                        oDBInput = Nothing
                End Select
            End If
        End If
    End Sub


    Private Sub CompleteBuildSP()

    End Sub

    ''' <summary>
    ''' Reads one value into a 1024-character buffer. The API returns the count of characters
    ''' copied, so the value is the first StringLen characters of the buffer. A missing key with an
    ''' empty default gives 0 and therefore "". Longer values are cut to fit the buffer.
    ''' </summary>
    Private Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal DefaultValue As String) As String
        Dim sBuffer As String = Space(1024)
        Dim output As Object
        Dim StringLen As Integer = GetPrivateProfileString(SectionName, KeyName, DefaultValue, sBuffer, sBuffer.Length, INIPath)
        If StringLen > 0 Then
            output = sBuffer.Split(vbNullChar)
            Return sBuffer.Substring(0, StringLen)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Writes or creates the key in the given section, creating the file if needed. The API's
    ''' return value is not checked.
    ''' </summary>
    Private Sub INIWrite(ByVal sINIPath As String, ByVal sSectionName As String, ByVal sKeyName As String, ByVal sValue As String)
        WritePrivateProfileString(sSectionName, sKeyName, sValue, sINIPath)
    End Sub
    ''' <summary>
    ''' The reverse of Encrypt. It decodes the Base64 text, then decrypts it with DES using the
    ''' first eight characters of the key as UTF-8 bytes and the same fixed IV, and reads the result
    ''' as UTF-8. Any exception, such as bad Base64 or bad padding, is caught, and its message is
    ''' returned as the result.
    ''' </summary>
    Private Function Decrypt(ByVal stringToDecrypt As String) As String
        Dim key As String = "<ENCRYPTION_KEY>"
        Dim input As Byte() = New Byte(stringToDecrypt.Length) {}
        Try
            Dim desKey As Byte() = Encoding.UTF8.GetBytes(Strings.Left(key, 8))

            Dim des As New DESCryptoServiceProvider()
            input = Convert.FromBase64String(stringToDecrypt)
            Dim ms As New MemoryStream()
            Dim IV As Byte() = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
            Dim cs As New CryptoStream(ms, des.CreateDecryptor(desKey, IV), CryptoStreamMode.Write)
            cs.Write(input, 0, input.Length)
            cs.FlushFinalBlock()
            Dim oEncoding As Encoding = Encoding.UTF8
            Return oEncoding.GetString(ms.ToArray())
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Encrypts the UTF-8 bytes of the text with DES, using the first eight characters of the key
    ''' and a fixed IV with the provider's default mode and padding, and returns Base64. Because of
    ''' block padding, an empty string still yields one 8-byte block, which is 12 Base64 characters.
    ''' On an exception, the message text is returned instead.
    ''' </summary>
    Private Function Encrypt(ByVal stringToEncrypt As String) As String
        Dim key As String = "<ENCRYPTION_KEY>"
        Try

            Dim desKey As Byte() = Encoding.UTF8.GetBytes(Strings.Left(key, 8))
            Dim des As New DESCryptoServiceProvider()
            Dim input As Byte() = Encoding.UTF8.GetBytes(stringToEncrypt)
            Dim ms As New MemoryStream()
            Dim IV As Byte() = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(desKey, IV), CryptoStreamMode.Write)
            cs.Write(input, 0, input.Length)
            cs.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray())
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Saves the form to smadardb.ini in the application folder. DBType and Kill go to the Common
    ''' section, and the company fields go to a section named after the current company database.
    ''' Passwords are written only after Encrypt. On an exception it reports the error and returns
    ''' False, and keys written before the failure stay in the file.
    ''' </summary>
    Private Function WriteInfoToIni() As Boolean
        Try
            Dim sPath As String = System.Windows.Forms.Application.StartupPath + "\smadardb.ini"
            Dim sDataSource As String
            Dim sINISection As String

            sINISection = oAppSBO.Company.DatabaseName
            Dim sDBType As String = "SQL"
            Dim oOptionBtn As SAPbouiCOM.OptionBtn
            oOptionBtn = oDBInput.Items.Item("SQL").Specific
            If Not oOptionBtn.Selected Then
                sDBType = "HANA"
            End If

            INIWrite(sPath, "Common", "DBType", sDBType)
            Dim oCheck As SAPbouiCOM.CheckBox
            oCheck = oDBInput.Items.Item("Kill").Specific
            ' Stored through Boolean.ToString, so the value is "True" or "False".
            INIWrite(sPath, "Common", "Kill", oCheck.Checked.ToString)

            Dim oDB1 As SAPbouiCOM.EditText
            oDB1 = oDBInput.Items.Item("txt1").Specific
            Dim sDB1 As String = oDB1.String
            INIWrite(sPath, sINISection, "DataSource", sDB1)

            Dim oDB2 As SAPbouiCOM.EditText
            oDB2 = oDBInput.Items.Item("txt2").Specific
            Dim sDB2 As String = oDB2.String
            INIWrite(sPath, sINISection, "InitialCatalog", sDB2)

            Dim oDB3 As SAPbouiCOM.EditText
            oDB3 = oDBInput.Items.Item("txt3").Specific
            Dim sDB3 As String = oDB3.String
            INIWrite(sPath, sINISection, "UserID", sDB3)

            Dim sDB4 As String = sSAPPassTmp
            INIWrite(sPath, sINISection, "Password", Encrypt(sDB4))

            Dim oDB5 As SAPbouiCOM.EditText
            oDB5 = oDBInput.Items.Item("txt5").Specific
            Dim sDB5 As String = oDB5.String
            INIWrite(sPath, sINISection, "CompanyCode", sDB5)

            ' Picks the second database's section: "Connection" when that section already holds a
            ' DataSource, otherwise "Connection_" plus the company database name. With an empty
            ' shared section and company database DEMO, the values go to Connection_DEMO.
            ' GetSyletorDBName reads in the same order.
            sINISection = "Connection"
            sDataSource = INIRead(sPath, sINISection, "DataSource", "")
            If sDataSource = "" Then
                sINISection = "Connection_" + oAppSBO.Company.DatabaseName
            End If

            Dim oDB1_ As SAPbouiCOM.EditText
            oDB1_ = oDBInput.Items.Item("stxt1").Specific
            Dim sDB1_ As String = oDB1_.String
            INIWrite(sPath, sINISection, "DataSource", sDB1_)

            Dim oDB2_ As SAPbouiCOM.EditText
            oDB2_ = oDBInput.Items.Item("stxt2").Specific
            Dim sDB2_ As String = oDB2_.String
            INIWrite(sPath, sINISection, "InitialCatalog", sDB2_)

            Dim oDB3_ As SAPbouiCOM.EditText
            oDB3_ = oDBInput.Items.Item("stxt3").Specific
            Dim sDB3_ As String = oDB3_.String
            INIWrite(sPath, sINISection, "UserID", sDB3_)

            INIWrite(sPath, sINISection, "Password", Encrypt(sSyletorPassTmp))
            Return True
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " + Err.Description, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LogInfo("Error in function SBOHandler::WriteInfoToIni: " & Err.Description)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the second database's name from the INI, trying the shared Connection section first
    ''' and then the per-company section. It returns "" when neither section has a name. Because it
    ''' reads the file, WriteInfoToIni must have run for current values to appear.
    ''' </summary>
    Private Function GetSyletorDBName() As String
        Dim sPath As String = System.Windows.Forms.Application.StartupPath + "\smadardb.ini"
        Dim sSyletorDB As String
        Dim sINISection As String

        sINISection = "Connection"
        sSyletorDB = INIRead(sPath, sINISection, "InitialCatalog", "")
        If sSyletorDB = "" Then
            sSyletorDB = INIRead(sPath, "Connection_" + oAppSBO.Company.DatabaseName, "InitialCatalog", "")
        End If

        Return sSyletorDB
    End Function
    ''' <summary>
    ''' Looks in INFORMATION_SCHEMA for a dbo table whose name matches sTableName with LIKE, so %
    ''' and _ in the name act as wildcards. It uses the sConStr field, which CreateDBandTables sets
    ''' first. When bSQL is False it returns False without connecting. Any error is reported and
    ''' returns False.
    ''' </summary>
    Private Function CheckTableExists(ByVal sTableName As String) As Boolean
        Dim bRet As Boolean = False
        Dim sSQL As String = ""
        Try
            If bSQL Then
                Dim SQLCon As SqlConnection = Nothing
                Dim SQLComm As SqlCommand = Nothing
                Dim SQLDTR As SqlDataReader = Nothing
                Try
                    SQLCon = New SqlConnection(sConStr)
                    SQLCon.Open()
                    sSQL = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA='dbo' AND TABLE_NAME like @TableName"
                    SQLComm = New SqlCommand(sSQL, SQLCon)
                    SQLComm.Parameters.AddWithValue("@TableName", sTableName)
                    SQLDTR = SQLComm.ExecuteReader(CommandBehavior.CloseConnection)
                    bRet = SQLDTR.HasRows
                    SQLDTR.Close()
                    SQLCon.Close()
                    ' Clearing the pool also discards the pooled physical connections for this
                    ' connection string, so no session stays open on the database after the check.
                    SqlConnection.ClearPool(SQLCon)
                Catch ex As Exception
                    oAppSBO.SetStatusBarMessage("Error : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    LogInfo("Error in function SBOHandler::CheckTableExists: " & ex.Message & vbCrLf & "SQL Query : " & sSQL)
                    Return False
                Finally
                    Cleanup(SQLDTR, SQLComm, SQLCon)
                End Try
            End If
            Return bRet

        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " + Err.Description, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LogInfo("Error in function SBOHandler::CheckTableExists: " & Err.Description & vbCrLf & "SQL Query : " & sSQL)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' The order of steps matters. sConStr is set first, which also fixes bSQL, before CreateDB,
    ''' CheckTrans and CheckTableExists read it. The three table objects are then built in turn,
    ''' each with the database name read from the INI. An exception at any step stops the sequence
    ''' and returns False.
    ''' </summary>
    Private Function CreateDBandTables() As Boolean

        Try
            oAppSBO.SetStatusBarMessage("Syletor Interface: creating new SAP handler...", SAPbouiCOM.BoMessageTime.bmt_Long, False)
            sConStr = BuildConnectionString(False)

            If Not CreateDB() Then
                Return False
            End If

            ' Per-user flag from this company's settings table. It is True when that table does
            ' not exist yet on SQL Server.
            bAllowCheckTrans = CheckTrans("SmadSet_" + oAppSBO.Company.DatabaseName, "AllowCheckTrans")

            oAppSBO.SetStatusBarMessage("Syletor Interface: check Translate table...", SAPbouiCOM.BoMessageTime.bmt_Long, False)
            ' Replacing oLng here means captions translated from now on use the table in the new
            ' database.
            oLng = New TransTable(oAppSBO, GetSyletorDBName(), sConStr, bAllowCheckTrans, bSQL)

            oAppSBO.SetStatusBarMessage("Syletor Interface: check Settings table...", SAPbouiCOM.BoMessageTime.bmt_Long, False)
            oConfigTable = New ConfigTable(oAppSBO, GetSyletorDBName(), sConStr, sSAPConStr, bSQL)

            oAppSBO.SetStatusBarMessage("Syletor Interface: check ScanDocs table...", SAPbouiCOM.BoMessageTime.bmt_Long, False)
            oScanDocs = New ScanDocsTable(oAppSBO, sConStr, sSAPConStr, GetSyletorDBName, bSQL)

            oAppSBO.SetStatusBarMessage("Syletor DB created successfully", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
            Return True
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LogInfo("Error in sub DB::CreateDBandTables: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads sField for the current SAP user from sTableName and returns True only when the first
    ''' matching row holds exactly "Y". On SQL Server a missing settings table returns True. No
    ''' matching row, or any error, returns False. Single quotes in the user name are doubled before
    ''' it goes into the N'' literal.
    ''' </summary>
    Private Function CheckTrans(ByVal sTableName As String, ByVal sField As String) As Boolean
        Dim sUserName As String = oAppSBO.Company.UserName
        sUserName = sUserName.Replace("'", "''")
        Dim sSQL As String = ""
        If bSQL Then
            Dim SQLCon As SqlConnection = Nothing
            Dim SQLComm As SqlCommand = Nothing
            Dim SQLDTR As SqlDataReader = Nothing
            Try
                If Not CheckTableExists("SmadSet_" + oAppSBO.Company.DatabaseName) Then
                    Return True
                End If

                SQLCon = New SqlConnection(sConStr)
                SQLCon.Open()
                sSQL = "SELECT " & sField & " FROM [" & sTableName & "] WHERE UserName LIKE N'" & sUserName & "'"
                SQLComm = New SqlCommand(sSQL, SQLCon)
                SQLDTR = SQLComm.ExecuteReader(CommandBehavior.CloseConnection)
                If SQLDTR.HasRows Then
                    Dim sValue As String = ""
                    If SQLDTR.Read Then
                        sValue = SQLDTR(sField).ToString
                    End If
                    SQLDTR.Close()
                    SqlConnection.ClearPool(SQLCon)
                    Return sValue = "Y"
                Else
                    Return False
                End If
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub SBOHandler::CheckTrans: " & Err.Number & " : " & ex.Message & vbCrLf & "SQL Query : " & sSQL)
                Return False
            Finally
                'Clean-up
                Cleanup(SQLDTR, SQLComm, SQLCon)
            End Try
        Else
            Dim oDBCon As Odbc.OdbcConnection = Nothing
            Dim oDBCmd As Odbc.OdbcCommand = Nothing
            Dim oDBDr As Odbc.OdbcDataReader = Nothing
            Try
                oDBCon = New Odbc.OdbcConnection(sConStr)
                oDBCon.Open()
                ' On HANA, schema and table names are upper-cased inside quoted identifiers,
                ' matching the upper-cased schema that CreateDB creates. This branch runs without
                ' the table-existence test.
                sSQL = "SELECT " & sField & " FROM """ & GetSyletorDBName().ToUpper() & """.""" & sTableName.ToUpper() & """ WHERE """ & sTableName.ToUpper() & """.""UserName"" LIKE N'" & sUserName & "'"
                oDBCmd = New Odbc.OdbcCommand(sSQL, oDBCon)
                oDBDr = oDBCmd.ExecuteReader(CommandBehavior.CloseConnection)
                If oDBDr.HasRows Then
                    Dim sValue As String = ""
                    If oDBDr.Read Then
                        sValue = oDBDr(sField).ToString
                    End If
                    oDBDr.Close()
                    Return sValue = "Y"
                Else
                    Return False
                End If
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub SBOHandler::CheckTrans: " & Err.Number & " : " & ex.Message & vbCrLf & "SQL Query : " & sSQL)
                Return False
            Finally
                Cleanup(oDBDr, oDBCmd, oDBCon)
            End Try
        End If

        Return False
    End Function
    ''' <summary>
    ''' Creates the database named in stxt2 over a connection that names no catalog. On SQL Server,
    ''' CREATE runs only when master..sysdatabases has no row with that name, so a repeat still
    ''' returns True. "]" is doubled inside the brackets, so My]DB becomes [My]]DB]. On HANA a
    ''' schema with the upper-cased name is created without an existence test, so an existing schema
    ''' raises and returns False.
    ''' </summary>
    Private Function CreateDB() As Boolean
        Dim strTSQL As String = ""
        Dim oText As SAPbouiCOM.EditText
        oText = oDBInput.Items.Item("stxt2").Specific
        Dim sDB As String = oText.Value
        ' Built with bCreateDB set to True so that no catalog is named. The call also updates
        ' bSQL, which the branch below tests.
        Dim sConStr_ As String = BuildConnectionString(True)
        If Not bSQL Then
            'HANA DB
            Dim oDBCon As Odbc.OdbcConnection = Nothing
            Dim oDBCmd As Odbc.OdbcCommand = Nothing
            Dim oDBDr As Odbc.OdbcDataReader = Nothing
            Try
                oDBCon = New Odbc.OdbcConnection(sConStr_)
                oDBCon.Open()
                oDBCmd = oDBCon.CreateCommand
                strTSQL = "create schema """ & sDB.ToUpper().Replace("""", """""") & """;"
                oDBCmd.CommandText = strTSQL
                oDBCmd.ExecuteNonQuery()
                oDBCon.Close()
            Catch ex As Exception
                LogInfo("Error in function DB::CreateDB: " & ex.Message + vbCrLf & "SQL Query : " & strTSQL)
                Dim sError As String = ex.Message
                oAppSBO.SetStatusBarMessage("Error : " + sError, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Return False
            Finally
                'Clean-up
                Cleanup(oDBDr, oDBCmd, oDBCon)
            End Try
            Return True
        End If

        Dim SQLCon As SqlConnection = Nothing
        Dim SQLComm As SqlCommand = Nothing
        Dim SQLDTR As SqlDataReader = Nothing

        Try
            SQLCon = New SqlConnection(sConStr_)
            SQLCon.Open()
            SQLComm = SQLCon.CreateCommand
            strTSQL = "IF NOT EXISTS (SELECT * FROM master..sysdatabases WHERE Name = @DBName) CREATE DATABASE [" & sDB.Replace("]", "]]") & "]"
            SQLComm.CommandText = strTSQL
            SQLComm.Parameters.AddWithValue("@DBName", sDB)
            SQLComm.ExecuteNonQuery()
            SQLCon.Close()
            SqlConnection.ClearPool(SQLCon)
        Catch ex As Exception
            LogInfo("Error in function DB::CreateDB: " & ex.Message + vbCrLf & "SQL Query : " & strTSQL)
            Dim sError As String = ex.Message
            oAppSBO.SetStatusBarMessage("Error : " + sError, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Return False
        Finally
            'Clean-up
            Cleanup(SQLDTR, SQLComm, SQLCon)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Adds a branch for one company to the shared rollback procedure. If the procedure exists, its
    ''' current text is fetched and CREATE is turned into ALTER. Otherwise the script file is read
    ''' and ALTER is turned into CREATE. The new branch deletes the given document from ScanDocs_
    ''' followed by the company database name. Running it again for the same company inserts another
    ''' branch for that company.
    ''' </summary>
    Private Sub InstallRBAll(ByVal SPName As String, ByVal SapDB As String, ByVal SyletorDB As String, ByVal Company As String)
        Dim sConStr_ As String = BuildConnectionString(False)
        Dim sSQL As String = ""
        Dim strSQL As String = ""
        If Not bSQL Then
            'HANA DB

            oAppSBO.MessageBox("Not supported for HANA", 1, "Ok", "", "")
            Dim oDBCon As Odbc.OdbcConnection = Nothing
            Dim oDBCmd As Odbc.OdbcCommand = Nothing
            Dim oDBDr As Odbc.OdbcDataReader = Nothing
            ' ODBC binds ? markers by position, so the name given to the parameter below plays no
            ' part in binding.
            sSQL = "SELECT DEFINITION FROM SYS.PROCEDURES WHERE SCHEMA_NAME = ? and PROCEDURE_NAME = 'SP_HANA_ROLLBACK_ALL'"

            Try
                oDBCon = New Odbc.OdbcConnection(sConStr_)
                oDBCon.Open()
                oDBCmd = oDBCon.CreateCommand
                oDBCmd.CommandText = sSQL
                oDBCmd.Parameters.AddWithValue("@schema", SyletorDB.ToUpper())
                oDBDr = oDBCmd.ExecuteReader()
                If oDBDr.Read AndAlso oDBDr("DEFINITION").ToString.Length > 0 Then
                    strSQL += oDBDr("DEFINITION").ToString()
                    strSQL = strSQL.Replace("CREATE", "ALTER")
                Else
                    strSQL = File.ReadAllText(SPName)
                    strSQL = strSQL.Replace("ALTER", "CREATE")
                End If
                oDBDr.Close()
                ' HANA placeholders are upper-case and are replaced by the upper-cased database
                ' names.
                strSQL = strSQL.Replace("HANA_DB", SapDB.ToUpper())
                strSQL = strSQL.Replace("SAP_SYLETOR", SyletorDB.ToUpper())

                Dim sIndx As String = "IF :COMPANY = N'000' THEN"
                Dim iIndx As Integer = strSQL.IndexOf(sIndx, StringComparison.OrdinalIgnoreCase)
                iIndx = strSQL.IndexOf(";", iIndx, StringComparison.OrdinalIgnoreCase)
                strSQL = strSQL.Insert(iIndx + 1, vbCr + "ELSEIF :COMPANY = N'" & Company & "' THEN " + vbCr + "DELETE FROM SAP_SYLETOR.SCANDOCS_" & SapDB.ToUpper() & " WHERE DocNumber = :DocNumber AND DocTable =:DocTable AND Path = :Path; " + vbCr)

                LogInfo("DB::InstallSP SQL Query : " & strSQL)

                oDBCmd.Parameters.Clear()
                oDBCmd.CommandText = strSQL
                oDBCmd.ExecuteNonQuery()

                oDBCon.Close()
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Finally
                'Clean-up
                Cleanup(oDBDr, oDBCmd, oDBCon)
            End Try
            Exit Sub
        End If
        'SQL DB (The default)
        Dim SQLCon As SqlConnection = Nothing
        Dim SQLComm As SqlCommand = Nothing
        Dim SQLDTR As SqlDataReader = Nothing

        ' OBJECT_DEFINITION returns NULL when the procedure is absent. ToString of that value is
        ' empty, which leads to the file branch.
        sSQL = "SELECT OBJECT_DEFINITION (OBJECT_ID(N'dbo.spSyletor_RollbackDataAll')) text"
        Try
            SQLCon = New SqlConnection(sConStr_)
            SQLCon.Open()
            SQLComm = New SqlCommand(sSQL, SQLCon)
            SQLDTR = SQLComm.ExecuteReader
            If SQLDTR.Read And SQLDTR("text").ToString.Length > 0 Then

                LogInfo("The StoredProcedure found try to add new company")
                strSQL += SQLDTR("text").ToString()
                strSQL = strSQL.Replace("CREATE", "ALTER")
            Else
                LogInfo("The StoredProcedure not found try to add StoredProcedure")
                strSQL = File.ReadAllText(SPName)
                strSQL = strSQL.Replace("ALTER", "CREATE")
            End If
            SQLDTR.Close()

            ' Replace is case-sensitive, so only the lower-case sap_syletor text is swapped for
            ' the upper-cased database name.
            strSQL = strSQL.Replace("sap_syletor", SyletorDB.ToUpper())

            ' The insertion point is found in three steps. First the marker, then the first END
            ' after it, then that END's index + 4, which lies past END and one following
            ' character. If the marker is missing, IndexOf gives -1 and the next IndexOf throws.
            ' The error is reported, and the procedure is left unchanged.
            Dim sIndx As String = "IF(@COMPANY = N'000')"
            Dim iIndx As Integer = strSQL.IndexOf(sIndx, StringComparison.OrdinalIgnoreCase)
            iIndx = strSQL.IndexOf("END", iIndx, StringComparison.OrdinalIgnoreCase)
            ' Quotes in the company code are doubled for the N'' literal. The SAP database name
            ' goes into the brackets unchanged.
            strSQL = strSQL.Insert(iIndx + 4, vbCrLf + vbTab + "ELSE IF(@COMPANY = N'" & Company.Replace("'", "''") & "') BEGIN " + vbCrLf + vbTab + vbTab + "DELETE FROM [dbo].[ScanDocs_" & SapDB & "] WHERE [DocNumber] = @DocNumber AND [DocTable] = @DocTable AND [Path] = @Path " + vbCrLf + vbTab + "END")

            SQLComm = SQLCon.CreateCommand
            SQLComm.CommandText = strSQL
            SQLComm.Connection = SQLCon
            SQLComm.ExecuteNonQuery()
            SQLCon.Close()
            SqlConnection.ClearPool(SQLCon)
            LogInfo("The StoredProcedure was successfully updated: " & strSQL)

        Catch ex As Exception
            LogInfo("Error in function DB::InstallSP Failed to create StoredProcedure : " & ex.Message & vbCrLf & "SQL Query : " & strSQL)
            Dim sError As String = ex.Message
            oAppSBO.SetStatusBarMessage("Error : " + sError, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Exit Sub
        Finally
            Cleanup(SQLDTR, SQLComm, SQLCon)
        End Try
        oAppSBO.SetStatusBarMessage("StoredProcedure created successfully", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
    End Sub
    Private Sub InstallSPAll(ByVal SPName As String, ByVal SapDB As String, ByVal SyletorDB As String, ByVal Company As String)
        Dim sConStr_ As String = BuildConnectionString(False)
        Dim sSQL As String = ""
        Dim strSQL As String = ""
        If Not bSQL Then
            'HANA DB

            oAppSBO.MessageBox("Not supported for HANA", 1, "Ok", "", "")
            Dim oDBCon As Odbc.OdbcConnection = Nothing
            Dim oDBCmd As Odbc.OdbcCommand = Nothing
            Dim oDBDr As Odbc.OdbcDataReader = Nothing
            sSQL = "SELECT DEFINITION FROM SYS.PROCEDURES WHERE SCHEMA_NAME = ? and PROCEDURE_NAME = 'SP_HANA_INSERT_ALL'"

            Try
                oDBCon = New Odbc.OdbcConnection(sConStr_)
                oDBCon.Open()
                oDBCmd = oDBCon.CreateCommand
                oDBCmd.CommandText = sSQL
                oDBCmd.Parameters.AddWithValue("@schema", SyletorDB.ToUpper())
                oDBDr = oDBCmd.ExecuteReader()
                If oDBDr.Read AndAlso oDBDr("DEFINITION").ToString.Length > 0 Then
                    LogInfo("The StoredProcedure found try to add new company")
                    strSQL += oDBDr("DEFINITION").ToString()
                    strSQL = strSQL.Replace("CREATE", "ALTER")
                Else
                    LogInfo("The StoredProcedure not found try to add StoredProcedure")
                    strSQL = File.ReadAllText(SPName)
                    strSQL = strSQL.Replace("ALTER", "CREATE")
                End If
                oDBDr.Close()
                strSQL = strSQL.Replace("HANA_DB", SapDB.ToUpper())
                strSQL = strSQL.Replace("SAP_SYLETOR", SyletorDB.ToUpper())

                Dim sIndx As String = "IF :COMPANY = N'000' THEN"
                Dim iIndx As Integer = strSQL.IndexOf(sIndx, StringComparison.OrdinalIgnoreCase)
                iIndx = strSQL.IndexOf(";", iIndx, StringComparison.OrdinalIgnoreCase)
                strSQL = strSQL.Insert(iIndx + 4, "ELSEIF :COMPANY = N'" & Company & "' THEN DOCTABNAME := N'" & SapDB & "';")
                iIndx = strSQL.IndexOf(sIndx, iIndx, StringComparison.OrdinalIgnoreCase)
                iIndx = strSQL.IndexOf("ELSE", iIndx, StringComparison.OrdinalIgnoreCase)
                Dim sTmp As String = " ELSEIF(COMPANY := N'" & Company & "') THEN INSERT INTO SCANDOCS_" + SapDB.ToUpper + "(" & vbTab & "DocNumber, DocTable, Path,Remarks, Description, Date, Time,UserName, Type, Manual, Signs)" _
                                     & "VALUES(:DocNumber, :DocTable, :DataFile, :TimeChar, :DocumentName, :Date, :Time,  :UserName,  :Type,0, 0); Result := 1; "
                strSQL = strSQL.Insert(iIndx - 1, sTmp)

                LogInfo("DB::InstallSP SQL Query : " & strSQL)
                oDBCmd.Parameters.Clear()
                oDBCmd.CommandText = strSQL
                oDBCmd.ExecuteNonQuery()
                oDBCon.Close()
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Finally
                'Clean-up
                Cleanup(oDBDr, oDBCmd, oDBCon)
            End Try
            Exit Sub
        End If
        'SQL DB (The default)
        Dim SQLCon As SqlConnection = Nothing
        Dim SQLComm As SqlCommand = Nothing
        Dim SQLDTR As SqlDataReader = Nothing

        sSQL = "SELECT OBJECT_DEFINITION (OBJECT_ID(N'dbo.spSyletor_InsertDataAll')) text"
        Try
            SQLCon = New SqlConnection(sConStr_)
            SQLCon.Open()
            SQLComm = New SqlCommand(sSQL, SQLCon)
            SQLDTR = SQLComm.ExecuteReader
            If SQLDTR.Read And SQLDTR("text").ToString.Length > 0 Then
                LogInfo("The StoredProcedure found try to add new company")
                strSQL += SQLDTR("text").ToString()
                strSQL = strSQL.Replace("CREATE", "ALTER")
            Else
                LogInfo("The StoredProcedure not found try to add StoredProcedure")
                strSQL = File.ReadAllText(SPName)
                strSQL = strSQL.Replace("ALTER", "CREATE")
            End If
            SQLDTR.Close()

            strSQL = strSQL.Replace("sap_syletor", SyletorDB.ToUpper())

            Dim sIndx As String = "IF(@COMPANY = N'000')"
            Dim iIndx As Integer = strSQL.IndexOf(sIndx, StringComparison.OrdinalIgnoreCase)
            iIndx = strSQL.IndexOf("END", iIndx, StringComparison.OrdinalIgnoreCase)
            strSQL = strSQL.Insert(iIndx + 4, vbCrLf + "ELSE IF(@COMPANY = N'" & Company.Replace("'", "''") & "') BEGIN SET @DOCTABNAME = N'" & SapDB & "';END" + vbCrLf)
            ' The second search starts at the first END, so it skips the first marker and finds
            ' the next one after the branch just inserted.
            iIndx = strSQL.IndexOf(sIndx, iIndx, StringComparison.OrdinalIgnoreCase)
            iIndx = strSQL.IndexOf("END", iIndx, StringComparison.OrdinalIgnoreCase)
            Dim sTmp As String = vbCrLf & vbTab & vbTab & vbTab & vbTab & "ELSE IF(@COMPANY = N'" & Company.Replace("'", "''") & "') " + vbCrLf + vbTab + vbTab + vbTab + vbTab + "BEGIN " + vbCrLf + vbTab + vbTab + vbTab + vbTab + vbTab + "INSERT INTO [dbo].[ScanDocs_" & SapDB & "] " + vbCrLf + vbTab + vbTab + vbTab + vbTab + vbTab + "( " + vbCrLf + vbTab + vbTab + vbTab + vbTab + vbTab + vbTab + "[DocNumber], [DocTable], [Path]," + vbCrLf + vbTab + vbTab + vbTab + vbTab + vbTab + vbTab + "[Remarks], [Description], [Date], [Time]," + vbCrLf + vbTab + vbTab + vbTab + vbTab + vbTab + vbTab + "[UserName], [Type], [Signs]" + vbCrLf + vbTab + vbTab + vbTab + vbTab + vbTab + ")" + vbCrLf + vbTab + vbTab + vbTab + vbTab + vbTab + "VALUES " + vbCrLf + vbTab + vbTab + vbTab + vbTab + vbTab + "(" + vbCrLf + vbTab + vbTab + vbTab + vbTab + vbTab + vbTab + "@DocNumber, @DocTable, @Path, @Remarks," + vbCrLf + vbTab + vbTab + vbTab + vbTab + vbTab + vbTab + "@DocumentName, @Date, @Time," + vbCrLf + vbTab + vbTab + vbTab + vbTab + vbTab + vbTab + "@UserName, @Type, @Signs" _
                            & vbCrLf & vbTab & vbTab & vbTab & vbTab & vbTab & ")" & vbCrLf + vbTab + vbTab + vbTab + vbTab + "END"

            strSQL = strSQL.Insert(iIndx + 4, sTmp)

            ' The full altered or new procedure text is sent as one command on the connection that
            ' is already open.
            SQLComm = SQLCon.CreateCommand
            SQLComm.CommandText = strSQL
            SQLComm.Connection = SQLCon
            SQLComm.ExecuteNonQuery()
            SQLCon.Close()
            SqlConnection.ClearPool(SQLCon)
            LogInfo("The StoredProcedure was successfully updated: " & strSQL)

        Catch ex As Exception
            LogInfo("Error in function DB::InstallSP Failed to create StoredProcedure : " & ex.Message & vbCrLf & "SQL Query : " & strSQL)
            Dim sError As String = ex.Message
            oAppSBO.SetStatusBarMessage("Error : " + sError, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Exit Sub
        Finally
            Cleanup(SQLDTR, SQLComm, SQLCon)
        End Try
        oAppSBO.SetStatusBarMessage("StoredProcedure created successfully", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
    End Sub
    ''' <summary>
    ''' Installs a per-company script. Only the exact casing "Alter" is replaced by "Create", so on
    ''' SQL Server it succeeds only while the procedure does not yet exist. The whole file runs as
    ''' one command, so it must be a single batch without GO separators. On HANA only the two schema
    ''' placeholders are replaced.
    ''' </summary>
    Private Sub InstallSP(ByVal SPName As String, ByVal SapDB As String, ByVal SyletorDB As String)

        Dim strSQL As String = File.ReadAllText(SPName)
        strSQL = strSQL.Replace("Alter", "Create")
        Dim sConStr_ As Object = BuildConnectionString(False)
        If Not bSQL Then
            'HANA DB
            Dim oDBCon As Odbc.OdbcConnection = Nothing
            Dim oDBCmd As Odbc.OdbcCommand = Nothing
            Dim oDBDr As Odbc.OdbcDataReader = Nothing
            Try
                strSQL = strSQL.Replace("HANA_DB", SapDB.ToUpper())
                strSQL = strSQL.Replace("SAP_SYLETOR", SyletorDB.ToUpper())
                LogInfo("DB::InstallSP SQL Query : " & strSQL)
                oDBCon = New Odbc.OdbcConnection(sConStr_)
                oDBCmd = oDBCon.CreateCommand
                oDBCmd.CommandText = strSQL

                oDBCon.Open()
                oDBCmd.ExecuteNonQuery()
                oDBCon.Close()
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            Finally
                'Clean-up
                Cleanup(oDBDr, oDBCmd, oDBCon)
            End Try
        Else
            'SQL DB (The default)
            Dim SQLCon As SqlConnection = Nothing
            Dim SQLComm As SqlCommand = Nothing
            Dim SQLDTR As SqlDataReader = Nothing

            Try
                ' The procedure names get the company database appended: for company DEMO,
                ' spSyletor_InsertData becomes spSyletor_InsertData_DEMO. Any longer name that
                ' begins with either string is suffixed too. A fixed database-name token in the
                ' script is also replaced by the company database name.
                strSQL = strSQL.Replace("sap_syletor", SyletorDB.ToUpper())
                strSQL = strSQL.Replace("spSyletor_InsertData", "spSyletor_InsertData_" + oAppSBO.Company.DatabaseName)
                strSQL = strSQL.Replace("spSyletor_RollbackData", "spSyletor_RollbackData_" + oAppSBO.Company.DatabaseName)
                strSQL = strSQL.Replace("SBODemoIL", oAppSBO.Company.DatabaseName)
                SQLCon = New SqlConnection(sConStr_)
                SQLComm = SQLCon.CreateCommand
                SQLComm.CommandText = strSQL
                SQLComm.Connection = SQLCon
                SQLCon.Open()
                SQLComm.ExecuteNonQuery()
                SQLCon.Close()
                SqlConnection.ClearPool(SQLCon)
            Catch ex As Exception
                LogInfo("Error in function DB::InstallSP Failed to create StoredProcedure : " & ex.Message & vbCrLf & "SQL Query : " & strSQL)
                Dim sError As String = ex.Message
                oAppSBO.SetStatusBarMessage("Error : " + sError, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            Finally
                Cleanup(SQLDTR, SQLComm, SQLCon)

            End Try
        End If
        oAppSBO.SetStatusBarMessage("StoredProcedure created successfully", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
    End Sub
    ''' <summary>
    ''' Signature of the callback that runs once after OK closes the form.
    ''' </summary>
    Public Delegate Sub AddDBInfoDelegate()
    ''' <summary>
    ''' Stores the callback and brings the form, already built by the constructor, to the front.
    ''' After a close, oDBInput is Nothing, so Show must rebuild the form before this is called
    ''' again.
    ''' </summary>
    Public Sub DoModal(ByVal AddDBInfoFunc As AddDBInfoDelegate)

        fnAddDBInfoDelegate = AddDBInfoFunc
        oDBInput.Visible = True
        oDBInput.Select()
    End Sub

    ''' <summary>
    ''' While the input form is modal, every menu event from the application is cancelled, so no
    ''' other window can be opened from the menus.
    ''' </summary>
    Private Sub App_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.MenuEvent
        If bModalInputBox Then
            BubbleEvent = False
        End If

    End Sub

End Class
End Namespace
