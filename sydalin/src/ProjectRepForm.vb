' Builds and runs a SAP Business One form, ProjectRep, that lists document files recorded in the
' ScanDocs_<company> table. The list is filtered by project number, case number, date, document
' type and file extension. Show reads the company date format and then calls LoadRegular to lay
' out the controls; from then on App_ItemEvent drives everything. Perform calls
' BuildAddQueryString and then FillTable on SQL Server or FillHanaTable over ODBC, and each
' rebuilds the grid's DataTable. The rows feed printing on a background thread, Outlook mail, PDF
' merging through JoinDocs and ConvertToPDF, CSV export and deletion. bSQL, sDateFormat, m_sSortBy
' and m_sOrderBy are state shared by these calls, and every row action reads column 0 of the
' DataTable as the file path.
Option Strict Off
Option Explicit On

Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports sydalin.DebenuPDFLibraryDLL1612
Imports SAPbouiCOM



Namespace sydalin
Friend Class ProjectRepForm
	''' <summary>
	''' Connection string for the database that holds the ScanDocs table. AllowDelete and
	''' DeleteSelected run on it, while GetDateFormat and FillTable use SAPConnectionString.
	''' </summary>
	Private ConnectionString As String = ""
    Private SAPConnectionString As String = ""
    ''' <summary>
    ''' Declared WithEvents so App_ItemEvent receives item events from every form in the
    ''' application, not only this one. The handler filters on FormUID itself.
    ''' </summary>
    Private WithEvents oAppSBO As SAPbouiCOM.Application = Nothing
#Region "Private Declarations for Form"
    Private WithEvents oForm As SAPbouiCOM.Form = Nothing
#End Region
    ''' <summary>
    ''' Created once in LoadRegular. Each run of BuildColumns reattaches oDataTable to this grid,
    ''' and the item event handler reads rows and selections from it.
    ''' </summary>
    Private oGrid As SAPbouiCOM.Grid = Nothing
    Private oConfig As SyletorInterfaceConfig = Nothing
    Private oConfigTable As ConfigTable = Nothing
	Private oLng As TransTable = Nothing
	Private m_sTableName As String = ""
	''' <summary>
	''' DataTable behind the grid. Column 0 is the file path and column 4 the document number, both
	''' in BuildColumns' order and in the HANA select list. Every action that reads by index depends
	''' on that order.
	''' </summary>
	Private oDataTable As SAPbouiCOM.DataTable
    ''' <summary>
    ''' Set by Show through GetDateFormat before the form is built. Perform and BuildAddQueryString
    ''' parse the From/To text with it.
    ''' </summary>
    Private sDateFormat As String
    Private m_sSyletorDB As String
    Private oGridTypes As SAPbouiCOM.Grid = Nothing
    Private oDTDocTypes As SAPbouiCOM.DataTable
    ''' <summary>
    ''' Sort state kept between runs. A header double-click stores the clicked column UID here and
    ''' flips m_sOrderBy; FillTable or FillHanaTable then maps it to the expression they actually
    ''' sort on and write that back here.
    ''' </summary>
    Private m_sSortBy As String = ""
    Private m_sOrderBy As String = "ASC"
    Private oHandler As SBOHandler
    ''' <summary>
    ''' Holds the most recent print thread. Each Print press replaces it with a new thread, and
    ''' earlier threads keep running.
    ''' </summary>
    Private trd As Thread
    ''' <summary>
    ''' True selects the SqlClient queries with bracketed names. False selects the ODBC queries with
    ''' double-quoted identifiers, the branch the code marks as hana.
    ''' </summary>
    Private bSQL As Boolean = False
    ''' <summary>
    ''' IWin32Window wrapper whose Handle calls GetForegroundWindow again on every read, so the
    ''' handle it reports is whatever window is in front at that moment. The private constructor
    ''' leaves the shared Active instance as the only one.
    ''' </summary>
    Public Class ActiveWindow
        Implements IWin32Window
        Private Declare Function GetForegroundWindow Lib "user32.dll" () As Int32

        Private Shared _window As New ActiveWindow()

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Active() As IWin32Window
            Get
                Return _window
            End Get
        End Property

        Public ReadOnly Property Handle() As IntPtr _
          Implements IWin32Window.Handle
            Get
                Dim hWnd As New IntPtr(GetForegroundWindow())
                Return hWnd
            End Get
        End Property
	End Class

    ''' <summary>
    ''' IsFilled requires both TableName and ControlKey to be non-empty. Because And evaluates both
    ''' sides, a Nothing in either field throws instead of returning False.
    ''' </summary>
    Public Class FormData
        Public TableName As String
        Public ControlKey As String
        Public DocumentNumber As String

        Public ReadOnly Property IsFilled() As Boolean
            Get
                Return (TableName.Length > 0 And ControlKey.Length > 0)
            End Get
        End Property
    End Class
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Reads one value with GetPrivateProfileString into a 1024-character buffer of spaces. The API
    ''' returns the number of characters copied, and only that many are kept from the start of the
    ''' buffer. A return of 0 (key missing, file missing or an empty value) gives "".
    ''' </summary>
    Private Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal DefaultValue As String) As String
        Dim KeyValue As String
        Dim Rtn As Integer
        Dim tmpBuffer As String
        tmpBuffer = Space$(1024)

        Rtn = GetPrivateProfileString(SectionName, KeyName, DefaultValue, tmpBuffer, Len(tmpBuffer), INIPath)
        If Rtn > 0 Then
            With tmpBuffer
                Dim Arr() As String = .Split(Chr(0))
            End With
            ' For a stored value of 0 the API returns 1, so the result is the single character "0"
            ' and the trailing spaces and null are dropped.
            KeyValue = tmpBuffer.Substring(0, Rtn)
        Else
            INIRead = ""
            KeyValue = ""
        End If
        INIRead = KeyValue
    End Function

    ''' <summary>
    ''' Looks up sFormID in the section named after the company database, inside smadardb.ini next
    ''' to the executable.
    ''' </summary>
    Private Function FormEnabled(ByVal sFormID As String) As Boolean
        Dim sSection As String
        Dim sFilePath As String

        sSection = oAppSBO.Company.DatabaseName
        sFilePath = System.Windows.Forms.Application.StartupPath & "\smadardb.ini"
        ' Only an exact "0" disables the form. A missing file, section or key reads as "", which
        ' is not "0", so the form counts as enabled.
        If INIRead(sFilePath, sSection, sFormID, "") <> "0" Then
            FormEnabled = True
        Else
            FormEnabled = False
        End If
    End Function


    ''' <summary>
    ''' Builds the ProjectRep form and all its items, binding each check box and edit field to a
    ''' user data source of the same name. sStep records the current stage so a failure can be
    ''' logged with where it happened.
    ''' </summary>
    Private Sub LoadRegular()

        Dim iIndex As Integer
        Dim sStep As String = ""

        Try

            'Check if the form is already open, otherwise open a new one
            sStep = "Search for oForm"
            ' If a form with this UniqueID is already open it is reused as it stands. The method
            ' returns at once, without adding data sources or items a second time.
            For iIndex = 0 To oAppSBO.Forms.Count - 1
                If oAppSBO.Forms.Item(iIndex).UniqueID = "ProjectRep" Then
                    oForm = oAppSBO.Forms.Item(iIndex)
                    Exit Sub
                End If
            Next iIndex


            sStep = "Add a new form oForm"
            Dim oCreationParams As SAPbouiCOM.FormCreationParams = oAppSBO.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
            oCreationParams.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Fixed
            oCreationParams.UniqueID = "ProjectRep"
            oCreationParams.FormType = "ProjectRep"

            ' Forms.Item throws when no form has that ID, and the Catch then creates the form with
            ' AddEx. The creation parameters are released in either case.
            Try
                oForm = oAppSBO.Forms.Item("ProjectRep")
            Catch
                oForm = oAppSBO.Forms.AddEx(oCreationParams)
            End Try
            KillObject(oCreationParams)

            ' User data sources that the items below bind to through SetBound. The 1-character
            ' alphanumeric sources hold check box states; the date sources back the From/To date
            ' fields.
            oForm.DataSources.UserDataSources.Add("FromDate", SAPbouiCOM.BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("ToDate", SAPbouiCOM.BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("PrjNum", SAPbouiCOM.BoDataType.dt_ALPHANUMERIC, 30)
            oForm.DataSources.UserDataSources.Add("FromNum", SAPbouiCOM.BoDataType.dt_ALPHANUMERIC, 30)
            oForm.DataSources.UserDataSources.Add("ToNum", SAPbouiCOM.BoDataType.dt_ALPHANUMERIC, 30)
            oForm.DataSources.UserDataSources.Add("ChNum", SAPbouiCOM.BoDataType.dt_ALPHANUMERIC, 1)
            oForm.DataSources.UserDataSources.Add("ChDate", SAPbouiCOM.BoDataType.dt_ALPHANUMERIC, 1)
            oForm.DataSources.UserDataSources.Add("ChExt", SAPbouiCOM.BoDataType.dt_ALPHANUMERIC, 1)
            oForm.DataSources.UserDataSources.Add("TxtExt", SAPbouiCOM.BoDataType.dt_ALPHANUMERIC, 30) 'txtExt
            oForm.DataSources.UserDataSources.Add("ChJDT", SAPbouiCOM.BoDataType.dt_ALPHANUMERIC, 1)
            oForm.DataSources.UserDataSources.Add("ChRPC", SAPbouiCOM.BoDataType.dt_ALPHANUMERIC, 1)
            oForm.DataSources.UserDataSources.Add("ChPCH", SAPbouiCOM.BoDataType.dt_ALPHANUMERIC, 1)

            sStep = "Set the oForm properties"
            ' The title comes from the translation table keyed by the form's UniqueID, with the
            ' English text as the fallback.
            oForm.Title = oLng(oForm.UniqueID, "Project Documents Report")
            oForm.Width = 830
            oForm.Height = 550

            Dim oItem As SAPbouiCOM.Item
            Dim oButton As SAPbouiCOM.Button
            Dim oChBox As SAPbouiCOM.CheckBox
            Dim oEditText As SAPbouiCOM.EditText
            Dim oEmptyText As SAPbouiCOM.Item
            Dim oStatic As SAPbouiCOM.StaticText
            Dim dLine As Long
            Dim dLineHeight As Long

            '+ OK bTN
            sStep = "Adding an OK button"
            ' The bottom buttons are placed right to left from ClientWidth. OK's left edge is
            ' ClientWidth-170 and Cancel's is ClientWidth-95. Print's right edge is
            ' ClientWidth-180, Email spans -360 to -255, Specpdf -475 to -370, Export -590 to -485
            ' and Delete -665 to -600, so there is a 10-pixel gap between neighbours.
            oItem = oForm.Items.Add("OK", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 30 - (oItem.Width * 2) - 10
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "OK")

            '+ Cancel bTN
            sStep = "Adding an Cancel button"
            oItem = oForm.Items.Add("2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "OK"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Cancel")


            '+ Print bTN
            sStep = "Adding an Print button"
            oItem = oForm.Items.Add("Print", BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 30 - (oItem.Width * 3) - 20
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "2"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Print")

            sStep = "Adding an eMail button"
            oItem = oForm.Items.Add("Email", BoFormItemTypes.it_BUTTON)
            oItem.Width = 105
            oItem.Left = oForm.ClientWidth - 30 - 195 - 30 - oItem.Width
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "Print"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Email")

            sStep = "Adding an 'View Special PDF' button"
            oItem = oForm.Items.Add("Specpdf", BoFormItemTypes.it_BUTTON)
            oItem.Width = 105
            oItem.Left = oForm.ClientWidth - 30 - 195 - 105 - 40 - oItem.Width
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "Email"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "View merged PDF file")

            sStep = "Adding an 'Export' button"
            oItem = oForm.Items.Add("Export", BoFormItemTypes.it_BUTTON)
            oItem.Width = 105
            oItem.Left = oForm.ClientWidth - 30 - 195 - 210 - 50 - oItem.Width
            oItem.Top = oForm.ClientHeight - 30
            oItem.Height = 19
            oItem.LinkTo = "Specpdf"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Export")



            ' The Delete button exists only when the configuration returns "Y". The Delete case in
            ' App_ItemEvent is reached only by clicking it.
            If oConfigTable.AllowDeleteFiles("") = "Y" Then
                sStep = "Adding an 'Delete' button"
                oItem = oForm.Items.Add("Delete", BoFormItemTypes.it_BUTTON)
                oItem.Width = 65
                oItem.Left = oForm.ClientWidth - 30 - 195 - 315 - 60 - oItem.Width
                oItem.Top = oForm.ClientHeight - 30
                oItem.Height = 19
                oItem.LinkTo = "Export"
                oButton = oItem.Specific
                oButton.Caption = oLng(oItem.UniqueID, "Delete")
            End If
            ' Rows of the filter area sit at 15 + 29*n pixels. Row 0 is at 15, row 6 (extension,
            ' Perform) at 189 and row 7, where the grid starts, at 218.
            dLine = 15
            dLineHeight = 29

            '+ Check chBoxs
            oItem = oForm.Items.Add("ChPCH", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 200
            oItem.Left = (oForm.ClientWidth / 2) - 250
            oItem.Top = dLine
            oChBox = oItem.Specific
            oChBox.DataBind.SetBound(True, "", "ChPCH")
            oChBox.Checked = True
            oChBox.Caption = oLng("ChPCH", "A/P Invoice")

            oItem = oForm.Items.Add("ChRPC", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 200
            oItem.Left = (oForm.ClientWidth / 2) - 250
            oItem.Top = dLine + dLineHeight
            oChBox = oItem.Specific
            oChBox.DataBind.SetBound(True, "", "ChRPC")
            oChBox.Checked = True
            oChBox.Caption = oLng("ChRPC", "A/P Credit Memo")

            oItem = oForm.Items.Add("ChJDT", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 200
            oItem.Left = (oForm.ClientWidth / 2) - 250
            oItem.Top = dLine + (2 * dLineHeight)
            oChBox = oItem.Specific
            oChBox.DataBind.SetBound(True, "", "ChJDT")
            oChBox.Checked = True
            oChBox.Caption = oLng("ChJDT", "Journal Entry")

            ' Extension filter, off by default. Perform passes the TxtExt text on as a filter only
            ' while this box is checked.
            oItem = oForm.Items.Add("ChExt", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 200
            oItem.Left = (oForm.ClientWidth / 2) - 200
            oItem.Top = dLine + (6 * dLineHeight)
            oChBox = oItem.Specific
            oChBox.DataBind.SetBound(True, "", "ChExt")
            oChBox.Checked = False
            oChBox.Caption = oLng("ChExt", "Show only files with extension")

            oItem = oForm.Items.Add("TxtExt", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = (oForm.ClientWidth / 2) - 200 - 150 - 10
            oItem.Top = dLine + (6 * dLineHeight)
            oItem.Height = 19
            oEditText = oItem.Specific
            oEditText.String = "PDF"

            ' Off-screen edit field at Top -20 that acts as a focus sink. Focus is moved here
            ' before the fields below are cleared or disabled, so none of them holds focus at that
            ' point.
            oEmptyText = oForm.Items.Add("tmpEdt", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oEmptyText.Top = -20
            oEmptyText.Click()

            ' oChBox is still ChExt and oItem is TxtExt here. With the box unchecked, the PDF
            ' default sits in a disabled field.
            If oChBox.Checked Then
                oItem.Enabled = True
            Else
                oItem.Enabled = False
            End If

            'Project
            oItem = oForm.Items.Add("PrjTxt", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 220 - 30 - oItem.Width
            oItem.Top = dLine
            oItem.Height = 19
            oEditText = oItem.Specific
            oEditText.DataBind.SetBound(True, "", "PrjNum")

            oItem = oForm.Items.Add("PrjLbl", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 190
            oItem.Left = oForm.ClientWidth - 30 - 30 - oItem.Width
            oItem.Top = dLine
            oItem.Height = 19
            oItem.LinkTo = "PrjTxt"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("PrjNum", "Project Client Number")

            'Check Cse Number
            oItem = oForm.Items.Add("ChNum", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 30
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = dLine + dLineHeight
            oItem.Height = 19
            oChBox = oItem.Specific
            oChBox.DataBind.SetBound(True, "", "ChNum")
            oChBox.Caption = ""

            oItem = oForm.Items.Add("FromCseTxt", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 220 - 30 - oItem.Width
            oItem.Top = dLine + dLineHeight
            oItem.Height = 19
            oEditText = oItem.Specific
            oEditText.DataBind.SetBound(True, "", "FromNum")

            oItem = oForm.Items.Add("FromCseLbl", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 190
            oItem.Left = oForm.ClientWidth - 30 - 30 - oItem.Width
            oItem.Top = dLine + dLineHeight
            oItem.Height = 19
            oItem.LinkTo = "FromCseTxt"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("FromCase", "From Project Case Number")

            oItem = oForm.Items.Add("ToCseTxt", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 220 - 30 - oItem.Width()
            oItem.Top = dLine + (2 * dLineHeight)
            oItem.Height = 19
            oEditText = oItem.Specific
            oEditText.DataBind.SetBound(True, "", "ToNum")

            oItem = oForm.Items.Add("ToCseLbl", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 190
            oItem.Left = oForm.ClientWidth - 30 - 30 - oItem.Width
            oItem.Top = dLine + (2 * dLineHeight)
            oItem.Height = 19
            oItem.LinkTo = "ToCseTxt"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("ToCase", "To Project Case Number")

            ' oChBox is ChNum at this point. Unless it is checked, both case fields are emptied
            ' and disabled. The empty Catch leaves the fields as created if any of this fails.
            Try
                If oChBox.Checked Then
                    oEditText = oForm.Items.Item("FromCseTxt").Specific
                    oEmptyText.Click()
                    oForm.Items.Item("FromCseTxt").Enabled = True

                    oEditText = oForm.Items.Item("ToCseTxt").Specific
                    oForm.Items.Item("ToCseTxt").Enabled = True
                Else
                    oEditText = oForm.Items.Item("FromCseTxt").Specific
                    oEditText.String = ""
                    oEmptyText.Click()
                    oForm.Items.Item("FromCseTxt").Enabled = False
                    oEditText = oForm.Items.Item("ToCseTxt").Specific
                    oEditText.String = ""
                    oEmptyText.Click()
                    oForm.Items.Item("ToCseTxt").Enabled = False
                End If
            Catch ex As Exception

            End Try

            'Check Date
            oItem = oForm.Items.Add("ChDate", SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX)
            oItem.Width = 30
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = dLine + (3 * dLineHeight)
            oItem.Height = 19
            oChBox = oItem.Specific
            oChBox.DataBind.SetBound(True, "", "ChDate")
            oChBox.Caption = ""

            'Date From
            oItem = oForm.Items.Add("Text1", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 220 - 30 - oItem.Width
            oItem.Top = dLine + (3 * dLineHeight)
            oItem.Height = 19
            oEditText = oItem.Specific
            oEditText.DataBind.SetBound(True, "", "FromDate")

            oItem = oForm.Items.Add("Static2", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 190
            oItem.Left = oForm.ClientWidth - 30 - 30 - oItem.Width
            oItem.Top = dLine + (3 * dLineHeight)
            oItem.Height = 19
            oItem.LinkTo = "Text1"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("dateFrom", "From date")

            'Date To
            oItem = oForm.Items.Add("Text2", SAPbouiCOM.BoFormItemTypes.it_EDIT)
            oItem.Width = 150
            oItem.Left = oForm.ClientWidth - 220 - 30 - oItem.Width
            oItem.Top = dLine + (4 * dLineHeight)
            oItem.Height = 19
            oEditText = oItem.Specific
            oEditText.DataBind.SetBound(True, "", "ToDate")

            ' Same pattern for the date fields, with oChBox now referring to ChDate.
            Try
                If oChBox.Checked Then
                    oEditText = oForm.Items.Item("Text1").Specific
                    oEmptyText.Click()
                    oForm.Items.Item("Text1").Enabled = True

                    oEditText = oForm.Items.Item("Text2").Specific
                    oForm.Items.Item("Text2").Enabled = True
                Else
                    oEditText = oForm.Items.Item("Text1").Specific
                    oEditText.String = ""
                    oEmptyText.Click()
                    oForm.Items.Item("Text1").Enabled = False
                    oEditText = oForm.Items.Item("Text2").Specific
                    oEditText.String = ""
                    oEmptyText.Click()
                    oForm.Items.Item("Text2").Enabled = False
                End If
            Catch ex As Exception

            End Try

            oItem = oForm.Items.Add("Static6", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 190
            oItem.Left = oForm.ClientWidth - 30 - 30 - oItem.Width
            oItem.Top = dLine + (4 * dLineHeight)
            oItem.Height = 19
            oItem.LinkTo = "Text2"
            oStatic = oItem.Specific
            oStatic.Caption = oLng("dateTo", "To date")

            sStep = "Adding an Perform button"
            ' Runs the query when clicked. A header double-click in the grid also clicks it in
            ' code to re-run the query with the new sort.
            oItem = oForm.Items.Add("Perform", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItem.Width = 65
            oItem.Left = oForm.ClientWidth - 30 - oItem.Width
            oItem.Top = dLine + (6 * dLineHeight)
            oItem.Height = 19
            oItem.LinkTo = "add"
            oButton = oItem.Specific
            oButton.Caption = oLng(oItem.UniqueID, "Perform")

            oItem = oForm.Items.Add("Static4", SAPbouiCOM.BoFormItemTypes.it_STATIC)
            oItem.Width = 170
            oItem.Left = oForm.ClientWidth - 40 - 65 - oItem.Width
            oItem.Top = dLine + (5 * dLineHeight)
            oItem.Height = 19
            oItem.LinkTo = "Text2"
            oStatic = oItem.Specific
            ' Count label, rewritten after each Perform with the number of rows found.
            oStatic.Caption = oLng("Found", "Found") + " 0 " + oLng("Docs", "Documents")

            'Grid
            oItem = oForm.Items.Add("doc_grid", SAPbouiCOM.BoFormItemTypes.it_GRID)
            oItem.Left = 30
            oItem.Top = dLine + (7 * dLineHeight)
            oItem.Width = oForm.ClientWidth - 60
            oItem.Height = oForm.ClientHeight - 41 - (dLine + (7 * dLineHeight))
            oItem.BackColor = 15924476
            oGrid = oItem.Specific

            'Build DataTable
            oDataTable = oForm.DataSources.DataTables.Add("MyDataTable")

		Catch ex As Exception
			' Failures are shown in the status bar and logged with the sStep label of the stage
			' that failed.
			oAppSBO.SetStatusBarMessage("Error : " & ex.Message, BoMessageTime.bmt_Short, True)
			LogInfo("Error in sub RepForm::LoadRegular: " & sStep & " : " & ex.Message)
		End Try
	End Sub

    ''' <summary>
    ''' Stores the shared handler objects and connection strings, then derives the table names and
    ''' shows the form. The Syletor database prefix depends on bSQL: for "Docs" it is "[Docs].dbo."
    ''' on SQL Server and "DOCS" on the ODBC path, where FillHanaTable adds its own dot.
    ''' </summary>
    Public Sub New(ByRef app As SAPbouiCOM.Application, ByRef parent As SAPbouiCOM.Form, ByRef oCfg As SyletorInterfaceConfig, ByRef oSBO As SBOHandler, sConStr As String, sSAPConStr As String, sSyletorDB As String, SQL As Boolean)
		MyBase.New()

		On Error GoTo ERROR_HANDLER


		oAppSBO = app
		oLng = oSBO.TransLang
		oConfig = oCfg
		oConfigTable = oSBO.ConfigTab
		ConnectionString = sConStr
        SAPConnectionString = sSAPConStr
        oHandler = oSBO
        ' Scan table name per company, for example ScanDocs_ followed by the company database
        ' name.
        m_sTableName = "ScanDocs_" & oAppSBO.Company.DatabaseName
        m_sSyletorDB = "[" & sSyletorDB & "].dbo."
        bSQL = SQL
        If Not bSQL Then
            m_sSyletorDB = sSyletorDB.ToUpper
        End If

        ' The form is built and shown from inside the constructor. Any error on the way lands in
        ' ERROR_HANDLER, which shows it and leaves the object half set up.
        Show()

		Exit Sub

ERROR_HANDLER:

		oAppSBO.SetStatusBarMessage("Error : " & Err.Description, BoMessageTime.bmt_Short, True)
		LogInfo("Error in sub ProjectRepForm::New: " & Err.Description)

	End Sub

    Public Sub Show()

        Dim sStep As String

        On Error GoTo ERROR_HANDLER

        ' The date format is read before the form is built, so sDateFormat is ready before any
        ' Perform can parse dates.
        sDateFormat = GetDateFormat()

        sStep = "LoadRegular"
        LoadRegular()

        sStep = "oForm.Visible = True"
        oForm.Visible = True

        Exit Sub

ERROR_HANDLER:

        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, BoMessageTime.bmt_Short, True)
        LogInfo("Error in sub ProjectRepForm::Show: " & sStep & " : " & Err.Description)

    End Sub

#Region "Date Format"
    ''' <summary>
    ''' Reads the company's date settings from OADM and turns the numeric DateFormat code into a
    ''' .NET format string. The SQL Server branch also uses the stored separator; the ODBC branch
    ''' always uses "/".
    ''' </summary>
    Private Function GetDateFormat() As String
        Dim sSQL As String
        Dim sDateFormat As String = String.Empty
        Dim sDateSep As Object

        sSQL = ""

        If bSQL Then

            Dim oConnection As SqlConnection = Nothing
            Dim oCommand As SqlCommand = Nothing
            Dim oReader As SqlDataReader = Nothing

            Try
                sSQL = "SELECT [DateFormat],[DateSep] FROM [OADM]"

                oConnection = New SqlConnection(SAPConnectionString)
                oConnection.Open()
                oCommand = New SqlCommand(sSQL, oConnection)

                oReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)
                ' Switching the thread culture to he-IL also changes CultureInfo.CurrentCulture
                ' for the later TryParseExact calls. This matters most for code 5, whose MMMM
                ' month names are then parsed in that culture.
                Thread.CurrentThread.CurrentCulture = New CultureInfo("he-IL")
                Do While oReader.Read
                    sDateFormat = oReader.Item("DateFormat")
                    sDateSep = oReader.Item("DateSep")
                    ' Example: code 1 with separator "." gives dd.MM.yyyy. A code outside 0-5 is
                    ' returned unchanged as the format. If OADM returned several rows, the last
                    ' one would win.
                    Select Case sDateFormat
                        Case "0"
                            sDateFormat = "dd" & sDateSep & "MM" & sDateSep & "yy"
                        Case "1"
                            sDateFormat = "dd" & sDateSep & "MM" & sDateSep & "yyyy"
                        Case "2"
                            sDateFormat = "MM" & sDateSep & "dd" & sDateSep & "yy"
                        Case "3"
                            sDateFormat = "MM" & sDateSep & "dd" & sDateSep & "yyyy"
                        Case "4"
                            sDateFormat = "yyyy" & sDateSep & "MM" & sDateSep & "dd"
                        Case "5"
                            sDateFormat = "dd" & sDateSep & "MMMM" & sDateSep & "yyyy"
                    End Select
                Loop
                oReader.Close()
                SqlConnection.ClearPool(oConnection)
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, BoMessageTime.bmt_Short, True)
                LogInfo("Error in sub ProjectRepForm::GetDataFormat: " & ex.Message & vbNewLine & "SQL Query : " & sSQL)
            Finally
                Cleanup(oReader, oCommand, oConnection)
            End Try
        Else

            Dim oConnection As odbc.OdbcConnection = Nothing
            Dim oCommand As odbc.OdbcCommand = Nothing
            Dim oReader As odbc.OdbcDataReader = Nothing

            Try
                ' The company schema name is upper-cased and quoted. Only DateFormat is read,
                ' which is why this branch cannot use the company separator.
                sSQL = "SELECT ""DateFormat"" FROM """ + oAppSBO.Company.DatabaseName.ToUpper + """.""OADM"""

                oConnection = New OdbcConnection(SAPConnectionString)
                oConnection.Open()
                oCommand = New odbc.OdbcCommand(sSQL, oConnection)

                oReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)
                Thread.CurrentThread.CurrentCulture = New CultureInfo("he-IL")
                Do While oReader.Read
                    sDateFormat = oReader.Item("DateFormat")
                    Select Case sDateFormat
                        Case "0"
                            sDateFormat = "dd/MM/yy"
                        Case "1"
                            sDateFormat = "dd/MM/yyyy"
                        Case "2"
                            sDateFormat = "MM/dd/yy"
                        Case "3"
                            sDateFormat = "MM/dd/yyyy"
                        Case "4"
                            sDateFormat = "yyyy/MM/dd"
                        Case "5"
                            sDateFormat = "dd/MMMM/yyyy"
                    End Select
                Loop
                oReader.Close()
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, BoMessageTime.bmt_Short, True)
                LogInfo("Error in sub ProjectRepForm::GetDataFormat: " & ex.Message & vbNewLine & "SQL Query : " & sSQL)
            Finally
                Cleanup(oReader, oCommand, oConnection)
            End Try
        End If

        ' Returns "" when the query fails or yields no rows.
        Return sDateFormat
    End Function
#End Region

    ''' <summary>
    ''' Single handler for item events from the whole application. It acts only on after-action
    ''' events of the ProjectRep form, and only the event types listed below do anything. Errors
    ''' from any branch are shown, logged with the sLog step name, and the progress bar is stopped
    ''' in Finally.
    ''' </summary>
    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oAppSBO.ItemEvent
        Dim sLog As String = ""
        Dim oMenu As SAPbouiCOM.MenuItem
        Dim oActiveForm As SAPbouiCOM.Form
        Dim oEditText As EditText
        Dim sFilePath As String
        Dim oItem As SAPbouiCOM.Item
        Dim oST As SAPbouiCOM.StaticText
        Dim oProgressBar As SAPbouiCOM.ProgressBar
        Dim total As Long

        Try

            ' Negative form types and before-action events are ignored, so everything below runs
            ' after SAP has already processed the event.
            If pVal.FormType < 0 Then Exit Sub
            If pVal.Before_Action = True Then Exit Sub

            If FormUID <> "ProjectRep" Then Exit Sub

            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    ' Resizing before the first query would find no columns, so column sizing is
                    ' skipped until there are some.
                    If oGrid.Columns.Count = 0 Then Exit Sub
                    oGrid.AutoResizeColumns()
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If pVal.ItemUID = "doc_grid" Then
                        ' Row -1 is the column header. A double-click there sorts by that column,
                        ' and repeating it on any column flips ASC and DESC.
                        If pVal.Row = -1 Then

                            BubbleEvent = False
                            sLog = "SortByColumn"
                            ' The "#" row-number column from the HANA query is not a sortable key,
                            ' so double-clicking it is ignored.
                            If pVal.ColUID = "#" Then Exit Sub
                            m_sSortBy = pVal.ColUID
                            If m_sOrderBy = "ASC" Then
                                m_sOrderBy = "DESC"
                            Else
                                m_sOrderBy = "ASC"
                            End If

                            ' Clicking Perform in code re-runs validation and the query, so the
                            ' new m_sSortBy and m_sOrderBy take effect through the normal path.
                            oItem = oForm.Items.Item("Perform")
                            oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                        ElseIf pVal.Row >= 0 Then

                            Try
                                If pVal.ColUID = "Path" Then
                                    sLog = "OpenDocument"
                                    ' Column 0 holds the file path. Process.Start opens it with
                                    ' the program associated with its extension.
                                    sFilePath = oDataTable.GetValue(0, pVal.Row).Trim(" ")
                                    If sFilePath = "" Then Exit Sub
                                    sLog += " " & sFilePath
                                    System.Diagnostics.Process.Start(sFilePath)
                                ElseIf pVal.ColUID = "DocNum" Or pVal.ColUID = oLng("docnum", "Document Number") Then
                                    Dim sDocNo As String
                                    sDocNo = oGrid.DataTable.GetValue(4, pVal.Row)
                                    ' Activates menu 1540, switches the form that opens to find
                                    ' mode, writes the document number into its item "5" and
                                    ' clicks its item "1".
                                    oMenu = oAppSBO.Menus.Item("1540")
                                    oMenu.Activate()
                                    oActiveForm = oAppSBO.Forms.ActiveForm
                                    oActiveForm.Mode = BoFormMode.fm_FIND_MODE
                                    oItem = oActiveForm.Items.Item("5")
                                    oEditText = oItem.Specific
                                    oEditText.Value = sDocNo
                                    oItem = oActiveForm.Items.Item("1")
                                    Dim oButton As SAPbouiCOM.Button = oItem.Specific
                                    oItem.Click()
                                End If

                            Catch ex As Exception
                                oAppSBO.SetStatusBarMessage("Error: " & ex.Message, BoMessageTime.bmt_Short, True)
                                LogInfo("Error in sub RepForm::App_ItemEvent: " & sLog & " : " & ex.Message)
                            End Try

                        End If
                    End If
                ' Releases the form object when the user closes the form.
                Case SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD
					sLog = "RepForm FORM_UNLOAD"
                    KillObject(oForm)
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Try
                        ' ITEM_PRESSED fires after the box has toggled, so the state read here is
                        ' the new one. TxtExt is enabled exactly while ChExt is checked.
                        If pVal.ItemUID = "ChExt" Then
                            Dim oCheck As SAPbouiCOM.CheckBox
                            oCheck = oForm.Items.Item("ChExt").Specific
                            oForm.ActiveItem = "tmpEdt"
                            If oCheck.Checked Then
                                oForm.Items.Item("TxtExt").Enabled = True
                            Else
                                oForm.Items.Item("TxtExt").Enabled = False
                            End If
                        End If
                    Catch

                    End Try
                Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN

                Case SAPbouiCOM.BoEventTypes.et_VALIDATE

                ' Handles the ChDate and ChNum boxes on CLICK, where the state read is taken as
                ' the state before the toggle. An unchecked box is about to turn on, so its fields
                ' are enabled; a checked box is turning off, so its fields are emptied and
                ' disabled. Focus moves to tmpEdt first.
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    sLog = "ProjectRepForm et_CLICK"
                    Try
                        Dim oCheck As SAPbouiCOM.CheckBox

                        Dim oETemp As SAPbouiCOM.EditText

                        oETemp = oForm.Items.Item("tmpEdt").Specific

                        'Date 
                        If pVal.ItemUID = "ChDate" Then
                            oCheck = oForm.Items.Item("ChDate").Specific
                            oForm.ActiveItem = "tmpEdt"

                            If Not oCheck.Checked Then
                                oForm.Items.Item("Text1").Enabled = True
                                oForm.Items.Item("Text2").Enabled = True
                            Else
                                oETemp = oForm.Items.Item("Text1").Specific
                                oETemp.String = ""

                                oETemp = oForm.Items.Item("Text2").Specific
                                oETemp.String = ""

                                oForm.Items.Item("Text1").Enabled = False
                                oForm.Items.Item("Text2").Enabled = False

                            End If
                        End If
                        'End Date


                        'Num
                        If pVal.ItemUID = "ChNum" Then
                            oCheck = oForm.Items.Item("ChNum").Specific
                            oForm.ActiveItem = "tmpEdt"
                            If Not oCheck.Checked Then
                                oForm.Items.Item("FromCseTxt").Enabled = True
                                oForm.Items.Item("ToCseTxt").Enabled = True
                            Else
                                oETemp = oForm.Items.Item("FromCseTxt").Specific
                                oETemp.String = ""

                                oETemp = oForm.Items.Item("ToCseTxt").Specific
                                oETemp.String = ""

                                oForm.Items.Item("FromCseTxt").Enabled = False
                                oForm.Items.Item("ToCseTxt").Enabled = False

                            End If
                        End If

                    Catch ex As Exception

                    End Try

                    ' This button dispatch is also inside the et_CLICK case, so each action starts
                    ' on click.
                    Select Case pVal.ItemUID
                        Case "Delete"
                            DeleteSelected()
                        Case "Perform"
                            sLog = "Perform PRESSED"


                            Dim sExt, sTbl As String
                            Dim sCse, sCseTo As String
                            Dim dDate, dDateTo As Date
                            Dim chk As SAPbouiCOM.CheckBox

                            sExt = ""

                            ' Extension text is used only while ChExt is checked. Otherwise sExt
                            ' stays "" and no extension filter is added.
                            chk = oForm.Items.Item("ChExt").Specific
                            If chk.Checked Then
                                oEditText = oForm.Items.Item("TxtExt").Specific
                                sExt = oEditText.String
                            End If

                            If oForm Is Nothing Then oForm = oAppSBO.Forms.Item("ProjectRep")

                            ' sTbl is only passed to FillHanaTable, which lists journal entry rows
                            ' through JDT1.
                            sTbl = "OJDT"

                            sCse = ""

                            Dim bByDate As Boolean
                            Dim bByCaseNum As Boolean

                            chk = oForm.Items.Item("ChDate").Specific
                            bByDate = chk.Checked
                            ' In date mode at least one of From and To must hold text; if both are
                            ' empty the run stops with a status message. A text that fails
                            ' TryParseExact leaves the date at its default value.
                            If bByDate Then
                                oItem = oForm.Items.Item("Text1")
                                Dim oFromText As SAPbouiCOM.EditText = oItem.Specific
                                If oItem.Enabled AndAlso oFromText.String.Length > 0 Then DateTime.TryParseExact(oFromText.String, sDateFormat, CultureInfo.CurrentCulture, DateTimeStyles.None, dDate)

                                oItem = oForm.Items.Item("Text2")
                                Dim oToText As SAPbouiCOM.EditText = oItem.Specific
                                If oItem.Enabled AndAlso oToText.String.Length > 0 Then DateTime.TryParseExact(oToText.String, sDateFormat, CultureInfo.CurrentCulture, DateTimeStyles.None, dDateTo)

                                If oFromText.String.Length = 0 And oToText.String.Length = 0 Then
                                    oAppSBO.SetStatusBarMessage("Missing Date To or Date From", BoMessageTime.bmt_Short, False)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                            End If

                            If bByDate Then
                                oItem = oForm.Items.Item("Text1")
                                Dim oFromText As SAPbouiCOM.EditText = oItem.Specific
                                If oFromText.String.Length > 0 Then oFromText.Active = True

                                oItem = oForm.Items.Item("Text2")
                                Dim oToText As SAPbouiCOM.EditText = oItem.Specific
                                If oToText.String.Length > 0 Then oToText.Active = True

                                If oFromText.String.Length = 0 And oToText.String.Length = 0 Then
                                    oAppSBO.SetStatusBarMessage("Missing Date To or Date From", BoMessageTime.bmt_Short, False)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                            End If


                            chk = oForm.Items.Item("ChNum").Specific
                            bByCaseNum = chk.Checked
                            ' In case-number mode at least one of the two case fields must hold
                            ' text, otherwise the run stops with a status message.
                            If bByCaseNum Then
                                oItem = oForm.Items.Item("FromCseTxt")
                                Dim oFromText As SAPbouiCOM.EditText = oItem.Specific
                                If oFromText.String.Length > 0 Then oFromText.Active = True

                                oItem = oForm.Items.Item("ToCseTxt")
                                Dim oToText As SAPbouiCOM.EditText = oItem.Specific
                                If oToText.String.Length > 0 Then oToText.Active = True

                                If oFromText.String.Length = 0 And oToText.String.Length = 0 Then
                                    oAppSBO.SetStatusBarMessage("Missing Case Number", BoMessageTime.bmt_Short, False)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                            End If

                            ' Progress bar with a maximum of 50. It only marks that loading is
                            ' under way; the inner Try and the outer Finally both stop it.
                            oProgressBar = oAppSBO.StatusBar.CreateProgressBar("Loading Data", 50, True)
                            oProgressBar.Value = 0

                            ' BuildAddQueryString must run before either Fill method, because each
                            ' embeds the returned condition into its WHERE clause.
                            Dim sAddStr As String = BuildAddQueryString()
                            If bSQL Then
                                FillTable(sAddStr, sExt)
                            Else
                                FillHanaTable(sTbl, sAddStr, sExt)
                            End If

                            total = oGrid.Rows.Count

                            oItem = oForm.Items.Item("Static4")
                            oST = oItem.Specific
                            ' An empty result still leaves one grid row whose first cell reads ""
                            ' or "0". That case is shown as 0 documents rather than 1.
                            If total = 1 AndAlso (oGrid.DataTable.GetValue(0, 0).ToString = "" Or oGrid.DataTable.GetValue(0, 0).ToString = "0") Then
                                total = 0
                            End If

                            oST.Caption = oLng("Found", "Found") & " " & total & " " & oLng("Docs", "Documents")

                            oGrid.SelectionMode = BoMatrixSelect.ms_Single

                            Try
                                If Not IsNothing(oProgressBar) Then
                                    oProgressBar.Stop()
                                    oProgressBar = Nothing
                                End If
                            Catch
                            End Try


                        Case "OK"
                            sLog = "OK PRESSED"
                            oForm.Close()
                        Case "2"
                            sLog = "Cancel PRESSED"
                            oForm.Close()
                        Case "Print"
                            ' Print collects the paths of the selected rows, or of all rows when
                            ' none is selected. Duplicates are dropped, so a file linked to
                            ' several documents is printed once.
                            Dim lstPaths As New List(Of String)
                            Dim i As Long
                            If oGrid.Rows.SelectedRows.Count = 0 Then
                                For i = 0 To oDataTable.Rows.Count() - 1
                                    Dim sPath As String = oDataTable.GetValue(0, i).Trim(" ")
                                    If Not lstPaths.Contains(sPath) Then lstPaths.Add(sPath)
                                Next
                            Else
                                For i = 0 To oGrid.Rows.Count() - 1
                                    If oGrid.Rows.IsSelected(i) Then
                                        Dim sPath As String = oDataTable.GetValue(0, i).Trim(" ")
                                        If Not lstPaths.Contains(sPath) Then lstPaths.Add(sPath)
                                    End If
                                Next
                            End If

                            ' The paths are joined with "|" and handed to ThreadTask on a
                            ' background thread, so printing does not hold up the UI event.
                            Dim sPaths As String = String.Join("|", lstPaths.ToArray)
                            trd = New Thread(AddressOf ThreadTask)
                            trd.IsBackground = True
                            trd.Start(sPaths)


                        Case "Email"
                            Dim lstAttachments As New List(Of String)
                            Dim i As Long

                            ' Same collection rule as Print: selected rows, or every row when none
                            ' is selected. Each file is attached once.
                            If oGrid.Rows.SelectedRows.Count = 0 Then
                                For i = 0 To oDataTable.Rows.Count() - 1
                                    Dim att As String = oDataTable.GetValue(0, i).Trim(" ")
                                    If Not lstAttachments.Contains(att) Then lstAttachments.Add(att)
                                Next
                            Else
                                For i = 0 To oGrid.Rows.Count() - 1
                                    If oGrid.Rows.IsSelected(i) Then
                                        Dim att As String = oDataTable.GetValue(0, i).Trim(" ")
                                        If Not lstAttachments.Contains(att) Then lstAttachments.Add(att)
                                    End If
                                Next
                            End If

                            Dim sPaths As String = String.Join("|", lstAttachments.ToArray)
                            SendDocs(sPaths)
                        Case "Specpdf"
                            Dim lstP As New List(Of String)
                            Dim i As Long

                            ' The merge list follows the same rule. JoinDocs copies and merges the
                            ' files in this order.
                            If oGrid.Rows.SelectedRows.Count = 0 Then
                                For i = 0 To oDataTable.Rows.Count() - 1
                                    Dim pth As String = oDataTable.GetValue(0, i).Trim(" ")
                                    If Not lstP.Contains(pth) Then lstP.Add(pth)
                                Next
                            Else
                                For i = 0 To oGrid.Rows.Count() - 1
                                    If oGrid.Rows.IsSelected(i) Then
                                        Dim pth As String = oDataTable.GetValue(0, i).Trim(" ")
                                        If Not lstP.Contains(pth) Then lstP.Add(pth)
                                    End If
                                Next
                            End If

                            JoinDocs(lstP)
                        ' Writes the current grid contents to a CSV file.
                        Case "Export"
                            ExportReport()
                    End Select
            End Select
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error: " & ex.Message, BoMessageTime.bmt_Short, True)
			LogInfo("Error in sub RepForm::App_ItemEvent: " & sLog & " : " & ex.Message)
		Finally
			' Stops the progress bar even when an exception skipped the stop inside Perform.
			Try
				If Not (IsNothing(oProgressBar)) Then
					oProgressBar.Stop()
					oProgressBar = Nothing
				End If
			Catch
			End Try
		End Try

    End Sub

    ''' <summary>
    ''' Writes oDataTable to a user-chosen UTF-8 .csv file. It writes one header line of column
    ''' names, then one line per row. Every line, header included, ends with a comma, because each
    ''' value is followed by one.
    ''' </summary>
    Private Sub ExportReport()
		Dim i As Object
		Dim iColumns As Long
		Dim oDialog As SaveFileDialog = New SaveFileDialog()
		Dim oCD As CommonDialog
		iColumns = oDataTable.Columns.Count

		With oDialog
			.Filter = "Excel file (*.csv)|*.csv"
			.FilterIndex = 1
			.RestoreDirectory = True
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

        End With

        oCD = New CommonDialog
        ' The dialog is shown through CommonDialog.STAShowDialog. Any result other than OK leaves
        ' without creating a file.
        If oCD.STAShowDialog(oDialog) <> System.Windows.Forms.DialogResult.OK Then Exit Sub

		Dim myStream As Stream
		myStream = oDialog.OpenFile
		Using sw = New StreamWriter(myStream, System.Text.Encoding.UTF8)
            Dim iIndex As Object
            Dim sValue As String

            Dim sLine = ""
            ' Header names are written as they are, without passing through CsvField.
            For iIndex = 0 To oDataTable.Columns.Count() - 1
                sValue = oDataTable.Columns.Item(iIndex).Name
                sLine = sLine & sValue & ","
            Next
            sw.WriteLine(sLine)

            For i = 0 To oDataTable.Rows.Count() - 1
                sLine = ""
                For iIndex = 0 To oDataTable.Columns.Count() - 1

                    sValue = ""
                    ' Column 1 is the Date column in both column layouts, so it is written as
                    ' dd/MM/yyyy. Other values have carriage returns removed before quoting.
                    If iIndex = 1 Then
                        sValue = Format(oDataTable.GetValue(iIndex, i), "dd/MM/yyyy").ToString
                    Else
                        sValue = oDataTable.GetValue(iIndex, i).ToString.Replace(vbCr, "")
                    End If

                    ' A value holding a comma, a quote or a line break is quoted, as in the Documents Report.
                    sLine = sLine & RepForm.CsvField(sValue) & ","
                Next
                sw.WriteLine(sLine)
            Next
            sw.Close()
        End Using
        If Not myStream Is Nothing Then
            myStream.Close()
        End If

	End Sub

    ''' <summary>
    ''' Turns an image file into a PDF next to it and returns the new path, or "" when the PDF
    ''' library cannot be loaded or unlocked. A TIFF becomes one page per frame; any other file
    ''' becomes a single page sized to the image.
    ''' </summary>
    Public Function ConvertToPDF(sFileName As String, sExt As String) As String
        'This method converts tif or tiff files using QuickPDF.
        Dim iErr As Integer                'Holds the return code for each operation
        Dim iPageCount As Integer          'Holds the number of pages in the image
        Dim iCurrentPage As Integer        'Holds the number of the current page
        Dim iPageWidth As Integer          'The width of the page
        Dim iPageHeight As Integer         'Holds the height of the page in QuickPDF units
        Dim iImageCounter As Integer       'Holds the image number for AddImageFromFile
        Dim iSelectCounter As Integer      'Holds the selected image number
        Dim sStartupPath As String
        Dim oPdfLib As PDFLibrary

        ' The 64-bit library DLL is tried first and the 32-bit one second. Both are looked for in
        ' the application's startup folder.
        sStartupPath = System.Windows.Forms.Application.StartupPath & "\DebenuPDFLibrary64DLL1612.dll"
        If File.Exists(sStartupPath) Then
            oPdfLib = New PDFLibrary(sStartupPath)
        Else
            sStartupPath = System.Windows.Forms.Application.StartupPath & "\DebenuPDFLibraryDLL1612.dll"
            If File.Exists(sStartupPath) Then
                oPdfLib = New PDFLibrary(sStartupPath)
            Else
                oAppSBO.SetStatusBarMessage("Error: QuickPDFDLL not found ", BoMessageTime.bmt_Short, False)
                Return ""
            End If
        End If


        iErr = oPdfLib.UnlockKey("YOUR-QUICKPDF-LICENSE-KEY")
        ' The library reports through Unlocked whether UnlockKey succeeded. At 0 nothing is
        ' converted.
        If oPdfLib.Unlocked = 0 Then
            oAppSBO.SetStatusBarMessage("Error: QuickPDF not licensed", BoMessageTime.bmt_Short, False)
            Return ""
        End If

        'If tif or tiff convert to pdf
        If UCase(sExt) = ".TIF" Or UCase(sExt) = ".TIFF" Then
            iPageCount = oPdfLib.GetImagePageCount(sFileName) 'Get the number of pages in the image
            For iCurrentPage = 1 To iPageCount Step 1    'Cycle through each page
                If iCurrentPage <> 1 Then                'After the first page,
                    oPdfLib.NewPage()                     'add a new page for each image
                End If
                iImageCounter = oPdfLib.AddImageFromFile(sFileName, iCurrentPage) 'Add an image from the file
                iSelectCounter = oPdfLib.SelectImage(iImageCounter) 'Set the current image using the image number
                iPageWidth = oPdfLib.ImageWidth()    'Get the width of the image in pixels or QuickPDF units.
                iPageHeight = oPdfLib.ImageHeight()  'Get the height of the image

                'Set the width and the height of the page to the width and the height
                'of the image.
                iErr = oPdfLib.SetPageDimensions(iPageWidth, iPageHeight)
                'Draw the image with bottom-left at (0,ImageHeight), which is the top left corner,
                'and with width ImageWidth and height ImageHeight
                iErr = oPdfLib.DrawImage(0, iPageHeight, iPageWidth, iPageHeight)
            Next iCurrentPage    'End of page loop
        Else
            'If not tif or tiff just add file
            iImageCounter = oPdfLib.AddImageFromFile(sFileName, 0) 'Add an image from the file
            iPageWidth = oPdfLib.ImageWidth()    'Get the width of the image in pixels or QuickPDF units.
            iPageHeight = oPdfLib.ImageHeight()  'Get the height of the image

            'Set the width and the height of the page to the width and the height
            'of the image.
            iErr = oPdfLib.SetPageDimensions(iPageWidth, iPageHeight)
            'Draw the image with bottom-left at (0,ImageHeight), which is the top left corner,
            'and with width ImageWidth and height ImageHeight
            iErr = oPdfLib.DrawImage(0, iPageHeight, iPageWidth, iPageHeight)

        End If

        ' The output name only swaps the extension, so scan.tif in the temp folder becomes
        ' scan.pdf there, overwriting any file of that name.
        oPdfLib.SaveToFile(Path.ChangeExtension(sFileName, ".pdf")) 'Save the document

        Return Path.ChangeExtension(sFileName, ".pdf")

    End Function

    ''' <summary>
    ''' Copies each listed file into a fresh temp folder, converts non-PDF copies with ConvertToPDF
    ''' and merges them in list order into merged_file_list.pdf, which is then opened. Any exception
    ''' aborts the whole merge and is shown in the status bar.
    ''' </summary>
    Public Sub JoinDocs(aFileName As List(Of String))
        Dim iErr As Integer
        Dim oPdfLib As PDFLibrary
        Dim sPath, sTmpDir, sFile As String

        Try
            Dim sStartupPath As String
            sStartupPath = String.Concat(System.Windows.Forms.Application.StartupPath, "\DebenuPDFLibrary64DLL1612.dll")
            If File.Exists(sStartupPath) Then
                oPdfLib = New PDFLibrary(sStartupPath)
            Else
                sStartupPath = String.Concat(System.Windows.Forms.Application.StartupPath, "\DebenuPDFLibraryDLL1612.dll")
                If File.Exists(sStartupPath) Then
                    oPdfLib = New PDFLibrary(sStartupPath)
                Else
                    oAppSBO.SetStatusBarMessage("Error: QuickPDFDLL not found ", BoMessageTime.bmt_Short, False)
                    Return
                End If
            End If

            iErr = oPdfLib.UnlockKey("YOUR-QUICKPDF-LICENSE-KEY")
            If oPdfLib.Unlocked = 0 Then
                oAppSBO.SetStatusBarMessage("Error: QuickPDF not licensed", BoMessageTime.bmt_Short, False)
                Return
            End If

            sTmpDir = String.Concat(oConfigTable.TempFolder(""), "\tempsi")

            ' The tempsi folder is deleted with its contents and recreated on every call, so
            ' copies and the merged file from the previous run are gone.
            If Directory.Exists(sTmpDir) Then Directory.Delete(sTmpDir, True)
            Directory.CreateDirectory(sTmpDir)

            For Each sPath In aFileName
                ' A missing source only raises a status message here. File.Copy then throws, and
                ' the outer Catch ends the merge.
                If Not File.Exists(sPath) Then
                    oAppSBO.SetStatusBarMessage(sPath & " Not Exist.", BoMessageTime.bmt_Short, True)
                End If

                sFile = String.Concat(sTmpDir, "\", Path.GetFileName(sPath))
                Dim sFile2 As String = sFile
                Dim i = 1

                ' Copies with the same file name from different folders get a counter. A second
                ' scan.pdf becomes scan_1.pdf, a third scan_2.pdf.
                While File.Exists(sFile2)
                    sFile2 = String.Concat(sTmpDir, "\", Path.GetFileNameWithoutExtension(sFile), "_", i.ToString, Path.GetExtension(sFile))
                    i += 1
                End While
                sFile = sFile2
                If Not File.Exists(sFile) Then File.Copy(sPath, sFile)
                Dim sExt As String = LCase(Path.GetExtension(sPath))

                ' The extension is compared in lower case, so .PDF and .pdf are both merged as
                ' they are. Anything else goes through ConvertToPDF, and its return value is what
                ' gets added to the merge list.
                If sExt <> ".pdf" Then
                    sFile = ConvertToPDF(sFile, sExt)
                End If
                oPdfLib.AddToFileList("FilesToMerge", sFile)


            Next

            ' All files added under the "FilesToMerge" list name are merged into one file, which
            ' is opened with the program associated with .pdf.
            oPdfLib.MergeFileList("FilesToMerge", String.Concat(sTmpDir, "\merged_file_list.pdf"))


            System.Diagnostics.Process.Start(String.Concat(sTmpDir, "\merged_file_list.pdf"))
        Catch e As Exception
            oAppSBO.SetStatusBarMessage(String.Concat("Error : ", e.Message), BoMessageTime.bmt_Short, True)
            LogInfo(String.Concat("Error in sub SBOHandler::PrintReport : ", e.Message))
        End Try
    End Sub


#Region "Delete"
    ''' <summary>
    ''' Builds a DELETE for one document number and table, doubling single quotes in both values.
    ''' O'Brien becomes O''Brien inside the N'' literal. DocNumber is matched with LIKE, so % or _
    ''' in the number act as wildcards.
    ''' </summary>
    Private Function BuildDeleteQuery(sDocNumber As String, sDocTable As String) As String
        Dim sSQL As String = ""

        sSQL = "DELETE FROM [" & m_sTableName & "] WHERE DocNumber LIKE N'" & Replace(sDocNumber, "'", "''") & "' AND DocTable = N'" & Replace(sDocTable, "'", "''") & "'"

        Return sSQL
    End Function

    ''' <summary>
    ''' Checks the Signs column of the scan rows matching the document, table and path. It returns
    ''' False when the user declines, when deletion is refused, or when the query fails.
    ''' </summary>
    Private Function AllowDelete(sDocNumber As String, sDocTable As String, sDocPath As String) As Boolean
        Dim sSelect As String = ""
        Dim r As DialogResult

        ' sDocPath is a ready-made SQL condition supplied by DeleteSelected, a CAST of Path
        ' compared with the quoted path, and is appended as it is.
        sSelect = "SELECT [Signs] FROM [" & m_sTableName & "] WHERE DocNumber LIKE N'" & Replace(sDocNumber, "'", "''") & "' AND DocTable = N'" & Replace(sDocTable, "'", "''") & "' AND " & sDocPath

        Dim oConnection As SqlConnection = Nothing
        Dim oCommand As SqlCommand = Nothing
        Dim oReader As SqlDataReader = Nothing
        Dim sSigns As String

        Try
            oConnection = New SqlConnection(ConnectionString)
            oConnection.Open()
            oCommand = New SqlCommand(sSelect, oConnection)
            oReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)
            sSigns = ""
            Do While oReader.Read
                sSigns = oReader.Item("Signs").ToString
                If sSigns = "1" Or sSigns = "2" Then Exit Do ' 1 sign or more more than once allowed
            Loop

            oReader.Close()
            SqlConnection.ClearPool(oConnection)

            ' Signs "1" asks a Yes/No question and only Yes allows the delete. Signs "2" shows a
            ' warning and always refuses. Any other value, including no matching row, allows it.
            If sSigns = "1" Then
                r = MsgBox.Show("מסמך זה חתום דיגיטלית, האם אתה בטוח שברצונך למחוק אותו", "מחיקת מסמך", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If r = DialogResult.No Then
                    Return False
                End If
            ElseIf sSigns = "2" Then
                MsgBox.Show("לא ניתן למחוק מסמך חתום דיגיטלית פעמיים", "מחיקת מסמך", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            Return True
        Catch ex As Exception
            LogInfo("Error in sub ClientRepForm::AllowDelete: " & ex.Message & vbNewLine & "SQL Query : " & sSelect)
            ' Any database error counts as not allowed, so the row is left out of the delete.
            Return False
        Finally
            Cleanup(oReader, oCommand, oConnection)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the selected grid rows from the scan table and, if the user chooses, their files
    ''' too. Rows that AllowDelete refuses are skipped. All remaining ones are deleted by one
    ''' statement whose WHERE joins a condition per row with OR.
    ''' </summary>
    Private Function DeleteSelected() As Boolean
        Dim i, iRow As Integer
        Dim r As Object
        Dim bFirst As Boolean

        If oGrid.Rows.SelectedRows.Count = 0 Then
            Return True
        End If

        Dim sSQL As String
        Dim sDocNum, sPath, sDocType As String

        sSQL = "DELETE FROM [" & m_sTableName & "] WHERE "
        Dim lstFiles As Collections.ArrayList = New Collections.ArrayList

        Dim sMsg As String = oLng("del_doc", "Are you sure to delete permanently the next documents?")
        bFirst = True
        For iRow = 0 To oGrid.Rows.Count - 1
            If oGrid.Rows.IsSelected(iRow) Then
                ' Column 4 is the document number and column 0 the path. The DocType caption is
                ' mapped back to a table name through oConfig.
                sDocNum = oDataTable.GetValue(4, iRow)
                sPath = oDataTable.GetValue(0, iRow).Trim(" ")
                sDocType = oConfig.DocTypeToTableName(oDataTable.GetValue("DocType", iRow))
                If bSQL Then
                    ' The same path test is built per engine: NVARCHAR(MAX) for SQL Server and
                    ' NVARCHAR(255) otherwise. The same expression is repeated in the DELETE
                    ' below.
                    If AllowDelete(sDocNum, sDocType, "CAST(Path AS NVARCHAR(MAX)) = N'" & Replace(sPath, "'", "''") & "'") Then
                    Else
                        Continue For
                    End If
                Else
                    If AllowDelete(sDocNum, sDocType, "CAST(Path AS NVARCHAR(255)) = N'" & Replace(sPath, "'", "''") & "'") Then
                    Else
                        Continue For
                    End If
                End If


                ' With two allowed rows the WHERE reads: DocTable = N'A' AND (...) OR DocTable =
                ' N'B' AND (...). AND binds tighter than OR, so each row's conditions stay
                ' together.
                If bFirst Then
                    bFirst = False
                Else
                    sSQL = sSQL & " OR "
                End If

                If bSQL Then
                    sSQL = sSQL & " DocTable = N'" & Replace(sDocType, "'", "''") & "' AND (DocNumber LIKE N'" & Replace(sDocNum, "'", "''") & "' AND CAST(Path AS NVARCHAR(MAX)) = N'" & Replace(sPath, "'", "''") & "')"
                Else
                    sSQL = sSQL & " DocTable = N'" & Replace(sDocType, "'", "''") & "' AND (DocNumber LIKE N'" & Replace(sDocNum, "'", "''") & "' AND CAST(Path AS NVARCHAR(255)) = N'" & Replace(sPath, "'", "''") & "')"
                End If
                lstFiles.Add(sPath)
                sMsg = sMsg & vbNewLine & "  - " & sPath
            End If
        Next iRow

        ' If every selected row was refused, the method returns without asking anything or
        ' deleting.
        If bFirst Then Return True

        ' Three-button box: 1 deletes database rows only, 2 deletes rows and files, and 3 cancels
        ' before anything is changed.
        r = oAppSBO.MessageBox(sMsg, 3, oLng("rows", "&Rows only"), oLng("rows_fls", "Rows+&Files"), oLng("cancel", "&Cancel"))
        If r = 3 Then Return False

        Dim lstIndexes As List(Of Integer) = New List(Of Integer)

        For i = 0 To oGrid.Rows.Count - 1
            If oGrid.Rows.IsSelected(i) Then
                lstIndexes.Add(i)
            End If
        Next
        ' Rows are removed from the highest index down. With rows 2 and 5 selected, removing 5
        ' first keeps index 2 pointing at the right row.
        For i = lstIndexes.Count - 1 To 0 Step -1
            oDataTable.Rows.Remove(lstIndexes(i))
        Next

        Dim oConnection As SqlConnection = Nothing
        Dim oCommand As SqlCommand = Nothing
        Dim oReader As SqlDataReader = Nothing

        Try
            oConnection = New SqlConnection(ConnectionString)
            oConnection.Open()
            oCommand = New SqlCommand(sSQL, oConnection)

            oReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)

            ' RecordsAffected below 1 means the DELETE matched nothing. That is reported as a
            ' failure and no files are deleted.
            If oReader.RecordsAffected < 1 Then
                oAppSBO.SetStatusBarMessage("Error : Failed to remove entry from Database", BoMessageTime.bmt_Short, True)
                LogInfo("Failed to remove entry from Database : " & sSQL)
                oReader.Close()
                SqlConnection.ClearPool(oConnection)
                Return False
            End If

            oReader.Close()
            SqlConnection.ClearPool(oConnection)
        Catch ex As Exception
            LogInfo("Error in sub ClientRepForm::DeleteSelected Failed to remove entry from Database: " & ex.Message & vbNewLine & "SQL Query : " & sSQL)
            Return False
        Finally
            Cleanup(oReader, oCommand, oConnection)
        End Try

        ' With choice 1 only the database rows go. With choice 2 the collected files are deleted
        ' next, one at a time.
        If r = 1 Then Return True 'only rows

        For Each sPath In lstFiles
            Try
                ' A file that cannot be deleted is reported and logged, and the loop moves on to
                ' the next one.
                File.Delete(sPath)
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Failed to remove file " & sPath, BoMessageTime.bmt_Short, True)
                LogInfo("Error in sub ClientRepForm::DeleteSelected Failed to remove file " & sPath & " : " & ex.Message)
                Continue For
            End Try
        Next

        Return True

    End Function
#End Region

    ''' <summary>
    ''' Body of the print thread. It splits the "|"-joined paths, skips blanks and calls PrintReport
    ''' for each in order.
    ''' </summary>
    Private Sub ThreadTask(sPaths As Object)
        Dim arr() As String
        Dim sP As String
        Dim i As Integer

        arr = Split(sPaths.ToString, "|")
        For i = 0 To arr.Length - 1
            sP = arr(i).Trim(" ")
            If sP <> "" Then
                ' lockObj is shared by every print thread of this form, so overlapping Print
                ' presses never call PrintReport at the same time. The 100 ms pause is taken while
                ' the lock is held.
                SyncLock lockObj
                    oHandler.PrintReport(sP, False)
                    Thread.Sleep(100)
                End SyncLock
            End If
        Next
    End Sub

    ''' <summary>
    ''' Attaches files to a new Outlook mail and displays it. A running Outlook is used if there is
    ''' one; otherwise it is started from its registered path and the method waits until it can be
    ''' reached. Errors are logged and the method returns.
    ''' </summary>
    Public Function StartOutlook(sAttachments As String)

        On Error GoTo SubError

        Dim oApp As Object
        Dim omail As Object
        Dim sOutPath As String

        If IsAppRunning("Outlook.Application") = True Then
            oApp = GetObject(Class:="Outlook.Application")
        Else
            sOutPath = GetAppExePath("outlook.exe")
            Shell(sOutPath)

            ' Pumps window messages until Outlook answers GetObject. If it never starts, this loop
            ' does not end.
            Do While Not IsAppRunning("Outlook.Application")
                System.Windows.Forms.Application.DoEvents()
            Loop

            oApp = GetObject(Class:="Outlook.Application")

        End If

        ' CreateItem(0) creates a mail item. Each non-empty "|"-separated path becomes an
        ' attachment, and Display(False) opens it without blocking.
        omail = oApp.CreateItem(0)
        Dim arr() As String
        Dim i As Integer
        arr = Split(sAttachments, "|")
        For i = 0 To arr.Length - 1
            If arr(i) <> "" Then omail.Attachments.Add(arr(i))
        Next
        omail.Display(False)

        GoTo SubExit

SubError:

        LogInfo("The following error has occured" & vbCrLf & vbCrLf & _
            "Error Number: " & CStr(Err.Number) & vbCrLf & _
            "Error Source: StartOutlook" & vbCrLf & _
            "Error Description: " & Err.Description)

        Resume SubExit

SubExit:

        On Error Resume Next
        oApp = Nothing

    End Function

    ''' <summary>
    ''' GetObject succeeds only if an instance of the class is already running. Any error jumps past
    ''' the assignment, so the result stays False.
    ''' </summary>
    Public Function IsAppRunning(sApp As String) As Boolean
        On Error GoTo SubError

        Dim oApp As Object
        oApp = GetObject(Class:=sApp)
        IsAppRunning = True

        GoTo SubExit
SubError:
        Resume SubExit
SubExit:
        On Error Resume Next
        oApp = Nothing
    End Function

    ''' <summary>
    ''' Reads the default value of the program's App Paths key through WScript.Shell. On error the
    ''' result is left unset, so the caller receives Nothing.
    ''' </summary>
    Public Function GetAppExePath(sExeName As String) As String
        On Error GoTo SubError

        Dim oWshShell As Object
        oWshShell = CreateObject("Wscript.Shell")
        GetAppExePath = oWshShell.RegRead("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & sExeName & "\")

        GoTo SubExit

SubError:

        ' Error -2147024894 is passed over without logging; every other error is logged.
        If Err.Number <> -2147024894 Then
            LogInfo("The following error has occured." & vbCrLf & vbCrLf & _
                "Error Number: " & CStr(Err.Number) & vbCrLf & _
                "Error Source: GetAppExePath" & vbCrLf & _
                "Error Description: " & Err.Description)
        End If

        Resume SubExit

SubExit:

        On Error Resume Next
        oWshShell = Nothing

    End Function

    ''' <summary>
    ''' Creates an Outlook mail with empty To, Subject and Body, attaches the "|"-separated files
    ''' and shows it for the user to finish. sSrc names the current step so a failure says where it
    ''' happened.
    ''' </summary>
    Public Sub SendDocs(sAttachments As String)
        Dim sSrc As String = ""
        Try

            sSrc = "Create Oulook.Application"

            'Define objects.
            Dim oOutlook As Object
            Dim oMail As Object

            'Create Outlook objects.
            oOutlook = CreateObject("Outlook.Application")


            sSrc = "Get Outlook default folder"

            Const MAPIFolderInbox = 4
            Dim objMAPIFolder

            ' The default folder (MAPIFolderInbox = 4) is fetched from the MAPI namespace before
            ' the mail item is created.
            objMAPIFolder = oOutlook.GetNamespace("MAPI").GetDefaultFolder(MAPIFolderInbox)

            sSrc = "Create Email Item"
            oMail = oOutlook.CreateItem(0)

            'Create the new e-mail
            With oMail
                'fill out the TO: address
                .To = ""
                'put whatever text in your subject here
                .Subject = ""
                .Body = ""
            End With

            ' ResolveAll runs before any attachment is added, while the To field is still empty.
            oMail.Recipients.ResolveAll()

            Dim arr() As String
            Dim i As Integer

            arr = Split(sAttachments, "|")
            For i = 0 To arr.Length - 1
                If arr(i) <> "" Then oMail.Attachments.Add(arr(i))
            Next
            sSrc = "Display Email Item"

            oMail.Display(False)

            'set memory free

            oMail = Nothing
            objMAPIFolder = Nothing
            oOutlook = Nothing

        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message & " : " & sSrc, BoMessageTime.bmt_Short, True)
            LogInfo("Error in sub ClientRepForm::SendDocs: " & sSrc & " : " & ex.Message)
        End Try
    End Sub

	''' <summary>
	''' Builds the extra WHERE condition for the chosen engine. On SQL Server the columns are
	''' referenced as Src.[caption], the aliases FillTable gives its subquery, so both must use the
	''' same oLng keys and defaults. On the ODBC path only the date condition is built.
	''' </summary>
	Private Function BuildAddQueryString()
        Dim oItem As SAPbouiCOM.Item
        Dim oCheck As SAPbouiCOM.CheckBox
		Dim sAddStr As String = ""
        Dim sJType As String = "OJDT"
        Dim bCse As Boolean
        Dim sCse, sCseTo As String
		Dim dDate, dDateTo As Date
        Dim oTxt, oTxt2 As SAPbouiCOM.EditText
        Dim bByDate As Boolean
        Dim sDateColumn As String

        If bSQL Then

            sDateColumn = "sap.RefDate"
            oCheck = oForm.Items.Item("ChDate").Specific
            bByDate = oCheck.Checked


            If bByDate Then

                oItem = oForm.Items.Item("Text1")
                oTxt = oItem.Specific
                If oItem.Enabled Then DateTime.TryParseExact(oTxt.String, sDateFormat, CultureInfo.CurrentCulture, DateTimeStyles.None, dDate)

                oItem = oForm.Items.Item("Text2")
                oTxt2 = oItem.Specific
                If oItem.Enabled Then DateTime.TryParseExact(oTxt2.String, sDateFormat, CultureInfo.CurrentCulture, DateTimeStyles.None, dDateTo)

                ' The date parts are written as yyyy-MM-dd literals. Both fields give BETWEEN
                ' (inclusive), only From gives >=, and only To gives <=. A text that fails to
                ' parse leaves the default date in the condition.
                If oTxt.String.Length > 0 And oTxt2.String.Length > 0 Then
                    sAddStr = sAddStr & " Src.[" & oLng("Date", "Date") & "] BETWEEN N'" & dDate.ToString("yyyy-MM-dd") & "' AND N'" & dDateTo.ToString("yyyy-MM-dd") & "'"
                ElseIf oTxt.String.Length > 0 Then
                    sAddStr = sAddStr & " Src.[" & oLng("Date", "Date") & "] >= N'" & dDate.ToString("yyyy-MM-dd") & "'"
                ElseIf oTxt2.String.Length > 0 Then
                    sAddStr = sAddStr & " Src.[" & oLng("Date", "Date") & "] <= N'" & dDateTo.ToString("yyyy-MM-dd") & "'"
                End If
            End If

            oItem = oForm.Items.Item("PrjTxt")
            Dim sPrNum As String = oItem.Specific.String
            If sAddStr <> "" Then sAddStr = sAddStr & " AND "
            ' Always added on SQL Server. For the project 1234/07, CHARINDEX returns 5 and
            ' SUBSTRING(...,0,5) yields 1234. A project without "/" yields "", which is also what
            ' an empty PrjTxt matches.
            sAddStr = sAddStr & "SUBSTRING(Src.[" & oLng("Project", "Project") & "],0,CHARINDEX('/',Src.[" & oLng("Project", "Project") & "])) = N'" & Replace(sPrNum, "'", "''") & "'"

            oCheck = oForm.Items.Item("ChNum").Specific
            bCse = oCheck.Checked
            If bCse Then

                If sAddStr <> "" Then sAddStr = sAddStr & " AND "

                oItem = oForm.Items.Item("FromCseTxt")
                sCse = oItem.Specific.String
                oItem = oForm.Items.Item("ToCseTxt")
                sCseTo = oItem.Specific.String

                ' The case part is everything after the "/" and is compared as text. With From 05
                ' and To 12, the case 07 falls inside the range, but 7 does not, because "7" sorts
                ' after "12".
                If sCse.Length > 0 And sCseTo.Length > 0 Then
                    sAddStr = sAddStr & " SUBSTRING(Src.[" & oLng("Project", "Project") & "],CHARINDEX('/', Src.[" & oLng("Project", "Project") & "])+1, LEN(Src.[" & oLng("Project", "Project") & "])) BETWEEN N'" & Replace(sCse, "'", "''") & "' AND N'" & Replace(sCseTo, "'", "''") & "'"
                ElseIf sCse.Length > 0 Then
                    sAddStr = sAddStr & " SUBSTRING(Src.[" & oLng("Project", "Project") & "],CHARINDEX('/', Src.[" & oLng("Project", "Project") & "])+1, LEN(Src.[" & oLng("Project", "Project") & "])) >= N'" & Replace(sCse, "'", "''") & "'"
                ElseIf sCseTo.Length > 0 Then
                    sAddStr = sAddStr & " SUBSTRING(Src.[" & oLng("Project", "Project") & "],CHARINDEX('/', Src.[" & oLng("Project", "Project") & "])+1, LEN(Src.[" & oLng("Project", "Project") & "])) <= N'" & Replace(sCseTo, "'", "''") & "'"
                End If
            End If

        Else 'hana
            ' Dates are parsed whether or not ChDate is checked, but the condition is added only
            ' when it is. It applies to the quoted RefDate column of JDT1.
            sDateColumn = "RefDate"
            oItem = oForm.Items.Item("Text1")
            oTxt = oItem.Specific
            If oItem.Enabled Then DateTime.TryParseExact(oTxt.String, sDateFormat, CultureInfo.CurrentCulture, DateTimeStyles.None, dDate)

            oItem = oForm.Items.Item("Text2")
            oTxt2 = oItem.Specific
            If oItem.Enabled Then DateTime.TryParseExact(oTxt2.String, sDateFormat, CultureInfo.CurrentCulture, DateTimeStyles.None, dDateTo)
            oCheck = oForm.Items.Item("ChDate").Specific
            bByDate = oCheck.Checked

            If bByDate Then
                If oTxt.String.Length > 0 And oTxt2.String.Length > 0 Then
                    sAddStr = sAddStr & " " & Chr(34) & sDateColumn & Chr(34) & " BETWEEN N'" & dDate.ToString("yyyy-MM-dd") & "' AND N'" & dDateTo.ToString("yyyy-MM-dd") & "'"
                ElseIf oTxt.String.Length > 0 Then
                    sAddStr = sAddStr & " " & Chr(34) & sDateColumn & Chr(34) & " >= N'" & dDate.ToString("yyyy-MM-dd") & "'"
                ElseIf oTxt2.String.Length > 0 Then
                    sAddStr = sAddStr & " " & Chr(34) & sDateColumn & Chr(34) & " <= N'" & dDateTo.ToString("yyyy-MM-dd") & "'"
                End If
            End If

        End If

        Return sAddStr
    End Function

    ''' <summary>
    ''' Lock object shared by ThreadTask calls, so printing from overlapping threads is serialised.
    ''' </summary>
    Dim lockObj As New Object
    ''' <summary>
    ''' ODBC/HANA listing. It joins the scan table, JDT1 and OCRD, filters by table name, sAddStr
    ''' and extensions, and fills oDataTable directly through the UI API's ExecuteQuery. The columns
    ''' then carry the translated captions as UIDs, which is why the sort mapping and the DocNum
    ''' double-click also accept captions.
    ''' </summary>
    Private Sub FillHanaTable(sTableName As String, sAddStr As String, Optional ByVal sFltr As String = "")
        Dim sSQLStr As String = ""
        Dim sCardName, sCardCode, sPrefix, sDocDate, sDocNum As String
        Dim oChk, oChk2 As SAPbouiCOM.CheckBox
        Dim oConnection As Odbc.OdbcConnection = Nothing
        Dim oCommand As Odbc.OdbcCommand = Nothing
        Dim oReader As Odbc.OdbcDataReader = Nothing

        Try
            Dim sCompCode As String = oAppSBO.Company.DatabaseName.ToUpper
            sCardName = "CardName"
            sCardCode = "CardCode"
            sDocDate = "DocDate"
            sDocNum = "DocNum"
            Dim sViewName As String = ""
            sCardName = "CardName"
            ' The document number sorted on is TransId unless UseNum is "Y", in which case it is
            ' Number.
            If Not oConfigTable.UseNum = "Y" Then
                sDocNum = "TransId"
            Else
                sDocNum = "Number"
            End If
            sCardCode = "ShortName"
            sDocDate = "RefDate"
            sViewName = "JDT1"
            Dim sSort As String = ""
            ' Without a stored sort the order is JDT1's document number ascending. A header
            ' caption is mapped to its column. Any sort other than the document number gets the
            ' document number as a tie-breaker in the same direction, for example "RefDate"
            ' DESC,"TransId" DESC.
            If m_sSortBy = "" Then
                m_sSortBy = """" & sViewName & """." & """" & sDocNum & """"
                m_sOrderBy = "ASC"
                sSort = m_sSortBy & " " & m_sOrderBy
            Else
                Select Case m_sSortBy
                    Case "נתיב", oLng("Path", "Path")
                        m_sSortBy = "PATH"
                    Case "תאריך", oLng("Date", "Date")
                        m_sSortBy = sDocDate
                    Case "תיאור", oLng("Description", "Description")
                        m_sSortBy = "DESCRIPTION"
                    Case "הערות", oLng("Remarks", "Remarks")
                        m_sSortBy = "REMARKS"
                    Case "מספר"
                        m_sSortBy = sDocNum
                    Case "לקוח"
                        m_sSortBy = sDocNum
                    Case "שם לקוח"
                        m_sSortBy = sDocNum
                    Case Else
                        m_sSortBy = sDocNum
                End Select
                If m_sSortBy = sDocNum Then
                    sSort = """" & m_sSortBy & """ " & m_sOrderBy
                Else
                    sSort = """" & m_sSortBy & """ " & m_sOrderBy & ",""" & sDocNum & """ " & m_sOrderBy
                End If
            End If
            sPrefix = ""
            sPrefix = sCompCode & "." & sViewName

            ' Scan rows are matched to JDT1 by comparing DocNumber with the column
            ' TableNameToItemName returns, and to OCRD on ShortName = CardCode. The "#" column
            ' numbers the rows with the same ORDER BY as the query.
            sSQLStr = "SELECT ""PATH"" """ & oLng("Path", "Path") & """, """ & sViewName & """." & """" & sDocDate & """ """ & oLng("Date", "Date") & """, ""DESCRIPTION"" """ & oLng("Description", "Description") & """, ""REMARKS"" """ & oLng("Remarks", "Remarks") & """ ,""" & sViewName & """." & """" & oConfig.TableNameToItemName(sTableName) & """ """ & oLng("docnum", "Document Number") & """ , N'" & oConfig(sTableName) & "' """ & oLng("doctype", "Document Type") & """, """ & sViewName & """." & """" & sCardCode & """ """ & oLng("client", "Client Number") & """, """ & sCardName & """ """ & oLng("clname", "Client Name") & """, CAST(row_number() over (ORDER BY " & sSort & ") AS nvarchar(10)) ""#"" FROM " & m_sSyletorDB & "." & m_sTableName & ", " & sCompCode & "." & sViewName & "  , " & sCompCode & ".OCRD WHERE """ & sViewName & """." & """" & sCardCode & """ = ""CardCode"" And DocNumber LIKE """ & oConfig.TableNameToItemName(sTableName) & """ And DocTable LIKE N'" & sTableName & "'"

            If sAddStr <> "" Then
                sSQLStr = sSQLStr & " AND " & sAddStr
            End If

            BuildColumns()
            oDataTable.Rows.Clear()

            Dim sWhere = ""
            ' The extension text is split on ; , . and * with empty parts dropped, so
            ' "*.pdf;*.tif" becomes PDF and TIF. They are joined with OR as UPPER(Path) LIKE
            ' '%.PDF' and so on.
            If sFltr.Length > 0 Then
                Dim fltrArr() As String = sFltr.Split(New String() {";", ",", ".", "*"}, StringSplitOptions.RemoveEmptyEntries)
                Dim fltr As String
                Dim bFirst As Boolean = True
                For Each fltr In fltrArr
                    If bFirst Then
                        sWhere = sWhere & " UPPER(Path) LIKE '%." & Replace(fltr.ToUpper, "'", "''") & "'"
                        bFirst = False
                    Else
                        sWhere = sWhere & " OR UPPER(Path) LIKE '%." & Replace(fltr.ToUpper, "'", "''") & "'"
                    End If

                Next
            End If
            If sWhere.Length > 0 Then sSQLStr = sSQLStr & " AND (" & sWhere & ")"
            sSQLStr = sSQLStr & " ORDER BY " & sSort & ""


            oConnection = New Odbc.OdbcConnection(SAPConnectionString)
            oConnection.Open()

            ' The query runs through the DataTable's own ExecuteQuery; the ODBC connection opened
            ' around it is not used to read the result.
            oDataTable.ExecuteQuery(sSQLStr)
            oConnection.Close()
            oGrid.AutoResizeColumns()

        Catch ex As Exception
			Dim log As String = "ProjectRepForm::FillHanaTable: " + ex.Message + vbCrLf + "SQL Query : " + sSQLStr
			LogInfo(log)
			oAppSBO.SetStatusBarMessage("Error : " & ex.Message, BoMessageTime.bmt_Short, True)
		Finally
			Cleanup(oReader, oCommand, oConnection)
		End Try
	End Sub

    ''' <summary>
    ''' SQL Server listing. It unions a SELECT per checked document type (journal entries, A/P
    ''' invoices, A/P credit memos), each joining the scan table to the company tables and giving
    ''' the same translated column aliases. It wraps them as Src, filters with sAddStr and the
    ''' extension list, sorts, and copies the rows one by one into the DataTable columns built by
    ''' BuildColumns.
    ''' </summary>
    Private Sub FillTable(sAddStr As String, Optional ByVal sFltr As String = "")
        Dim sSQL As String
        Dim sJType As String = "OJDT"
        sSQL = ""

        Dim oConnection As SqlConnection = Nothing
        Dim oCommand As SqlCommand = Nothing
        Dim oReader As SqlDataReader = Nothing


        Try

            Dim sCompCode As String = "[" & oAppSBO.Company.DatabaseName & "].dbo."
            Dim sDocNum, sSortBy As String
            sDocNum = "Src.[" & oLng("docnum", "Document Number") & "]"
            sSortBy = ""
            ' Same sort rules as the HANA path, except that the keys are Src.[caption]
            ' expressions. For Date descending it gives Src.[Date] DESC, Src.[Document Number]
            ' DESC.
            If m_sSortBy = "" Then
                m_sSortBy = sDocNum
                m_sOrderBy = "ASC"
                sSortBy = m_sSortBy & " " & m_sOrderBy
            Else
                Select Case m_sSortBy
                    Case "נתיב", oLng("Path", "Path")
                        m_sSortBy = "Src.[" & oLng("Path", "Path") & "]"
                    Case "תאריך", oLng("Date", "Date")
                        m_sSortBy = "Src.[" & oLng("Date", "Date") & "]"
                    Case "תיאור", oLng("Description", "Description")
                        m_sSortBy = "Src.[" & oLng("Description", "Description") & "]"
                    Case "הערות", oLng("Remarks", "Remarks")
                        m_sSortBy = "Src.[" & oLng("Remarks", "Remarks") & "]"
                    Case "מספר"
                        m_sSortBy = sDocNum
                    Case Else
                        m_sSortBy = sDocNum
                End Select
                If m_sSortBy = sDocNum Then
                    sSortBy = m_sSortBy & " " & m_sOrderBy
                Else
                    sSortBy = m_sSortBy & " " & m_sOrderBy & "," & sDocNum & " " & m_sOrderBy
                End If
            End If


            Dim bPCH, bRPC, bJDT As Boolean
            Dim oChk As SAPbouiCOM.CheckBox
            oChk = oForm.Items.Item("ChPCH").Specific
            bPCH = oChk.Checked

            oChk = oForm.Items.Item("ChRPC").Specific
            bRPC = oChk.Checked

            oChk = oForm.Items.Item("ChJDT").Specific
            bJDT = oChk.Checked

            ' With no document type checked there is nothing to union, so the method stops before
            ' building any SQL.
            If Not bPCH And Not bRPC And Not bJDT Then
                oAppSBO.SetStatusBarMessage("Please select at least one type of document", BoMessageTime.bmt_Short, False)
                Exit Sub
            End If

            ' DISTINCT over the union removes identical rows. For invoices and credit memos the
            ' join to their line tables repeats a document once per line.
            sSQL = "SELECT DISTINCT * FROM ("

            Dim bFirst As Boolean = True

            If bJDT Then

                ' Journal entries match DocNumber to TransId, while invoices and memos match it to
                ' DocNum and take the project from their line rows.
                sSQL = sSQL & "SELECT syletor.[Path] as [" & oLng("Path", "Path") & "], ref.RefDate as [" & oLng("Date", "Date") & "], syletor.[Description] as [" & oLng("Description", "Description") & "], syletor.[Remarks] as [" & oLng("Remarks", "Remarks") & "] , ref.TransId as [" & oLng("docnum", "Document Number") & "] , N'" & oConfig("OJDT") & "' as [" & oLng("doctype", "Document Type") & "] , ref.project as [" & oLng("Project", "Project") & "]FROM " & m_sSyletorDB & "[" & m_sTableName & "]  as syletor INNER JOIN " & sCompCode & "JDT1 as ref ON syletor.DocNumber = ref.TransId WHERE DocTable = 'OJDT' "
                bFirst = False

            End If

            If bPCH Then
                If Not bFirst Then sSQL = sSQL & "UNION "

                sSQL = sSQL & "SELECT syletor.[Path] as [" & oLng("Path", "Path") & "], sap.DocDate as [" & oLng("Date", "Date") & "], syletor.[Description] as [" & oLng("Description", "Description") & "], syletor.[Remarks] as [" & oLng("Remarks", "Remarks") & "] , sap.DocNum as [" & oLng("docnum", "Document Number") & "] , N'" & oConfig("OPCH") & "' as [" & oLng("doctype", "Document Type") & "] , ref.project as [" & oLng("Project", "Project") & "] FROM " & m_sSyletorDB & "[" & m_sTableName & "]  as syletor INNER JOIN " & sCompCode & "OPCH as sap ON syletor.DocNumber = sap.DocNum INNER JOIN " & sCompCode & "PCH1 as ref ON sap.DocEntry = ref.DocEntry WHERE DocTable='OPCH' "
                bFirst = False


            End If
            If bRPC Then
                If Not bFirst Then sSQL = sSQL & "UNION "

                sSQL = sSQL & "SELECT syletor.[Path] as [" & oLng("Path", "Path") & "], sap.DocDate as [" & oLng("Date", "Date") & "], syletor.[Description] as [" & oLng("Description", "Description") & "], syletor.[Remarks] as [" & oLng("Remarks", "Remarks") & "] , sap.DocNum as [" & oLng("docnum", "Document Number") & "] , N'" & oConfig("ORPC") & "' as [" & oLng("doctype", "Document Type") & "] , ref.project as [" & oLng("Project", "Project") & "] FROM " & m_sSyletorDB & "[" & m_sTableName & "] as syletor INNER JOIN " & sCompCode & "ORPC as sap ON syletor.DocNumber = sap.DocNum INNER JOIN" & vbTab & sCompCode & "RPC1 as ref ON sap.DocEntry = ref.DocEntry WHERE DocTable='ORPC' "
                bFirst = False
            End If

            ' sAddStr is appended without a check for emptiness. BuildAddQueryString always
            ' returns the project condition on SQL Server, so the WHERE always has a condition.
            sSQL = sSQL & ") AS Src WHERE "

            sSQL = sSQL & sAddStr

            BuildColumns()
            oDataTable.Rows.Clear()

            Dim sWhere = ""
            If sFltr.Length > 0 Then
                ' Same extension splitting as the HANA path, matched against Src.[Path] without
                ' upper-casing.
                Dim fltrArr() As String = sFltr.Split(New String() {";", ",", ".", "*"}, StringSplitOptions.RemoveEmptyEntries)
                Dim fltr As String
                bFirst = True
                For Each fltr In fltrArr
                    If bFirst Then
                        sWhere = sWhere & " Src.[" & oLng("Path", "Path") & "] LIKE '%." & Replace(fltr, "'", "''") & "'"
                        bFirst = False
                    Else
                        sWhere = sWhere & " OR Src.[" & oLng("Path", "Path") & "] LIKE '%." & Replace(fltr, "'", "''") & "'"
                    End If

                Next
            End If
            If sWhere.Length > 0 Then sSQL = sSQL & " AND (" & sWhere & ")"
            sSQL = sSQL & " ORDER BY " & sSortBy

            Dim sTmp = "ProjectRepForm::FillTable Query : " & sSQL
            LogInfo(sTmp)

            ' The query runs on SAPConnectionString and reaches the scan table through the
            ' m_sSyletorDB prefix, for example "[Scans].dbo.[ScanDocs_Comp1]".
            oConnection = New SqlConnection(SAPConnectionString)
            oConnection.Open()

            sTmp = "Error in fast procedure - try to run slow procedure"
            LogInfo(sTmp)


            oCommand = New SqlCommand(sSQL, oConnection)

            oReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)

            If Not oReader Is Nothing Then
                sTmp = "r is not nothing"
                LogInfo(sTmp)

                If oReader.HasRows Then
                    Dim cnt As Long
                    cnt = 0
                    ' The form is frozen while rows are added so the grid is not redrawn row by
                    ' row. The Catch and Finally blocks unfreeze it if anything fails.
                    oForm.Freeze(True)

                    oDataTable.Rows.Clear()
                    While oReader.Read()

                        sTmp = "reader read"
                        LogInfo(sTmp)

                        sTmp = "cnt = " & cnt.ToString
                        LogInfo(sTmp)

                        oDataTable.Rows.Add()

                        sTmp = "Path"
                        LogInfo(sTmp)
                        ' Reader columns are read by translated alias and written to the fixed
                        ' UIDs from BuildColumns. cnt is the index of the row just added.
                        oDataTable.Columns.Item("Path").Cells.Item(cnt).Value = oReader(oLng("Path", "Path"))

                        sTmp = "docnum"
                        LogInfo(sTmp)
                        oDataTable.Columns.Item("DocNum").Cells.Item(cnt).Value = oReader(oLng("docnum", "docnum"))

                        sTmp = "description"
                        LogInfo(sTmp)
                        oDataTable.Columns.Item("Description").Cells.Item(cnt).Value = oReader(oLng("description", "description"))

                        sTmp = "date"
                        LogInfo(sTmp)
                        oDataTable.Columns.Item("Date").Cells.Item(cnt).Value = oReader(oLng("Date", "Date"))

                        sTmp = "remarks"
                        LogInfo(sTmp)
                        oDataTable.Columns.Item("Remarks").Cells.Item(cnt).Value = oReader(oLng("remarks", "remarks"))

                        sTmp = "doctype"
                        LogInfo(sTmp)
                        oDataTable.Columns.Item("DocType").Cells.Item(cnt).Value = oReader(oLng("doctype", "doctype"))

                        sTmp = "project"
                        LogInfo(sTmp)
                        oDataTable.Columns.Item("Project").Cells.Item(cnt).Value = oReader(oLng("project", "project"))

                        cnt = cnt + 1
                    End While
                End If

                oReader.Close()
            End If

            oForm.Freeze(False)
            oForm.Freeze(False)
            oConnection.Close()
            SqlConnection.ClearPool(oConnection)


        Catch ex As Exception
            oForm.Freeze(False)
            Dim log As String = "Error in sub ProjectRepForm::FillTable: " + ex.Message + vbCrLf + "SQL Query : " + sSQL
            LogInfo(log)
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, BoMessageTime.bmt_Short, True)
        Finally
            oForm.Freeze(False)
            Cleanup(oReader, oCommand, oConnection)
        End Try
    End Sub

	''' <summary>
	''' Empties oDataTable and rebuilds seven text columns in a fixed order (Path, Date,
	''' Description, Remarks, DocNum, DocType, Project), then binds it to the grid with translated
	''' titles. The index reads elsewhere (0 for path, 1 for date, 4 for number) depend on this
	''' order.
	''' </summary>
	Private Sub BuildColumns()

		On Error GoTo ERROR_HANDLER

		' Clear removes the previous columns as well as the rows, so the Columns.Add calls below
		' cannot collide with existing names.
		oDataTable.Clear()

		'Build oGird columns
		oDataTable.Columns.Add("Path", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oDataTable.Columns.Add("Date", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
		oDataTable.Columns.Add("Description", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oDataTable.Columns.Add("Remarks", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        oDataTable.Columns.Add("DocNum", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
		oDataTable.Columns.Add("DocType", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
		oDataTable.Columns.Add("Project", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)

		' The grid columns exist only after the DataTable is assigned. Their titles are looked up
		' by column UID with lower-case English fallbacks.
		oGrid.DataTable = oDataTable
		Dim col As SAPbouiCOM.GridColumn
		col = oGrid.Columns.Item("Path")
        col.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
		col.TitleObject.Caption = oLng(col.UniqueID, "Path")
		col.Visible = True


        col = oGrid.Columns.Item("Date")
        col.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        col.TitleObject.Caption = oLng(col.UniqueID, "Date")
        col.Visible = True


        col = oGrid.Columns.Item("Description")
        col.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        col.TitleObject.Caption = oLng(col.UniqueID, "description")
        col.Visible = True

        col = oGrid.Columns.Item("Remarks")
        col.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        col.TitleObject.Caption = oLng(col.UniqueID, "remarks")
        col.Visible = True

        col = oGrid.Columns.Item("DocNum")
        col.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        col.TitleObject.Caption = oLng(col.UniqueID, "docnum")
        col.Visible = True

        col = oGrid.Columns.Item("DocType")
        col.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        col.TitleObject.Caption = oLng(col.UniqueID, "doctype")
        col.Visible = True

        col = oGrid.Columns.Item("Project")
        col.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        col.TitleObject.Caption = oLng(col.UniqueID, "project")
        col.Visible = True

        Exit Sub

ERROR_HANDLER:

        ' Any failure while building columns is shown and logged; the grid is left in whatever
        ' state it reached.
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, BoMessageTime.bmt_Short, True)
        LogInfo("Error in sub RepForm::BuildColumns: " & Err.Description)

    End Sub

End Class
End Namespace
