' Adds an add-on popup menu with eight entries under an existing client menu, and dispatches
' clicks on them. The constructor builds the menu at once. The menu event handler routes each
' entry ID to a shared SBOHandler method. The test-queries entry first opens a LoginForm whose
' callback checks the entered password before opening the queries.
Option Explicit On

Imports System.Xml

Imports System.Data.DataTable
Imports System.IO

Namespace sydalin
Friend Class AddingMenuItems
    Private WithEvents oSBOApp As SAPbouiCOM.Application
    Private oSBOHandler As SBOHandler
    Private oScanDocs As ScanDocsTable
    Private oConfigTable As ConfigTable
    Private oLng As TransTable

    ''' <summary>
    ''' The translation table is taken from the SBOHandler, which must therefore be ready before
    ''' this object is constructed.
    ''' </summary>
    Public Sub New(ByRef oApp As SAPbouiCOM.Application, ByRef oSBO As SBOHandler, ByRef oDB As ScanDocsTable, ByRef oSet As ConfigTable)


        oScanDocs = oDB
        oSBOApp = oApp
        oSBOHandler = oSBO
        oLng = oSBOHandler.TransLang
        oConfigTable = oSet
        AddMenuItems()
    End Sub
    Private Sub AddMenuItems()

        Dim oMenus As SAPbouiCOM.Menus
        Dim oMenuItem As SAPbouiCOM.MenuItem
        Dim oMenuCreationParams As SAPbouiCOM.MenuCreationParams
        Dim strFIleName As String
        oMenus = oSBOApp.Menus
        oMenuCreationParams = oSBOApp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
        oMenuItem = oSBOApp.Menus.Item("43520")
        ' The menu Image property takes a file path, so the bitmap is written from the embedded
        ' resources to the startup folder the first time it is missing.
        strFIleName = Application.StartupPath & "\syletor.bmp"
        If Not File.Exists(strFIleName) Then My.Resources.syletor.Save(strFIleName)

        With oMenuCreationParams
            .Type = SAPbouiCOM.BoMenuType.mt_POPUP
            .UniqueID = "Syletor"
            .String = oLng(.UniqueID, "Syletor")
            .Enabled = True
            .Image = strFIleName
            ' The position is taken from the current submenu count; with 10 existing entries it is
            ' 12.
            .Position = oMenuItem.SubMenus.Count + 2
        End With

        oMenus = oMenuItem.SubMenus
        'If the menu already exists this code will fail
        If oMenus.Exists(oMenuCreationParams.UniqueID) Then
            KillObject(oMenuCreationParams)
            Exit Sub
        End If
        oMenuItem = oMenus.AddEx(oMenuCreationParams)
        ' From here on entries are added to the new popup's submenus rather than to menu "43520".
        oMenus = oMenuItem.SubMenus

        ' The same creation object is reused, so only Type, UniqueID and String change, and the
        ' other properties keep the values set for the popup.
        With oMenuCreationParams
            .Type = SAPbouiCOM.BoMenuType.mt_STRING
            .UniqueID = "ScanDocs"
            .String = oLng(.UniqueID, "Scanned Documents")
        End With
        oMenus.AddEx(oMenuCreationParams)
        With oMenuCreationParams
            .Type = SAPbouiCOM.BoMenuType.mt_STRING
            .UniqueID = "ConfTab"
            .String = oLng(.UniqueID, "Syletor Settings")
        End With
        oMenus.AddEx(oMenuCreationParams)
        With oMenuCreationParams
            .Type = SAPbouiCOM.BoMenuType.mt_STRING
            .UniqueID = "DocsRep"
            .String = oLng(.UniqueID, "Documents Report")
        End With
        oMenus.AddEx(oMenuCreationParams)
        With oMenuCreationParams
            .Type = SAPbouiCOM.BoMenuType.mt_STRING
            .UniqueID = "ClientRep"
            .String = oLng(.UniqueID, "User Documents Report")
        End With
        oMenus.AddEx(oMenuCreationParams)
        With oMenuCreationParams
            .Type = SAPbouiCOM.BoMenuType.mt_STRING
            .UniqueID = "ProjectRep"
            .String = oLng(.UniqueID, "Project Documents Report")
        End With
        oMenus.AddEx(oMenuCreationParams)
        With oMenuCreationParams
            .Type = SAPbouiCOM.BoMenuType.mt_STRING
            .UniqueID = "SignsRep"
            .String = oLng(.UniqueID, "Signs Report")
        End With
        oMenus.AddEx(oMenuCreationParams)
        With oMenuCreationParams
            .Type = SAPbouiCOM.BoMenuType.mt_STRING
            .UniqueID = "DocCol"
            .String = oLng(.UniqueID, "Customer documents collection")
        End With
        oMenus.AddEx(oMenuCreationParams)
        With oMenuCreationParams
            .Type = SAPbouiCOM.BoMenuType.mt_STRING
            .UniqueID = "TestQuery"
            .String = oLng(.UniqueID, "Test Queries")
        End With

        oMenus.AddEx(oMenuCreationParams)
    End Sub
    ''' <summary>
    ''' Called by LoginForm with the entered text; a match opens the test queries, and anything else
    ''' shows an error message.
    ''' </summary>
    Private Sub CompletePass(ByVal szPass As String)
        If szPass = "0267" Then
            SBOHandler.ClickTestQuery()
        Else
            oSBOApp.MessageBox("The password is wrong", 1, "Ok", "", "")
        End If

    End Sub
    ''' <summary>
    ''' Only after-action events are handled; any exception from the opened screens is reported in a
    ''' message box instead of propagating.
    ''' </summary>
    Private Sub SBO_Application_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles oSBOApp.MenuEvent

        If pVal.BeforeAction = True Then Exit Sub
        Try
            If pVal.MenuUID = "ScanDocs" Then
                SBOHandler.ClickDocs()
            ElseIf pVal.MenuUID = "ConfTab" Then
                SBOHandler.ClickSettings()
                Exit Sub
            ElseIf pVal.MenuUID = "DocsRep" Then
                SBOHandler.ClickReport()
            ElseIf pVal.MenuUID = "ClientRep" Then
                SBOHandler.ClickClientReport()
            ElseIf pVal.MenuUID = "ProjectRep" Then
                SBOHandler.ClickProjectReport()
            ElseIf pVal.MenuUID = "PrintDoc" Then
                SBOHandler.ClickPrintDoc()
            ElseIf pVal.MenuUID = "TestQuery" Then

                ' The login dialog starts with an empty string and reports back through
                ' CompletePass, so the test queries open only after a correct password.
                Dim srt As String = ""
                Dim oLog As LoginForm
                oLog = New LoginForm(oSBOApp, oLng)

                oLog.DoModal(New LoginForm.CompletePassDelegate(AddressOf CompletePass), srt)
            ElseIf pVal.MenuUID = "SignsRep" Then
                SBOHandler.ClickSignsReport()
            ElseIf pVal.MenuUID = "DocCol" Then
                SBOHandler.ClickDocCol()
            ElseIf pVal.MenuUID = "11009" Then


                Dim oForm As SAPbouiCOM.Form
                Dim oDbsource As SAPbouiCOM.DBDataSource
                ' GetForm takes a form type and an instance count, here the first open form of
                ' type 385, and its first DB data source is read.
                oForm = oSBOApp.Forms.GetForm("385", 1)
                oDbsource = oForm.DataSources.DBDataSources.Item(0)


            End If

        Catch ex As Exception
            oSBOApp.MessageBox("Open Scanned Documents: " + ex.Message, 1, "Ok", "", "")
        End Try
    End Sub

    Private Sub SBO_Application_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes) Handles oSBOApp.AppEvent

    End Sub
End Class
End Namespace
