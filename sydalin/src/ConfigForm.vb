' Sets up and shows a settings form inside the SAP Business One client, then lays out its
' controls. The constructor stores the application, config, handler and connection values, derives
' a per-database table name, and calls Show. Show runs LoadRegular, then GetDataFromDataSource,
' then makes oForm visible, reporting any failure in the status bar and the log. ResizeForm
' positions the controls in two stacks: rows near the top go downward from 15, rows near the
' bottom go upward from the form height. Matrix1 is then stretched to fill the gap between the two
' stacks.
Namespace sydalin
Partial Public Class ConfigForm
    Dim ConnectionString As String = ""
    Dim SAPConnectionString As String = ""

    ''' <summary>
    ''' WithEvents lets this class handle events raised by the company, application and form
    ''' objects.
    ''' </summary>
    Private WithEvents oCompany As SAPbouiCOM.Company = Nothing
    Private WithEvents oAppSBO As SAPbouiCOM.Application = Nothing
    Private WithEvents oForm As SAPbouiCOM.Form = Nothing
    Private oGrid As SAPbouiCOM.Grid = Nothing
    Private oGridHideButtons As SAPbouiCOM.Grid = Nothing
    Private oConfig As SyletorInterfaceConfig = Nothing
    Private oConfigTable As ConfigTable = Nothing
    Private oLng As TransTable = Nothing
    Private oPass As SAPbouiCOM.EditText
    Private sPassTmp As String
    Private oDataTable As SAPbouiCOM.DataTable
    Private oDTHideButtons As SAPbouiCOM.DataTable
    Private sTableName As String = ""
    Private oSBOHandler As SBOHandler
    Private bSQL As Boolean = False
    Private sDBName As String = ""
    ''' <summary>
    ''' The "A" alias binds the ANSI form of the Windows INI profile API, so these strings are
    ''' passed as ANSI text.
    ''' </summary>
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Every field is assigned before the final call to Show, so creating the object also loads the
    ''' form and makes it visible.
    ''' </summary>
    Public Sub New(ByRef app As SAPbouiCOM.Application, ByRef parent As SAPbouiCOM.Form, ByRef oCfg As SyletorInterfaceConfig, ByRef oSBO As SBOHandler, ByVal sConStr As String, ByVal sSAPConStr As String, ByVal SQL As Boolean, ByVal DBName As String)
        oAppSBO = app
        oConfig = oCfg
        ' oCompany comes from the application's company object, not from the handler passed in.
        oCompany = oAppSBO.Company
        oSBOHandler = oSBO
        oLng = oSBO.TransLang
        oConfigTable = oSBO.ConfigTab

        ConnectionString = sConStr
        SAPConnectionString = sSAPConStr
        bSQL = SQL
        sDBName = DBName
        ' The database name is appended, so each company database gets its own table name, such as
        ' SmadSet_ followed by that name.
        sTableName = "SmadSet_" & oAppSBO.Company.DatabaseName

        Show()
    End Sub

    Public Sub Show()
        On Error GoTo errHandler
        ' sFuncName holds the step now running, so the error handler can log which step failed.
        Dim sFuncName As String = "LoadRegular"
        LoadRegular()
        sFuncName = "GetDataFromDataSource()"
        GetDataFromDataSource()
        sFuncName = "oForm.Visible = True"
        ' oForm must be set by this point; if it is still Nothing, the handler logs the step
        ' "oForm.Visible = True".
        oForm.Visible = True
        Exit Sub
errHandler:
        ' The error goes to the status bar for the user and, with the step name, to the log.
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, CType(5, SAPbouiCOM.BoMessageTime), True)
        Globals.LogInfo("Error in sub ConfigForm::Show: " & sFuncName & " : " & Err.Description)
    End Sub

    Private Sub ResizeForm()
        Try
            ' The form is looked up by its ID "SmadSet" on each call, so it must already be open;
            ' a failed lookup lands in the Catch below.
            oForm = oAppSBO.Forms.Item("SmadSet")
            Dim top As Long
            Dim height As Long
            ' top drives the rows that stack downward in 29-pixel steps: 15 for the login row, 44
            ' for the share row and 73 for adddesc.
            top = 15
            height = 29

            Dim oItem As SAPbouiCOM.Item

            oItem = oForm.Items.Item("ch_pass")
            oItem.Width = 100
            oItem.Height = 19
            oItem.Top = top

            oItem = oForm.Items.Item("login")
            oItem.Width = 65
            oItem.Height = 19
            oItem.Top = top

            oItem = oForm.Items.Item("Static1")
            oItem.Width = 100
            oItem.Height = 19
            oItem.Top = top

            oItem = oForm.Items.Item("pass")
            oItem.Width = 100
            oItem.Height = 19
            oItem.Top = top

            top = top + 29

            oItem = oForm.Items.Item("share")
            ' The share field widens with the form; it starts at 50 and ends 230 pixels short of
            ' the form width.
            oItem.Width = oForm.Width - 230
            oItem.Height = 19
            oItem.Left = 50
            oItem.Top = top

            oItem = oForm.Items.Item("Static2")
            oItem.Width = 150
            oItem.Height = 19
            oItem.Top = top

            oItem = oForm.Items.Item("browse")
            oItem.Width = 20
            oItem.Height = 19
            oItem.Top = top

            top = top + 29

            oItem = oForm.Items.Item("adddesc")
            oItem.Width = 300
            oItem.Height = 19
            oItem.Top = top

            Dim btnTop As Integer
            ' The bottom row sits 69 pixels above the form height; a form 500 high puts it at 431,
            ' with each higher row 29 pixels above the last.
            btnTop = oForm.Height - 19 - 50

            oItem = oForm.Items.Item("Cancel")
            oItem.Width = 65
            oItem.Height = 19
            oItem.Top = btnTop
            ' Right-aligned buttons use ClientWidth - 25 - n*65 - (n-1)*10; with ClientWidth 600,
            ' button "1" goes at 510 and Cancel at 435.
            oItem.Left = oForm.ClientWidth - 25 - 2 * oItem.Width - 10

            oItem = oForm.Items.Item("1")
            oItem.Width = 65
            oItem.Height = 19
            oItem.Top = btnTop
            oItem.Left = oForm.ClientWidth - 25 - oItem.Width

            ' ======================================== 
            oItem = oForm.Items.Item("upid")
            oItem.Width = 100
            oItem.Height = 19
            oItem.Top = btnTop
            ' The four bottom-left buttons are spaced 110 apart (100 wide plus a 10 gap), giving
            ' left edges 30, 140, 250 and 360.
            oItem.Left = 30


            oItem = oForm.Items.Item("db")
            oItem.Width = 100
            oItem.Height = 19
            oItem.Top = btnTop
            oItem.Left = 30 + oItem.Width + 10

            oItem = oForm.Items.Item("verify")
            oItem.Width = 100
            oItem.Height = 19
            oItem.Top = btnTop
            oItem.Left = 30 + 2 * oItem.Width + 20

            oItem = oForm.Items.Item("deldupl")
            oItem.Width = 100
            oItem.Height = 19
            oItem.Top = btnTop
            oItem.Left = 30 + 3 * oItem.Width + 30
            ' ======================================== 

            btnTop = btnTop - 29

            oItem = oForm.Items.Item("fullpath")
            oItem.Width = oForm.Width - 60
            oItem.Height = 19
            oItem.Top = btnTop

            ' fullpath's width comes from Width but its position from ClientWidth, so its left
            ' edge depends on both values.
            oItem.Left = oForm.ClientWidth - 25 - oItem.Width

            btnTop = btnTop - 29

            oItem = oForm.Items.Item("version")
            oItem.Width = 310
            oItem.Height = 19
            oItem.Top = btnTop
            oItem.Left = oForm.ClientWidth - 25 - oItem.Width

            btnTop = btnTop - 29
            oItem = oForm.Items.Item("dllver")
            oItem.Width = 310
            oItem.Height = 19
            oItem.Top = btnTop
            oItem.Left = oForm.ClientWidth - 25 - oItem.Width

            btnTop = btnTop - 29
            oItem = oForm.Items.Item("add2")
            oItem.Width = 65
            oItem.Height = 19
            oItem.Top = btnTop
            oItem.Left = oForm.ClientWidth - 25 - 2 * oItem.Width - 10

            oItem = oForm.Items.Item("delete2")
            oItem.Width = 65
            oItem.Height = 19
            oItem.Top = btnTop
            oItem.Left = oForm.ClientWidth - 25 - oItem.Width

            ' Moving up 120 leaves room for Matrix2, which is 110 high, plus a 10-pixel gap above
            ' the add2 and delete2 row.
            btnTop = btnTop - 120

            oItem = oForm.Items.Item("Matrix2")
            oItem.Width = oForm.Width - 50
            oItem.Height = 110
            oItem.Top = btnTop

            btnTop = btnTop - 29
            oItem = oForm.Items.Item("btnhide")
            oItem.Width = 510
            oItem.Height = 20
            oItem.Top = btnTop
            oItem.Left = oForm.ClientWidth - 25 - oItem.Width

            btnTop = btnTop - 29
            oItem = oForm.Items.Item("add")
            oItem.Width = 65
            oItem.Height = 19
            oItem.Top = btnTop
            oItem.Left = oForm.ClientWidth - 25 - 2 * oItem.Width - 10

            oItem = oForm.Items.Item("delete")
            oItem.Width = 65
            oItem.Height = 19
            oItem.Top = btnTop
            oItem.Left = oForm.ClientWidth - 25 - oItem.Width

            oItem = oForm.Items.Item("Export")
            oItem.Width = 65
            oItem.Height = 19
            oItem.Top = btnTop
            ' Export and import continue the right-aligned row to the left of add and delete, as
            ' the third and fourth buttons.
            oItem.Left = oForm.ClientWidth - 25 - 3 * oItem.Width - 20

            oItem = oForm.Items.Item("import")
            oItem.Width = 65
            oItem.Height = 19
            oItem.Top = btnTop
            oItem.Left = oForm.ClientWidth - 25 - 4 * oItem.Width - 30

            ' This advances top past adddesc to the first free row, which is 102.
            top = top + 29
            oItem = oForm.Items.Item("Matrix1")
            oItem.Width = oForm.Width - 50
            oItem.Top = top
            ' Matrix1 fills the space down to the add row, less 10 pixels; with height 500, top
            ' 102 and btnTop 137, its height is 25, so a short form leaves it very small.
            oItem.Height = btnTop - top - 10
        Catch ex As Exception
            ' Any failed lookup or property set stops the layout at that control, and the message
            ' goes to the status bar and the log.
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, CType(5, SAPbouiCOM.BoMessageTime), True)
            Globals.LogInfo("Error in sub ConfigForm::ResizeForm : " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
