' Hands a document key to an external scanning step and manages the scanned attachments of SAP
' Business One documents. ClickScan works out which document the open form shows and builds a key
' from the INI company code, the row's prefix letter and that document number. It writes a
' configured XML template holding the key into two files: the tracer pair when scanning, or the
' response pair otherwise. When a description or original-number prompt is enabled, the write
' moves to CompleteAddInfo, which the modal AddInfoForm calls back with the typed text. StopScan
' removes the local tracer file, ClickDocs reuses one shared DocsForm, and InsertBaseDocs copies a
' base document's rows in the per-company ScanDocs table onto a new document, through SqlClient or
' ODBC depending on bSQL.
Imports sydalin.Globals
Imports sydalin.SyletorClass
Imports sydalin.Model
Imports sydalin.MsgBox
Imports sydalin.AddInfoForm
Imports System.Data.SqlClient
Imports System.IO
Imports System.Data.Odbc
Imports sydalin.Controller
Imports sydalin.Threading
Imports System.Windows.Forms.Application


Namespace sydalin
Partial Public Class SBOHandler


#Region "Variables"

#End Region


#Region "ClickScan"

    ''' <summary>
    ''' rowDoc must supply PrefixLetter and FormType, and also IdItem unless the form is 385, 229 or
    ''' a draft. When bScan is True the tracer files are the targets; when it is False the response
    ''' files are. Any exception goes to the status bar and the log. A file written before the
    ''' failure stays on disk.
    ''' </summary>
    Private Shared Sub ClickScan(ByVal oForm As SAPbouiCOM.Form, ByVal rowDoc As DataRow, Optional ByVal bScan As Boolean = True)

        Dim oItem As SAPbouiCOM.Item
        Dim sPrefix, sCompanyCode As String
        Dim oXmlTracerPath, oXmlTracerPathLoc, oXmlresponsePath, oXmlresponsePathLoc As Object

        Try

            ' Find mode has no loaded document to key, so the user is told in Hebrew to pick one
            ' and nothing is written.
            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                MsgBox.Show("נא לבחור תעודה")
                Exit Sub
            End If

            Dim bIsDraft As Boolean = IsDraft(oForm)

            Dim bIsResponseBlank As Boolean
            Dim bIsTracerBlank As Boolean
            Dim bIsResponseBlankLoc As Boolean
            Dim bIsTracerBlankLoc As Boolean
            Dim docNum As String = ""
            Dim sINIPath As String
            Dim sDBName As String

            sINIPath = System.Windows.Forms.Application.StartupPath & "\smadardb.ini"
            sDBName = App.Company.DatabaseName

            ' Form 385 takes the id of its number field from the INI section named after the
            ' company database. When that value is empty, "18" is used and also written back, so
            ' later calls read the same id.
            If oForm.TypeEx = "385" Then
                Dim sBankfield As String = INIRead(sINIPath, sDBName, "Bankfield", "")

                If sBankfield = "" Then
                    INIWrite(sINIPath, sDBName, "Bankfield", "18")
                    sBankfield = "18"
                End If

                oItem = GetFormItem(sBankfield, oForm)
                If oItem Is Nothing Then
                    Exit Sub
                End If
                docNum = CType(oItem.Specific, SAPbouiCOM.EditText).Value

            ElseIf oForm.TypeEx = "229" Then
                oItem = oForm.Items.Item("8")
                Dim oMatrix As SAPbouiCOM.Matrix = CType(oItem.Specific, SAPbouiCOM.Matrix)

                ' Matrix rows here run from 1. The loop does not stop at a match, so with several
                ' selected rows the last one's column-1 value wins. With no row selected, docNum
                ' stays "" and the key ends at the prefix.
                For i As Integer = 1 To oMatrix.Columns.Item(1).Cells.Count Step 1
                    If oMatrix.IsRowSelected(i) Then
                        docNum = oMatrix.Columns.Item(1).Cells.Item(i).Specific.Value
                    End If
                Next

            Else
                ' A draft is keyed by the DocEntry of the form's first DB data source rather than
                ' by a visible item.
                If bIsDraft Then
                    docNum = oForm.DataSources.DBDataSources.Item(0).GetValue("DocEntry", 0)
                Else
                    oItem = GetFormItem(rowDoc("IdItem"), oForm)
                    If oItem Is Nothing Then
                        Exit Sub
                    End If

                    docNum = CType(oItem.Specific, SAPbouiCOM.EditText).Value

                    ' For forms 134 and 150, the field value is passed through ReplaceCardId
                    ' together with the form type before it becomes part of the key.
                    If oForm.TypeEx = "134" Or oForm.TypeEx = "150" Then
                        docNum = ReplaceCardId(docNum, oForm.TypeEx)
                    End If
                End If
            End If

            sPrefix = rowDoc("PrefixLetter")

            ' Item 4's value is appended after a "+": docNum "123" with item 4 holding "7" becomes
            ' "123+7". If item 4 is missing, the method exits before any file is touched.
            If rowDoc("FormType") = "65051" Then
                oItem = GetFormItem("4", oForm)

                If oItem Is Nothing Then
                    Exit Sub
                End If

                docNum = docNum & "+" & CType(oItem.Specific, SAPbouiCOM.EditText).Value
            End If

            ' A missing CompanyCode yields "", so the key is just prefix plus number. With company
            ' "01", prefix "I" and number "123", the key is "01I123".
            sCompanyCode = INIRead(sINIPath, sDBName, "CompanyCode", "")

            Dim sUserID As String = oConfigTable.GetUserID(App.Company.UserName)
            ' Each configured path with no extension is treated as a directory: it is created if
            ' absent, then a fixed file name is added. A path with an extension is used as it is,
            ' and its folder is not created. The False call's file name carries the user id, e.g.
            ' id "7" gives "\b7.xml", while the True call's name is fixed.
            oXmlresponsePath = oConfigTable.GetSendXMLPath(False)
            bIsResponseBlank = (System.IO.Path.GetExtension(oXmlresponsePath) = "")
            If bIsResponseBlank Then
                If Directory.Exists(oXmlresponsePath) = False Then
                    Directory.CreateDirectory(oXmlresponsePath)
                End If
                oXmlresponsePath = oXmlresponsePath & "\b" & sUserID & ".xml"
            End If

            oXmlresponsePathLoc = oConfigTable.GetSendXMLPath(True)
            bIsResponseBlankLoc = (System.IO.Path.GetExtension(oXmlresponsePathLoc) = "")
            If bIsResponseBlankLoc Then
                If Directory.Exists(oXmlresponsePathLoc) = False Then
                    Directory.CreateDirectory(oXmlresponsePathLoc)
                End If
                oXmlresponsePathLoc = oXmlresponsePathLoc & "\Send2erp.xml"
            End If

            oXmlTracerPath = oConfigTable.GetXMLPath(False)
            bIsTracerBlank = (System.IO.Path.GetExtension(oXmlTracerPath) = "")
            If bIsTracerBlank Then
                If Directory.Exists(oXmlTracerPath) = False Then
                    Directory.CreateDirectory(oXmlTracerPath)
                End If
                oXmlTracerPath = oXmlTracerPath & "\a" & sUserID & ".xml"
            End If

            oXmlTracerPathLoc = oConfigTable.GetXMLPath(True)
            bIsTracerBlankLoc = (System.IO.Path.GetExtension(oXmlTracerPathLoc) = "")
            If bIsTracerBlankLoc Then
                If Directory.Exists(oXmlTracerPathLoc) = False Then
                    Directory.CreateDirectory(oXmlTracerPathLoc)
                End If
                oXmlTracerPathLoc = oXmlTracerPathLoc & "\syletor.xml"
            End If

            ' Only when ShowScanMsg is "Y" do the overwrite check, the prompts and the closing
            ' message run. Otherwise the chosen pair is written at once, with an empty description
            ' and no dialog.
            If oConfigTable.ShowScanMsg("") = "Y" Then
                If bScan Then

                    ' The question is asked only when both tracer files exist; one file alone is
                    ' not flagged. Answer 2 (No) aborts. Answering Yes leaves the old files to be
                    ' overwritten when the new content is written.
                    If File.Exists(oXmlTracerPath) And File.Exists(oXmlTracerPathLoc) Then
                        Dim sMessages(2) As String
                        sMessages(0) = oLng("wc", "There is already a file waiting to be scanned. Do you want to continue?")
                        sMessages(1) = oLng("yes", "Yes")
                        sMessages(2) = oLng("no", "No")

                        If App.MessageBox(sMessages(0), 1, sMessages(1), sMessages(2)) = 2 Then
                            Exit Sub
                        End If
                    End If

                    Dim sInsertDescs As String = ""
                    Dim oAddInfoForm As AddInfoForm
                    ' And evaluates both calls. Form type 60110 with AllowAddInfo asks for the
                    ' original document number (True is passed to AddInfoForm). Other forms get a
                    ' description prompt when either AllowAddDesc or AddDesc is "Y". In both
                    ' prompt cases the files are written by CompleteAddInfo, not here.
                    If rowDoc("FormType") = "60110" And oConfigTable.AllowAddInfo("") = "Y" Then
                        sInsertDescs = "Insert original document number:"
                        oAddInfoForm = New AddInfoForm(App, oLng, sInsertDescs, True)
                        oAddInfoForm.DoModal(AddressOf CompleteAddInfo, oXmlTracerPath, oXmlTracerPathLoc, oConfig.XMLText, sCompanyCode & sPrefix & docNum)
                    Else
                        If oConfigTable.AllowAddDesc("") = "Y" Or oConfigTable.AddDesc = "Y" Then
                            sInsertDescs = "Insert Description:"
                            oAddInfoForm = New AddInfoForm(App, oLng, sInsertDescs, False)
                            oAddInfoForm.DoModal(AddressOf CompleteAddInfo, oXmlTracerPath, oXmlTracerPathLoc, oConfig.XMLText, sCompanyCode & sPrefix & docNum)
                        Else

                            ' Placeholder {0} of the template gets the key and {1} an empty
                            ' description. The per-user file is written first, so if that write
                            ' throws, the second file is not written.
                            File.WriteAllText(oXmlTracerPath, String.Format(oConfig.XMLText, sCompanyCode & sPrefix & docNum, ""))
                            File.WriteAllText(oXmlTracerPathLoc, String.Format(oConfig.XMLText, sCompanyCode & sPrefix & docNum, ""))
                            App.SetStatusBarMessage(oLng("ycsd", "You can now scan the document"), SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            App.MessageBox(oLng("ycsd", "You can now scan the document"), 1, "Ok", "")

                        End If
                    End If

                Else


                    ' In the response branch, once the user confirms, both old response files are
                    ' deleted before any prompt opens. While a prompt is showing, neither response
                    ' file exists.
                    If File.Exists(oXmlresponsePath) And File.Exists(oXmlresponsePathLoc) Then
                        Dim sMessages(2) As String
                        sMessages(0) = oLng("wc", "There is already a file waiting to be scanned. Do you want to continue?")
                        sMessages(1) = oLng("yes", "Yes")
                        sMessages(2) = oLng("no", "No")

                        If App.MessageBox(sMessages(0), 1, sMessages(1), sMessages(2)) = 2 Then
                            Exit Sub
                        End If
                    End If

                    If File.Exists(oXmlresponsePath) Then
                        File.Delete(oXmlresponsePath)
                    End If

                    If File.Exists(oXmlresponsePathLoc) Then
                        File.Delete(oXmlresponsePathLoc)
                    End If

                    Dim sInsertDescs As String = ""
                    Dim oAddInfoForm As AddInfoForm

                    If rowDoc("FormType") = "60110" And oConfigTable.AllowAddInfo("") = "Y" Then
                        sInsertDescs = "Insert original document number:"
                        oAddInfoForm = New AddInfoForm(App, oLng, sInsertDescs, True)
                        oAddInfoForm.DoModal(AddressOf CompleteAddInfo, oXmlresponsePath, oXmlresponsePathLoc, oConfig.XMLText, sCompanyCode & sPrefix & docNum)
                    ElseIf oConfigTable.AllowAddDesc("") = "Y" Or oConfigTable.AddDesc = "Y" Then
                        sInsertDescs = "Insert Description:"
                        oAddInfoForm = New AddInfoForm(App, oLng, sInsertDescs, False)
                        oAddInfoForm.DoModal(AddressOf CompleteAddInfo, oXmlresponsePath, oXmlresponsePathLoc, oConfig.XMLText, sCompanyCode & sPrefix & docNum)
                    Else

                        System.IO.File.WriteAllText(oXmlresponsePath, String.Format(oConfig.XMLText, sCompanyCode & sPrefix & docNum, ""))
                        System.IO.File.WriteAllText(oXmlresponsePathLoc, String.Format(oConfig.XMLText, sCompanyCode & sPrefix & docNum, ""))
                        App.SetStatusBarMessage(oLng("ycsd", "You can now scan the document"), SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        App.MessageBox(oLng("ycsd", "You can now scan the document"), 1, "Ok", "")

                    End If

                End If
            Else
                ' This path, taken when scan messages are off, has no overwrite check, no deletion
                ' and no prompt. WriteAllText simply replaces whatever is there.
                If bScan Then
                    System.IO.File.WriteAllText(oXmlTracerPath, String.Format(oConfig.XMLText, sCompanyCode & sPrefix & docNum, ""))
                    System.IO.File.WriteAllText(oXmlTracerPathLoc, String.Format(oConfig.XMLText, sCompanyCode & sPrefix & docNum, ""))
                Else
                    System.IO.File.WriteAllText(oXmlresponsePath, String.Format(oConfig.XMLText, sCompanyCode & sPrefix & docNum, ""))
                    System.IO.File.WriteAllText(oXmlresponsePathLoc, String.Format(oConfig.XMLText, sCompanyCode & sPrefix & docNum, ""))
                End If
            End If

        Catch ex As Exception
            ' Only the message reaches the user and the log. The key and the paths are not
            ' recorded.
            App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LogInfo("Error in sub SBOHandler::ClickScan : " & ex.Message)
        End Try

    End Sub



    ''' <summary>
    ''' Callback handed to AddInfoForm.DoModal; its parameters mirror the values ClickScan passes
    ''' after the delegate. szPrefix carries the whole key, not just the prefix letter. Key "01I123"
    ''' with typed text "ABC" fills the template's {0} and {1} with those values, first into
    ''' szXMLPath, then into szXMLPathLoc.
    ''' </summary>
    Private Shared Sub CompleteAddInfo(ByVal szDesc As String, ByVal szXMLPath As String, ByVal szXMLPathLoc As String,
                                       ByVal szXMLText As String, ByVal szPrefix As String)
        Try
            System.IO.File.WriteAllText(szXMLPath, String.Format(szXMLText, szPrefix, szDesc))
            System.IO.File.WriteAllText(szXMLPathLoc, String.Format(szXMLText, szPrefix, szDesc))
            ' ShowScanMsg is read again when the callback runs, so the closing message follows the
            ' setting at that moment.
            If oConfigTable.ShowScanMsg("") = "Y" Then
                App.SetStatusBarMessage(oLng("ycsd", "You can now scan the document"), SAPbouiCOM.BoMessageTime.bmt_Short, False)
                App.MessageBox(oLng("ycsd", "You can now scan the document"), 1, "Ok", "")
            End If
        Catch ex As Exception
            App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LogInfo("Error in sub SBOHandler::CompleteAddInfo : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' StopScan deletes only the local tracer file, resolved as in ClickScan. The per-user
    ''' shared file and both response files are left in place.
    ''' </summary>
    Private Shared Sub StopScan()
        Try
            Dim sXMLPathLoc As String
            sXMLPathLoc = oConfigTable.GetXMLPath(True)
            ' The file name rule matches ClickScan's local tracer path. File.Delete does not throw
            ' for a missing file, so the "deleted" message also appears when nothing was waiting.
            ' A missing folder throws and ends in the catch, which shows only the status bar.
            If System.IO.Path.GetExtension(sXMLPathLoc) = "" Then
                sXMLPathLoc = sXMLPathLoc & "\syletor.xml"
            End If
            System.IO.File.Delete(sXMLPathLoc)
            App.SetStatusBarMessage(oLng("lsd", "Link to scan deleted"), SAPbouiCOM.BoMessageTime.bmt_Short, False)
            App.MessageBox(oLng("lsd", "Link to scan deleted"), 1, "Ok", "")
        Catch ex As Exception
            App.SetStatusBarMessage("The process failed: {0}" & ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

#End Region


#Region "ClickDocs"
    ''' <summary>
    ''' pForm is a shared field. The first call builds the DocsForm from the handler's connection
    ''' strings, the Syletor database name and bSQL; later calls reuse it through Show with the
    ''' current form. This overload has no find-mode check or error handling.
    ''' </summary>
    Private Shared Sub ClickDocs(ByRef oForm As SAPbouiCOM.Form)

        If pForm Is Nothing Then
            pForm = New DocsForm(App, oForm, oConfig, Handler, sConStr, sSAPConStr, GetSyletorDBName(), bSQL)
        Else
            pForm.Show(oForm)
        End If

    End Sub

    ''' <summary>
    ''' Uses the same lazy reuse of pForm as the overload above, adding a find-mode check. sStep
    ''' keeps the last step reached so that the log shows where a failure happened.
    ''' </summary>
    Private Shared Sub ClickDocs(ByRef oForm As SAPbouiCOM.Form, ByRef oItem As SAPbouiCOM.Item, ByRef rowDoc As DataRow)
        Dim sStep As String = "Start ClickDocs"

        Try

            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                MsgBox.Show("נא לבחור תעודה")
                Exit Sub
            End If

            If pForm Is Nothing Then
                sStep = "Create new DocsForm"
                pForm = New DocsForm(App, oForm, oConfig, Handler, sConStr, sSAPConStr, GetSyletorDBName(), bSQL)
            Else
                sStep = "Show existing DocsForm"
                pForm.Show(oForm)
            End If

        Catch ex As Exception
            App.SetStatusBarMessage("SBOHandler::ClickDocs The procedure failed with error : {0}" & ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LogInfo("SBOHandler::ClickDocs The procedure failed after " & sStep & " with error : {0}" & ex.ToString())
        End Try
    End Sub
#End Region

#Region "InsertBaseDocs"
    ''' <summary>
    ''' Every ScanDocs row whose DocNumber matches sBaseNum and whose DocTable matches sBaseTable is
    ''' copied under sDocNum. The copy always gets DocTable 'OINV', whatever the base table was. A
    ''' failing row is logged and skipped, and the loop goes on to the next row.
    ''' </summary>
    Private Shared Sub InsertBaseDocs(ByVal sDocNum As String, ByVal sBaseTable As String, ByVal sBaseNum As String)
        Dim sSQL As String = ""
        Dim sSQL1 As String = ""
        Dim sScanDocsTable As String
        ' Each company database has its own table, named "ScanDocs_" followed by the database
        ' name.
        sScanDocsTable = "ScanDocs_" & App.Company.DatabaseName

        If bSQL Then
            '**********************Get Doc Items************************
            Dim cn As SqlConnection = Nothing
            Dim cmd As SqlCommand = Nothing
            Dim rd As SqlDataReader = Nothing
            Try
                cn = New SqlConnection(sConStr)
                cn.Open()

                ' The table name is built into the SQL text, while the values are parameters.
                ' Because LIKE is used, % and _ in sBaseNum or sBaseTable act as wildcards. A
                ' Nothing sBaseTable becomes "", which matches only an empty DocTable. A Nothing
                ' sBaseNum throws at ToString, and the outer catch then skips all copying.
                sSQL = "SELECT * FROM [" & sScanDocsTable & "] WHERE DocNumber LIKE @BaseNum and DocTable LIKE @BaseTable"
                cmd = New SqlCommand(sSQL, cn)
                cmd.Parameters.AddWithValue("@BaseNum", sBaseNum.ToString)
                cmd.Parameters.AddWithValue("@BaseTable", If(sBaseTable, ""))


                LogInfo("SBOHandler::InsertBaseDocs Search for Base Docs Query: " & sSQL)
                ' CloseConnection makes rd.Close also close cn.
                rd = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                While rd.Read
                    Dim dRowDate As DateTime
                    Dim iRowTime As Int16
                    Dim UserName As String
                    Dim dcn As SqlConnection = Nothing
                    Dim dcmd As SqlCommand = Nothing
                    Dim drd As SqlDataReader = Nothing
                    Try
                        ' Every copied row opens a connection of its own, because cn stays busy
                        ' with the open reader until the loop ends.
                        dcn = New SqlConnection(sConStr)
                        dcn.Open()
                        ' Time must parse as an Int16. A non-numeric value or one above 32767
                        ' throws, and so does a Date that is not a DateTime; in those cases that
                        ' row alone is skipped.
                        iRowTime = Int16.Parse(rd("Time").ToString)
                        dRowDate = rd("Date")
                        UserName = rd("UserName").ToString
                        ' Path, Remarks, Description, UserName, Type and Signs are taken unchanged
                        ' from the source row. Date is re-sent as a "yyyy-MM-dd" string and Time
                        ' as the parsed number turned back to text, so a value like "0930" is
                        ' stored as "930".
                        sSQL1 = "INSERT INTO [" & sScanDocsTable & "] (DocNumber,DocTable,Path,Remarks,Description,Date,Time,UserName,Type, Signs) " & _
                                "VALUES ( @DocNumber, N'OINV', @Path, @Remarks,@Description, @Date, @Time, @UserName, @Type, @Signs)"
                        dcmd = New SqlCommand(sSQL1, dcn)
                        dcmd.Parameters.AddWithValue("@DocNumber", If(sDocNum, ""))
                        dcmd.Parameters.AddWithValue("@Path", rd("Path").ToString)
                        dcmd.Parameters.AddWithValue("@Remarks", rd("Remarks").ToString)
                        dcmd.Parameters.AddWithValue("@Description", rd("Description").ToString)
                        dcmd.Parameters.AddWithValue("@Date", dRowDate.ToString("yyyy-MM-dd"))
                        dcmd.Parameters.AddWithValue("@Time", CStr(iRowTime))
                        dcmd.Parameters.AddWithValue("@UserName", UserName)
                        dcmd.Parameters.AddWithValue("@Type", rd("Type").ToString)
                        dcmd.Parameters.AddWithValue("@Signs", rd("Signs").ToString)


                        ' The INSERT runs through ExecuteReader with CloseConnection, so closing
                        ' drd also closes dcn. ClearPool then drops the pooled connections for
                        ' that connection string.
                        drd = dcmd.ExecuteReader(CommandBehavior.CloseConnection)
                        drd.Close()
                        SqlConnection.ClearPool(dcn)

                    Catch ex As Exception
                        App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        LogInfo("Error in sub SBOHandler::InsertBaseDocs : " & ex.Message & vbCrLf & "SQL Query : " & sSQL1)
                    Finally
                        ' Runs whether the copy succeeded or failed. Objects never created are
                        ' passed as Nothing.
                        Call Cleanup(drd, dcmd, dcn)
                    End Try
                End While
                rd.Close()
                SqlConnection.ClearPool(cn)
            Catch ex As Exception
                App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub SBOHandler::InsertBaseDocs : " & ex.Message & vbCrLf & "SQL Query : " & sSQL)
            Finally
                Call Cleanup(rd, cmd, cn)
            End Try
        Else
            Dim cn As OdbcConnection = Nothing
            Dim cmd As OdbcCommand = Nothing
            Dim rd As OdbcDataReader = Nothing
            Try
                cn = New OdbcConnection(sConStr)
                cn.Open()
                ' In the ODBC branch the name is qualified as "SCHEMA"."TABLE". Both parts are
                ' upper-cased and quoted, so they must exist in upper case.
                sSQL = "SELECT * FROM " & """" & GetSyletorDBName.ToUpper & """.""" & sScanDocsTable.ToUpper & """ WHERE DocNumber LIKE ? and DocTable LIKE ?"
                cmd = New OdbcCommand(sSQL, cn)
                ' ODBC binds each ? by position and ignores the parameter names, so the two values
                ' must be added in the same order as the placeholders.
                cmd.Parameters.AddWithValue("@BaseNum", sBaseNum.ToString)
                cmd.Parameters.AddWithValue("@BaseTable", If(sBaseTable, ""))
                LogInfo("SBOHandler::InsertBaseDocs Search for Base Docs Query: " & sSQL)

                rd = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                While rd.Read
                    Dim dRowDate As DateTime
                    Dim iRowTime As Int16
                    Dim UserName As String
                    Dim dcn As OdbcConnection = Nothing
                    Dim dcmd As OdbcCommand = Nothing
                    Dim drd As OdbcDataReader = Nothing

                    Try
                        dcn = New OdbcConnection(sConStr)
                        dcn.Open()
                        iRowTime = Int16.Parse(rd("Time").ToString)
                        dRowDate = rd("Date")
                        UserName = rd("UserName").ToString
                        ' The nine ? placeholders are bound in the order of the AddWithValue calls
                        ' below, DocNumber through Signs. DocTable is the literal 'OINV' and is
                        ' not one of them.
                        sSQL1 = "INSERT INTO " & """" & GetSyletorDBName.ToUpper & """.""" & sScanDocsTable.ToUpper & """ (DocNumber,DocTable,Path,Remarks,Description,Date,Time,UserName,Type, Signs) " & _
                                "VALUES ( ?, N'OINV', ?, ?,?, ?, ?, ?, ?, ?)"
                        dcmd = New OdbcCommand(sSQL1, dcn)
                        dcmd.Parameters.AddWithValue("@DocNumber", If(sDocNum, ""))
                        dcmd.Parameters.AddWithValue("@Path", rd("Path").ToString)
                        dcmd.Parameters.AddWithValue("@Remarks", rd("Remarks").ToString)
                        dcmd.Parameters.AddWithValue("@Description", rd("Description").ToString)
                        dcmd.Parameters.AddWithValue("@Date", dRowDate.ToString("yyyy-MM-dd"))
                        dcmd.Parameters.AddWithValue("@Time", CStr(iRowTime))
                        dcmd.Parameters.AddWithValue("@UserName", UserName)
                        dcmd.Parameters.AddWithValue("@Type", rd("Type").ToString)
                        dcmd.Parameters.AddWithValue("@Signs", rd("Signs").ToString)

                        drd = dcmd.ExecuteReader(CommandBehavior.CloseConnection)
                        drd.Close()

                    Catch ex As Exception

                        ' In this branch errors are only logged, with no status bar message. The
                        ' entries carry the GetTarget label and the SELECT text.
                        LogInfo("Error in sub SBOHandler::GetTarget: " & ex.Message & vbCrLf & "SQL Query : " & sSQL)
                    Finally
                        Call Cleanup(drd, dcmd, dcn)
                    End Try
                End While
                ' Unlike the SqlClient branch, this branch does not clear the connection pool
                ' after reading.
                rd.Close()
            Catch ex As Exception

                LogInfo("Error in sub SBOHandler::GetTarget: " & ex.Message & vbCrLf & "SQL Query : " & sSQL)
            Finally
                Call Cleanup(rd, cmd, cn)
            End Try
        End If
    End Sub
#End Region

End Class
End Namespace
