' Copies scanned-document rows from a source SAP Business One document onto a related one, and
' opens the add-on's forms and tables. CopyDraftScans and CopyDeliveryScans resolve document keys
' through the SAP connection string and write rows into the per-company ScanDocs table under the
' target document's number. ClickDraft and ClickLinks read the document number from a form text
' box, run the matching copy, and then refresh the indicator button of the active form when
' bAllowCheckExist is set. The form openers build each form once into a shared field and call Show
' on it later. Resize and RefreshMenu place items and add or remove menu entries from form mode
' and configuration.
Imports System.IO
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Imports System.Data.SqlClient
Imports System.Data


Namespace sydalin
Partial Public Class SBOHandler

#Region "Declarations"

#Region "Forms Objects"
  
#End Region

#End Region


    Private Shared Sub CopyDraftScans(ByVal sDocNum As String, ByVal sTypeEx As String)

        Try

            Dim sSQL As String = ""
            ' Scan rows live in a per-company table, ScanDocs_ plus the company database name,
            ' inside the database named by GetSyletorDBName.
            Dim SScanDocTable As String = "[" & GetSyletorDBName() & "].dbo.ScanDocs_" + App.Company.DatabaseName

            Using oCon As New SqlConnection(sSAPConStr & ";MultipleActiveResultSets=True")
            oCon.Open()
            Dim sDocTable As String = ""

            ' sTypeEx is a String compared with numbers, so VB converts it. Any type other than
            ' 143, 141 or 179 leaves sDocTable empty, so the SQL has no table name and the error
            ' ends in the Catch block.
            If sTypeEx = 143 Then
                sDocTable = "OPDN"
            ElseIf sTypeEx = 141 Then
                sDocTable = "OPCH"
            ElseIf sTypeEx = 179 Then
                sDocTable = "ORIN"
            End If


            ' Table names are concatenated because SQL parameters cannot name tables, and only the
            ' document number is a parameter. Example: DocNum 500 on form 143 copies the ODRF rows
            ' keyed by that OPDN document's draftKey into new rows with DocNumber 500 and DocTable
            ' OPDN.
            sSQL = "INSERT INTO " + SScanDocTable & _
" ([DocNumber],[DocTable],[Remarks],[Description],[Path],[Date],[Time],[UserName],[Type],[Manual],[Signs]) " & _
"(SELECT @DocNum , N'" & sDocTable & "' , [Remarks],[Description],[Path],[Date],[Time],[UserName],[Type],[Manual],[Signs] " & _
"FROM " & SScanDocTable & " WHERE [DocNumber] = (select draftKey from " & sDocTable & " where DocNum = @DocNum) AND [DocTable] = N'ODRF')"


            Globals.LogInfo("SBOHandler::CopyDraftScans Query: " & sSQL)

            Dim oCmd As New SqlCommand(sSQL, oCon)
            oCmd.Parameters.AddWithValue("@DocNum", sDocNum)
            ' ExecuteReader runs the INSERT, and the reader is closed at once because the
            ' statement returns no rows. ClearPool then drops the pooled connections for this
            ' connection string.
            Dim oRead As SqlDataReader = oCmd.ExecuteReader()
            oRead.Close()
            SqlConnection.ClearPool(oCon)
            End Using
        Catch ex As Exception
            App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Globals.LogInfo("Error in sub SBOHandler::CopyDraftScans : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Takes one of two paths. For form type 133 it copies no scans: it follows the OINV invoice's
    ''' lines to their base documents and records the links through InsertBaseDocs, then returns.
    ''' Any other type is treated as an OPCH purchase invoice, and the scan rows of each OPDN
    ''' receipt its PCH1 lines are based on are copied onto the invoice.
    ''' </summary>
    Private Shared Sub CopyDeliveryScans(ByVal sDocNum As String, ByVal sTypeEx As String)

        Dim sBaseColumn, sScanDocsTable, sSQL, sDocTable, sRefTable, sBaseTable As String

        Try


            sSQL = ""
            sRefTable = ""
            sDocTable = ""
            sBaseTable = ""

            sBaseColumn = ".BaseEntry"
            ' sBaseColumn only chooses which base column the purchase query selects. The join in that query
            ' always uses BaseEntry.
            If (oConfigTable.BaseEntry = "Y") Then
            Else
                sBaseColumn = ".BaseRef"
            End If

            ' Unlike CopyDraftScans, this name has no database prefix, so it resolves in the
            ' database that sConStr opens.
            sScanDocsTable = "ScanDocs_" & App.Company.DatabaseName

            ' MultipleActiveResultSets lets the nested readers below run on oCon while oRead1 or
            ' oRead4 is still open.
            Using oCon As New SqlConnection(sSAPConStr & ";MultipleActiveResultSets=True")
            oCon.Open()

            If sTypeEx = "133" Then
                sDocTable = "OINV" 'DocTable
                sRefTable = "INV1" 'Ref Table
                sBaseTable = "ODLN" 'BaseTable

                ' Turns the invoice number into its DocEntry. If several rows match, the last one
                ' read wins, and if none match, sDocEntry stays empty.
                sSQL = "SELECT DocEntry FROM OINV WHERE DocNum = @DocNum"

                Globals.LogInfo("SBOHandler::CopyDeliveryScans Search for DocEntry in OINV by DocNum Query: " & sSQL)

                Dim oCmd As New SqlCommand(sSQL, oCon)
                oCmd.Parameters.AddWithValue("@DocNum", sDocNum)
                Dim oRead As SqlDataReader = oCmd.ExecuteReader()
                Dim sBaseType As Short
                Dim sBaseEntry As String = ""
                Dim sOrderEntry As String = ""
                Dim sDocEntry As String = ""
                Dim sBaseEntry1 As String = ""

                While oRead.Read()
                    sDocEntry = oRead("DocEntry").ToString()
                End While
                oRead.Close()

                ' DISTINCT yields one row per BaseType and BaseEntry pair, so a base document
                ' shared by many invoice lines is linked once.
                sSQL = "SELECT DISTINCT  BaseType,BaseEntry FROM INV1 WHERE DocEntry = @DocEntry"

                Globals.LogInfo("SBOHandler::CopyDeliveryScans Search for BaseType,BaseEntry in INV1 by DocEntry : " & sSQL)

                Dim oCmd1 As New SqlCommand(sSQL, oCon)
                oCmd1.Parameters.AddWithValue("@DocEntry", sDocEntry)
                Dim oRead1 As SqlDataReader = oCmd1.ExecuteReader()
                While oRead1.Read()

                    sBaseType = Short.Parse(oRead1("BaseType").ToString)
                    sBaseEntry1 = oRead1("BaseEntry").ToString()

                    ' Base type 15 is looked up in ODLN and linked by its DocNum. That delivery's
                    ' DLN1 lines are then followed to their ORDR orders, and each order is linked
                    ' too.
                    If sBaseType = 15 Then

                        sSQL = "SELECT DocNum From ODLN WHERE DocEntry = @DocEntry"

                        Globals.LogInfo("SBOHandler::CopyDeliveryScans Search for DocNum in ODLN by DocEntry : " & sSQL)

                        Dim oCmd3 As New SqlCommand(sSQL, oCon)
                        oCmd3.Parameters.AddWithValue("@DocEntry", sBaseEntry1)
                        Dim oRead3 As SqlDataReader = oCmd3.ExecuteReader()
                        While oRead3.Read()
                            sBaseEntry = oRead3("DocNum").ToString()
                        End While
                        oRead3.Close()

                        InsertBaseDocs(sDocNum, "ODLN", sBaseEntry)

                        sSQL = "SELECT DISTINCT BaseEntry FROM DLN1 WHERE DocEntry = @DocEntry"

                        Globals.LogInfo("SBOHandler::CopyDeliveryScans  Search for BaseEntry in DLN1 by DocEntry : " & sSQL)

                        Dim oCmd4 As New SqlCommand(sSQL, oCon)
                        oCmd4.Parameters.AddWithValue("@DocEntry", sBaseEntry1)
                        Dim oRead4 As SqlDataReader = oCmd4.ExecuteReader()
                        While oRead4.Read()
                            ' sOrderEntry first holds the order's DocEntry and is then overwritten
                            ' with its DocNum. Example: base entry 42 with DocNum 1042 links ORDR
                            ' 1042.
                            sOrderEntry = oRead4("BaseEntry").ToString()

                            sSQL = "SELECT DocNum From ORDR WHERE DocEntry = @DocEntry"

                            Globals.LogInfo("SBOHandler::CopyDeliveryScans Search for DocNum in ORDR by DocEntry : " & sSQL)

                            Dim oCmd5 As New SqlCommand(sSQL, oCon)
                            oCmd5.Parameters.AddWithValue("@DocEntry", sOrderEntry)
                            Dim oRead5 As SqlDataReader = oCmd5.ExecuteReader()
                            While oRead5.Read()
                                sOrderEntry = oRead5("DocNum").ToString()
                            End While
                            oRead5.Close()
                            InsertBaseDocs(sDocNum, "ORDR", sOrderEntry)
                        End While
                        oRead4.Close()
                        SqlConnection.ClearPool(oCon)
                    Else
                        ' Any other base type is looked up in ORDR. sBaseEntry is cleared first,
                        ' so a link is added only when the order is found.
                        sSQL = "SELECT DocNum From ORDR WHERE DocEntry = @DocEntry"
                        Globals.LogInfo("SBOHandler::CopyDeliveryScans Search for DocNum in ORDR by DocEntry : " & sSQL)
                        Dim oCmd6 As New SqlCommand(sSQL, oCon)
                        oCmd6.Parameters.AddWithValue("@DocEntry", sBaseEntry1)
                        sBaseEntry = ""
                        Dim oRead6 As SqlDataReader = oCmd6.ExecuteReader()
                        While oRead6.Read()
                            sBaseEntry = oRead6("DocNum").ToString()
                        End While
                        oRead6.Close()
                        If sBaseEntry <> "" Then InsertBaseDocs(sDocNum, "ORDR", sBaseEntry)
                    End If
                End While

                oRead1.Close()

                ' Return inside Using disposes oCon, and the purchase path below is skipped for
                ' sales invoices.
                Return
            End If

            sDocTable = "OPCH"
            sRefTable = "PCH1"
            sBaseTable = "OPDN"


            ' Joins the PCH1 lines of the OPCH document with DocNum @DocNum to OPDN through
            ' PCH1.BaseEntry. Only column 0, the receipt's DocNum, is read below. With BaseEntry
            ' selected, the join makes that column equal the receipt's DocEntry, so DISTINCT gives
            ' one row per receipt.
            sSQL = "SELECT DISTINCT " & sBaseTable & ".DocNum , " & sRefTable & sBaseColumn & ", " & sDocTable & _
                   ".DocEntry, " & sRefTable & ".DocEntry   " & _
                   "FROM " & sRefTable & "," & sDocTable & "," & sBaseTable & _
                   " WHERE " & sDocTable & ".DocNum= @DocNum AND " & _
                   sDocTable & ".DocEntry=" & sRefTable & ".DocEntry AND " & _
                   sBaseTable & ".DocEntry = " & sRefTable & ".BaseEntry"


            Globals.LogInfo("SBOHandler::CopyDeliveryScans Search for DocNum in Documents Table by DocEntry : " & sSQL)

            Dim oCmd10 As New SqlCommand(sSQL, oCon)
            oCmd10.Parameters.AddWithValue("@DocNum", CStr(sDocNum))
            ' CloseConnection closes oCon as soon as oRead10 is closed.
            Dim oRead10 As SqlDataReader = oCmd10.ExecuteReader(CommandBehavior.CloseConnection)

            Dim nmanual As Long = 0
            Dim oconDoc As SqlConnection
            Dim oCmdDoc As SqlCommand
            Dim sSQLDoc As String
            Dim oReadDoc As SqlDataReader

            Dim oConInsert As SqlConnection
            Dim oCmdInsert As SqlCommand
            Dim sSQLInsert As String
            Dim oReadInsert As SqlDataReader

            Dim iTime As Short
            Dim dDate As Date
            Dim susername As String

            While oRead10.Read()

                ' Each receipt gets its own connection on sConStr to read its scan rows, and each
                ' row gets another one for its insert. That keeps the open reader and the insert
                ' apart, and CloseConnection on their readers closes them.
                oconDoc = New SqlConnection(sConStr)
                oconDoc.Open()

                ' The value carries no wildcards, so LIKE matches rows whose DocNumber equals the
                ' receipt's DocNum and whose DocTable is OPDN.
                sSQLDoc = "SELECT * FROM [" + sScanDocsTable + "] WHERE DocNumber LIKE @DocNumber and DocTable LIKE N'" & sBaseTable & "'"
                oCmdDoc = New SqlCommand(sSQLDoc, oconDoc)
                oCmdDoc.Parameters.AddWithValue("@DocNumber", oRead10(0).ToString)

                Globals.LogInfo("SBOHandler::CopyDeliveryScans Search for Documents in Documents Table by DocNumber and DocTable : " & sSQLDoc)

                oReadDoc = oCmdDoc.ExecuteReader(CommandBehavior.CloseConnection)
                While oReadDoc.Read()

                    oConInsert = New SqlConnection(sConStr)
                    oConInsert.Open()

                    ' Short.Parse accepts only -32768 to 32767. An empty or larger stored Time
                    ' throws, and the Catch block then stops all remaining copies.
                    iTime = Short.Parse(oReadDoc("Time").ToString)
                    dDate = oReadDoc("Date")
                    susername = oReadDoc("UserName").ToString

                    ' Keeps path, remarks, description, date, time, user, type and signs but
                    ' re-keys the row to the invoice number and OPCH. Manual is not written here,
                    ' unlike in CopyDraftScans. Date is sent as a yyyy-MM-dd string and Time as
                    ' text.
                    sSQLInsert = "INSERT INTO [" + sScanDocsTable + "] (DocNumber,DocTable,Path,Remarks,Description,Date,Time,UserName,Type, Signs) VALUES ( " & _
                                 "@DocNumber, @DocTable, @Path, @Remarks, @Description, @Date, @Time, @UserName, @Type, @Signs)"

                    oCmdInsert = New SqlCommand(sSQLInsert, oConInsert)
                    oCmdInsert.Parameters.AddWithValue("@DocNumber", sDocNum)
                    oCmdInsert.Parameters.AddWithValue("@DocTable", sDocTable)
                    oCmdInsert.Parameters.AddWithValue("@Path", oReadDoc("Path").ToString)
                    oCmdInsert.Parameters.AddWithValue("@Remarks", oReadDoc("Remarks").ToString)
                    oCmdInsert.Parameters.AddWithValue("@Description", oReadDoc("Description").ToString)
                    oCmdInsert.Parameters.AddWithValue("@Date", dDate.ToString("yyyy-MM-dd"))
                    oCmdInsert.Parameters.AddWithValue("@Time", CStr(iTime))
                    oCmdInsert.Parameters.AddWithValue("@UserName", susername)
                    oCmdInsert.Parameters.AddWithValue("@Type", oReadDoc("Type").ToString)
                    oCmdInsert.Parameters.AddWithValue("@Signs", oReadDoc("Signs").ToString)

                    Globals.LogInfo("SBOHandler::CopyDeliveryScans Insert new Document : " & sSQLInsert)

                    oReadInsert = oCmdInsert.ExecuteReader(CommandBehavior.CloseConnection)
                    oReadInsert.Close()


                    SqlConnection.ClearPool(oConInsert)
                End While
                oReadDoc.Close()
                SqlConnection.ClearPool(oconDoc)
            End While
            oRead10.Close()

            SqlConnection.ClearPool(oCon)
            End Using


        Catch ex As Exception
            App.SetStatusBarMessage("Error : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Globals.LogInfo("Error in sub SBOHandler::CopyDeliveryScans : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the document number from the text box that oConfig maps to the fixed document-type
    ''' key, and copies delivery scans using the form's TypeEx. The indicator refresh targets
    ''' App.Forms.ActiveForm, which need not be oForm, and is skipped when no form is active.
    ''' </summary>
    Private Shared Sub ClickLinks(ByRef oForm As SAPbouiCOM.Form)
        Try
            Dim oItem As SAPbouiCOM.Item
            Dim oTXT As SAPbouiCOM.EditText
            oItem = oForm.Items.Item(oConfig.DocTypeToTextBoxId("חשבוניות מס"))
            oTXT = oItem.Specific
            Dim sDocNum As String
            sDocNum = oTXT.Value
            CopyDeliveryScans(sDocNum, oForm.TypeEx)

            If Not bAllowCheckExist Then Exit Sub

            Dim oActiveForm As SAPbouiCOM.Form
            oActiveForm = App.Forms.ActiveForm
            If (oActiveForm Is Nothing) Then Exit Sub

            CheckIndicatorButtonStatus(oActiveForm, False)

        Catch ex As Exception
            App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Globals.LogInfo("Error in sub SBOHandler::ClickLinks : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as ClickLinks, but the text box is chosen by the form type and the draft copy runs
    ''' instead.
    ''' </summary>
    Private Shared Sub ClickDraft(ByRef oForm As SAPbouiCOM.Form)
        Try
            Dim oItem As SAPbouiCOM.Item
            Dim oTXT As SAPbouiCOM.EditText
            oItem = oForm.Items.Item(oConfig.FormTypeToTextBoxId(oForm.TypeEx))
            oTXT = oItem.Specific
            Dim sDocNum As String
            sDocNum = oTXT.Value
            CopyDraftScans(sDocNum, oForm.TypeEx)

            If Not bAllowCheckExist Then Exit Sub

            Dim oActiveForm As SAPbouiCOM.Form
            oActiveForm = App.Forms.ActiveForm
            If (oActiveForm Is Nothing) Then Exit Sub

            CheckIndicatorButtonStatus(oActiveForm, False)
        Catch ex As Exception
            App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Globals.LogInfo("Error in sub SBOHandler::ClickLinks : " & ex.Message)
        End Try
    End Sub

#Region "Form Opening Functions"

    ''' <summary>
    ''' The first call only constructs the form and keeps it in pForm, and later calls show the kept
    ''' instance. DocsForm.Show takes an argument, unlike the other forms' Show.
    ''' </summary>
    Public Shared Sub ClickDocs()
        If pForm Is Nothing Then
            pForm = New DocsForm(App, Nothing, oConfig, Handler, sConStr, sSAPConStr, GetSyletorDBName(), bSQL)
        Else
            pForm.Show(Nothing)
        End If
    End Sub


    Public Shared Sub ClickSettings()

        If pConfigForm Is Nothing Then
            ' ConfigForm takes bSQL before the database name, the reverse of the other forms'
            ' constructors.
            pConfigForm = New ConfigForm(App, Nothing, oConfig, Handler, sConStr, sSAPConStr, bSQL, GetSyletorDBName())
        Else
            pConfigForm.Show()
        End If
    End Sub

    Public Shared Sub ClickReport()

        If pRepForm Is Nothing Then
            pRepForm = New RepForm(App, Nothing, oConfig, Handler, sConStr, sSAPConStr, GetSyletorDBName(), bSQL)
        Else
            pRepForm.Show()
        End If
    End Sub

    Public Shared Sub ClickSignsReport()

        If pSignsRepForm Is Nothing Then
            pSignsRepForm = New SignsRepForm(App, Nothing, oConfig, Handler, sConStr, sSAPConStr, GetSyletorDBName(), bSQL)
        Else
            pSignsRepForm.Show()
        End If
    End Sub


    Public Shared Sub ClickDocCol()

        If pDocColForm Is Nothing Then
            pDocColForm = New DocColForm(App, Nothing, oConfig, Handler, sConStr, sSAPConStr, GetSyletorDBName(), bSQL)
        Else
            pDocColForm.Show()
        End If
    End Sub

    Public Shared Sub ClickProjectReport()

        If pProjectRepForm Is Nothing Then
            pProjectRepForm = New ProjectRepForm(App, Nothing, oConfig, Handler, sConStr, sSAPConStr, GetSyletorDBName(), bSQL)
        Else
            pProjectRepForm.Show()
        End If
    End Sub

    Public Shared Sub ClickClientReport()

        If pClientRepForm Is Nothing Then
            pClientRepForm = New ClientRepForm(App, Nothing, oConfig, Handler, sConStr, sSAPConStr, GetSyletorDBName(), bSQL)
        Else
            pClientRepForm.Show()
        End If
    End Sub

    Public Shared Sub ClickPrintDoc()

        If pPrintDocForm Is Nothing Then
            ' PrintDocForm gets no bSQL, and TestQueryForm below gets m_b64 instead of the
            ' connection strings.
            pPrintDocForm = New PrintDocForm(App, Nothing, oConfig, Handler, sConStr, sSAPConStr, GetSyletorDBName())
        Else
            pPrintDocForm.Show()
        End If
    End Sub

    Public Shared Sub ClickTestQuery()
        If pTestQueryForm Is Nothing Then
            pTestQueryForm = New TestQueryForm(App, Nothing, oConfig, Handler, GetSyletorDBName(), m_b64)
        Else
            pTestQueryForm.Show()
        End If

    End Sub

#End Region

#Region "Database Tables Functions"

    ''' <summary>
    ''' Deletes the three tables in reverse of CreateTable's order. No Try wraps it, so errors reach
    ''' the caller.
    ''' </summary>
    Public Shared Sub RemoveTable()
        oScanDocs.DeleteTable()
        oConfigTable.DeleteTable()
        oLng.DeleteTable()
    End Sub

    Public Shared Sub CreateTable()
        ' The first failure stops the rest, so if oConfigTable fails, oScanDocs is not created.
        Try
            oLng.CreateTable(bSQL, GetSyletorDBName())
            oConfigTable.CreateTable(bSQL, GetSyletorDBName())
            oScanDocs.CreateTable(bSQL, GetSyletorDBName())
        Catch ex As Exception
            App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Globals.LogInfo("Error in sub SBOHandler::CreateTable : " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Other Functions"

    ' This Function Resizes A item to a specific height and width and locates it on the right place
    Private Shared Sub Resize(ByVal sRelateTo As String, ByVal oItem As SAPbouiCOM.Item, ByVal oForm As SAPbouiCOM.Form, Optional ByVal nWidth As Integer = 60, Optional ByVal nDist As Integer = 5)
        Try
            ' Width is set before any placement, so every path below keeps nWidth, even when it
            ' exits early.
            If (oItem Is Nothing) Then Exit Sub

            oItem.Width = nWidth

            Dim nSpace As Integer
            ' The row from Form2Data supplies Name and RelateTo. If it is Nothing, the lookups
            ' below throw and the Catch block reports it.
            Dim oDR As Data.DataRow = Form2Data(oForm)

            Dim oRelateItem As SAPbouiCOM.Item = GetFormItem(sRelateTo, oForm)
            If (oRelateItem Is Nothing) Then sRelateTo = ""

            ' With no related item, the item takes the top and height of the document type's
            ' button. It goes at left 10 when App.Language is 1, otherwise against the right edge.
            ' Example: form width 600 and nWidth 60 give left 520.
            If sRelateTo = "" Then

                Dim oButton As SAPbouiCOM.Item = GetFormItem(oConfig.DocTypeToButtonId(oDR("Name")), oForm)

                If (oButton Is Nothing) Then Exit Sub
                oItem.Top = oButton.Top

                If (App.Language = 1) Then
                    oItem.Left = 10
                Else
                    oItem.Left = oForm.Width - 20 - nWidth
                End If
                oItem.Height = oButton.Height
            Else
                nSpace = nDist

                ' On forms 804 and 1250000940, when the configured RelateTo matches, the item is
                ' stacked above the related item and keeps its own height. Example: top 100,
                ' height 15 and nDist 5 give top 80. Form 1250000940 uses a fixed left of 146.
                If oForm.TypeEx = "804" And oDR("RelateTo") = sRelateTo Then
                    oItem.Left = oRelateItem.Left
                    oItem.Top = oRelateItem.Top - nDist - oRelateItem.Height
                    Exit Sub

                ElseIf oForm.TypeEx = "1250000940" And oDR("RelateTo") = sRelateTo Then
                    oItem.Left = 146
                    oItem.Top = oRelateItem.Top - nDist - oRelateItem.Height
                    Exit Sub

                End If
                ' Otherwise the item is placed beside the related item, to its right when
                ' App.Language is 1 and to its left otherwise. Example: left 200, width 80 and
                ' space 5 give 285, or 200 - 60 - 5 = 135.
                If App.Language = 1 Then
                    oItem.Left = oRelateItem.Left + oRelateItem.Width + nSpace
                Else
                    oItem.Left = oRelateItem.Left - oItem.Width - nSpace
                End If
                oItem.Top = oRelateItem.Top
                oItem.Height = oRelateItem.Height
            End If
        Catch ex As Exception
            App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Globals.LogInfo("Error in sub SBOHandler::Resize : " & ex.Message)
        End Try
    End Sub

    ' This Function Handles The Documents Forms open according to the DocTypes As they defined in the Database tables
    Private Shared Sub RefreshMenu(ByVal Form As SAPbouiCOM.Form)
        Try
            If (Form Is Nothing) Then Exit Sub

            Dim oDR As Data.DataRow = Form2Data(Form)
            If oDR Is Nothing Then Exit Sub

            Dim bRefreshMenu As Boolean
            ' A hidden form in find or OK mode gets the menu without any button check. A visible
            ' form must have its configured button, or the method leaves without adding or
            ' deleting anything.
            If ((Form.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Or _
                Form.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE) _
                And Form.Visible = False) Then
                bRefreshMenu = True
            Else
                Dim oItem As SAPbouiCOM.Item = GetFormItem(oConfig.FormToButtonID(Form.TypeEx), Form)

                If (oItem Is Nothing) Then Exit Sub

                Dim nShowMenu As Integer 'the menu should not appear when the form is in various modes

                Select Case Form.Mode
                    Case SAPbouiCOM.BoFormMode.fm_ADD_MODE, SAPbouiCOM.BoFormMode.fm_FIND_MODE
                        nShowMenu = 0

                    Case Else
                        nShowMenu = 1

                End Select

                ' nShowMenu 0 converts to False and 1 to True. Add and find modes remove the menu
                ' items, and all other modes add them.
                bRefreshMenu = (nShowMenu)
            End If

            ' HideMenu "Y" sends every case to DeleteMenuItemsFromForm, whatever the mode.
            If (bRefreshMenu And Not (oConfigTable.HideMenu = "Y")) Then
                AddMenuItemsToForm(Form)
            Else
                DeleteMenuItemsFromForm(Form)
            End If

        Catch ex As Exception
            App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Globals.LogInfo("Error in sub SBOHandler::RefreshMenu : " & ex.Message)
        End Try
    End Sub

    ' This Function Handles The Documents Forms open according to the DocTypes As they defined in the Database tables
    Private Shared Sub ReloadButtons(ByVal Form As SAPbouiCOM.Form)
        ' Fetches the scan, send and docs items by configured keys and the stop and indicator
        ' items by fixed ids. It leaves early when the scan, stop, docs or indicator item is
        ' missing, and the send item is not checked.
        Dim oScanButton As SAPbouiCOM.Item
        Dim oStopButton As SAPbouiCOM.Item
        Dim oSendButton As SAPbouiCOM.Item
        Dim oDocsButton As SAPbouiCOM.Item
        Dim oIndicationButton As SAPbouiCOM.Item

        oScanButton = GetFormItem(oConfig.ScanButtonKey, Form)
        oStopButton = GetFormItem("stop_btn", Form)
        oSendButton = GetFormItem(oConfig.SendButtonKey, Form)
        oDocsButton = GetFormItem(oConfig.DocsButtonKey, Form)
        oIndicationButton = GetFormItem("ind_btn", Form)

        If oScanButton Is Nothing Then Exit Sub
        If oStopButton Is Nothing Then Exit Sub
        If oDocsButton Is Nothing Then Exit Sub
        If oIndicationButton Is Nothing Then Exit Sub
    End Sub

#End Region

End Class
End Namespace
