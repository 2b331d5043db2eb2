' Converts a saved Outlook message to PDF and prints PDF or TIFF files through the Debenu PDF
' library, and arranges and updates the scan-related buttons on SAP Business One forms. PrintMSG
' takes a message through Outlook to HTML, then through Word to PDF, and passes that PDF to
' PrintReport with deletion on, so the generated file is removed after printing. The button
' helpers look up form items by key, some taken from the shared oConfig settings. The Subs show
' exceptions on the status bar and log them without rethrowing; IsDraft returns False on any
' exception.
Imports System.IO
Imports SAPbouiCOM
Namespace sydalin
Partial Public Class SBOHandler
    Public Sub PrintMSG(ByVal strFile As String)
        Try

            ' These are late-bound COM objects, so every member call below is resolved at run
            ' time.
            Dim ext As Object, pdfFile As Object, fso As Object, msg As Object, itm As Object, tmp As Object, wrd As Object, doc As Object
            fso = CreateObject("Scripting.FileSystemObject")
            ' A missing file ends the call quietly, with no status message.
            If fso.FileExists(strFile) Then msg = fso.GetFile(strFile) Else Exit Sub
            strFile = msg.Path
            ext = Right(strFile, 3)
            ' The comparison is case-sensitive, so a path ending in "MSG" is skipped.
            If ext <> "msg" Then Exit Sub
            tmp = msg.Path + ".html"
            pdfFile = msg.Path + ".pdf"
            Dim outlook As Object = CreateObject("Outlook.Application")
            itm = outlook.CreateItemFromTemplate(msg.Path)
            ' Outlook saves the message as HTML, and Word then opens it as an ordinary document.
            itm.SaveAs(tmp, 5) 'olHTML
            wrd = CreateObject("Word.Application")
            wrd.Documents.Open(tmp)
            doc = wrd.ActiveDocument
            doc.SaveAs(pdfFile, 17) 'wdFormatPDF
            ' The document is closed before Word quits, and the temporary HTML is deleted only
            ' afterwards.
            doc.Close()
            wrd.Quit()
            If fso.FileExists(tmp) Then fso.DeleteFile(tmp)
            tmp = msg.Path & "_files"
            ' Any "_files" folder beside the message is removed along with the temporary HTML.
            If fso.FolderExists(tmp) Then fso.DeleteFolder(tmp)

            ' Passing True makes PrintReport delete the PDF created above once it has been
            ' printed.
            PrintReport(pdfFile, True)
        Catch ex As Exception
            App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            LogInfo("Error in sub SBOHandler::PrintMSG : " & ex.Message)

        End Try
    End Sub
    Public Sub PrintReport(ByVal  sFileName As String,Optional ByVal  bDelete As Boolean =False)
        Try
            Dim retVal As Integer
            Dim fullPathDll As String
            Dim oPDFLibrary As DebenuPDFLibraryDLL1612.PDFLibrary
            ' Only existing files with a lowercase-compared extension of .pdf, .tif or .tiff go on
            ' to printing.
            If Not File.Exists(sFileName) Then
                App.SetStatusBarMessage(sFileName & " Not Exist.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            End If
            Dim ext As String = LCase(Path.GetExtension(sFileName))
            If (ext <> ".pdf") And (ext <> ".tif") And (ext <> ".tiff") Then
                Exit Sub
            End If
            Dim pDocID As Integer

            ' The 64-bit DLL in the startup folder is tried first, then the 32-bit one. If neither
            ' exists, the call stops.
            fullPathDll = System.Windows.Forms.Application.StartupPath() + "\DebenuPDFLibrary64DLL1612.dll"
            If (File.Exists(fullPathDll)) Then
                oPDFLibrary = New DebenuPDFLibraryDLL1612.PDFLibrary(fullPathDll)
            Else
                fullPathDll = System.Windows.Forms.Application.StartupPath() + "\DebenuPDFLibraryDLL1612.dll"
                If (File.Exists(fullPathDll)) Then
                    oPDFLibrary = New DebenuPDFLibraryDLL1612.PDFLibrary(fullPathDll)
                Else
                    App.SetStatusBarMessage("Error: QuickPDFDLL not found ", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    Exit Sub
                End If
            End If

            If Not oPDFLibrary.LibraryLoaded() Then
                App.SetStatusBarMessage("Failed to load library " & fullPathDll, SAPbouiCOM.BoMessageTime.bmt_Short, False)
                Exit Sub
            End If

            retVal = oPDFLibrary.UnlockKey("YOUR-QUICKPDF-LICENSE-KEY")

            ' Licensing is confirmed through Unlocked() rather than through the value returned by
            ' UnlockKey.
            If (oPDFLibrary.Unlocked() = 0) Then
                App.SetStatusBarMessage("Error: QuickPDF not licensed", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                Exit Sub
            End If

            ' Image files are rebuilt page by page into the library's working document. PDFs are
            ' loaded as a separate document.
            If (LCase(Path.GetExtension(sFileName)) <> ".pdf") Then
                Dim nCount As Integer = oPDFLibrary.GetImagePageCount(sFileName)
                Dim iterator As Integer
                Dim imageHeight, imageWidth As Integer

                For iterator = 1 To nCount
                    ' The first image goes on the page the library already provides, and later
                    ' frames each get a new page. A 3-frame TIFF therefore gives 3 pages.
                    If iterator > 1 Then oPDFLibrary.NewPage()
                    oPDFLibrary.AddImageFromFile(sFileName, iterator)

                    imageWidth = oPDFLibrary.ImageWidth()
                    imageHeight = oPDFLibrary.ImageHeight()

                    ' Each page is sized to its own image, so frames of different sizes keep their
                    ' dimensions.
                    oPDFLibrary.SetPageDimensions(imageWidth, imageHeight)

                    ' The image is drawn from the page's top-left at full width and height, which
                    ' fills the page exactly.
                    oPDFLibrary.DrawImage(0, imageHeight, imageWidth, imageHeight)
                Next
            Else
                pDocID = oPDFLibrary.LoadFromFile(sFileName, "")
            End If

            ' All pages, from 1 to the current PageCount, go to the system default printer.
            Dim PrinterName As String = oPDFLibrary.GetDefaultPrinterName()

            Dim frompage As Integer = 1
            Dim lastpage As Short = oPDFLibrary.PageCount
            Dim iPageScaling As Integer = 1
            Dim qualityorflags As Integer = 0
            Dim iPrintOptions As Integer = oPDFLibrary.PrintOptions(iPageScaling, qualityorflags, sFileName)


            retVal = oPDFLibrary.PrintDocument(PrinterName, frompage, lastpage, iPrintOptions)
            ' This check does not lowercase the extension, unlike the earlier ones.
            If Path.GetExtension(sFileName) = ".pdf" Then oPDFLibrary.RemoveDocument(pDocID)
            ' This deletes the source file only after printing has been requested.
            If bDelete Then File.Delete(sFileName)

        Catch ex As Exception
            App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            LogInfo("Error in sub SBOHandler::PrintReport : " & ex.Message)
        End Try
    End Sub
    Private Shared Sub CheckIndicatorButtonStatus(ByVal Form As SAPbouiCOM.Form, Optional ByVal bDraft As Boolean = False)
        Try
            ' Outside draft handling, forms in Add or Find mode keep their current button image.
            If Not bDraft Then If (Form.Mode = BoFormMode.fm_ADD_MODE) OrElse (Form.Mode = BoFormMode.fm_FIND_MODE) Then Exit Sub
            Dim sImagePath As String = ""
            Dim oButton As SAPbouiCOM.Button
            Dim oItem As Item = GetFormItem("ind_btn", Form)
            If oItem Is Nothing Then Exit Sub
            oButton = oItem.Specific


            ' The bitmap matching the scan state is written from embedded resources into the
            ' startup folder the first time. Later calls reuse that file.
            If HaveScans(Form, bDraft) Then
                sImagePath = System.Windows.Forms.Application.StartupPath() + "\exist.bmp"
                If Not File.Exists(sImagePath) Then
                    My.Resources.Resources.exist.Save(sImagePath)
                End If

            Else
                sImagePath = System.Windows.Forms.Application.StartupPath() + "\notexist.bmp"

                If Not File.Exists(sImagePath) Then
                    My.Resources.Resources.notexist.Save(sImagePath)
                End If
            End If
            oButton.Image = sImagePath
        Catch ex As Exception
            App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            LogInfo("Error in sub SBOHandler::CheckIndicatorButtonStatus : " & ex.Message)
        End Try
    End Sub
    Private Shared Sub RearangeButtons(ByVal Form As SAPbouiCOM.Form)
        Try
            Dim ScanButton, SendButton, DocsButton, LinksButton, IndicatorButton, StopButton As Item
            Dim oData As DataRow

            ScanButton = GetFormItem(oConfig.ScanButtonKey, Form)
            SendButton = GetFormItem(oConfig.SendButtonKey, Form)
            DocsButton = GetFormItem(oConfig.DocsButtonKey, Form)
            IndicatorButton = GetFormItem("ind_btn", Form)
            StopButton = GetFormItem("stop_btn", Form)


            ' All five buttons and the form data must exist, or nothing is moved.
            If DocsButton Is Nothing Then Exit Sub
            If ScanButton Is Nothing Then Exit Sub
            If SendButton Is Nothing Then Exit Sub
            If StopButton Is Nothing Then Exit Sub

            If IndicatorButton Is Nothing Then Exit Sub

            oData = Form2Data(Form)
            If oData Is Nothing Then Exit Sub

            ' On forms 142 and 149, item 10000330 is the scan button's anchor when visible,
            ' otherwise RelateTo is. If that item cannot be found, the scan button is left
            ' unmoved.
            If (Form.TypeEx = "142") Or (Form.TypeEx = "149") Then
                Dim ItemOV As Item = Nothing
                Try
                    ItemOV = Form.Items.Item("10000330")
                Catch ex As Exception
                End Try
                If ItemOV IsNot Nothing Then
                    If ItemOV.Visible() Then
                        Resize("10000330", ScanButton, Form, 60, 5)
                    Else
                        Resize(oData("RelateTo"), ScanButton, Form, 60, 5)
                    End If
                End If
            Else
                Resize(oData("RelateTo"), ScanButton, Form, 60, 5)
            End If

            ' Each later Resize call receives the key of an item handled earlier, so the buttons
            ' are placed as a chain from the scan button through to the indicator.
            Resize(oConfig.ScanButtonKey, StopButton, Form, 15, -2)
            Resize(oConfig.StopScanButtonKey, SendButton, Form, 60, 5)
            Resize(oConfig.SendButtonKey, DocsButton, Form, 60, 5)

            Resize(oConfig.DocsButtonKey, IndicatorButton, Form, 7, 0)

            ' The links button is only handled on forms 133 and 141, and only when
            ' ShowCopyLinkedDocs is "Y". Its width is fixed at 100 after placement.
            If ((Form.TypeEx = "133") Or (Form.TypeEx = "141")) And (oConfigTable.ShowCopyLinkedDocs = "Y") Then
                LinksButton = GetFormItem(oConfig.LinksButtonKey, Form)
                If LinksButton Is Nothing Then Exit Sub
                Resize(oConfig.DocsButtonKey, LinksButton, Form, 100, 5)
                LinksButton.Width = 100
            End If



        Catch ex As Exception
            App.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            LogInfo("Error in sub SBOHandler::RearangeButtons : " & ex.Message)
        End Try
    End Sub
    Private Shared Function IsDraft(ByVal oForm As SAPbouiCOM.Form) As Boolean
        Dim bRet As Boolean = False
        Try
            ' Only form types 143, 141 and 179 can return True. For them, the result is True when
            ' combo item 81 has the value "6" selected.
            If (oForm.TypeEx = "143") Or (oForm.TypeEx = "141") Or (oForm.TypeEx = "179") Then
                Dim ItemDocType As Item
                Dim DocTypeCombo As SAPbouiCOM.ComboBox
                ItemDocType = oForm.Items.Item("81")
                DocTypeCombo = ItemDocType.Specific
                Dim sValue As String = DocTypeCombo.Selected.Value
                If sValue = "6" Then bRet = True
            End If
            Return bRet
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
End Namespace
