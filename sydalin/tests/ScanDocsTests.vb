' Scanned Documents and the add-on's buttons on a business document (an A/R invoice, form type 133),
' run from the SAP client console. They share the settings row of the user "manager" in the
' Syletor schema. The add-on creates that row when the user first opens a document: done once here,
' so that the tests' settings have a row to change on a fresh schema too.
Public Class ScanDocsTests
    Inherits AddInTest
    ''' <summary>
    ''' The invoice that most tests open: field 8 is the number 3001, field 10 the date, and
    ''' DocEntry is 1. Each Run script starts with it because each run is a new process.
    ''' </summary>
    Private Const Invoice As String = "open 133 """" 8=3001 10=20/03/2024 @DocEntry=1" & vbLf
    ''' <summary>
    ''' Each test gets its own folder, which AddInTest's Dispose removes.
    ''' </summary>
    Private ReadOnly sDir As String = NewFolder()

    ''' <summary>
    ''' A shared constructor runs once, before the first test instance. It uses its own folder, and
    ''' when it is the first to call NewFolder, that call also runs the first-start DB dialog that
    ''' produces the settings file every later folder copies.
    ''' </summary>
    Shared Sub New()
        Run(NewFolder(), Invoice)
    End Sub

    ''' <summary>
    ''' sSet is a SET list with "?" placeholders. The values array is handed on to Query's
    ''' ParamArray as a whole, so its elements bind to the "?" in order. Only the manager row
    ''' changes, and the change stays in the shared schema after the test, so tests that turn a flag
    ''' on set it back after their run.
    ''' </summary>
    Private Shared Sub Settings(ByVal sSet As String, ByVal ParamArray values() As Object)
        Query("UPDATE """ & Syletor & """.""SMADSET_SBODEMO"" SET " & sSet & " WHERE UserName = 'manager'", values)
    End Sub

    ' Two scans: the invoice's own file and one of its delivery (2001), the document it was based on.
    Private Function Scans() As String
        Dim sPdf As String = Path.Combine(sDir, "inv3001.pdf")
        File.WriteAllBytes(sPdf, SmallPdf())
        File.WriteAllBytes(Path.Combine(sDir, "dln2001.pdf"), SmallPdf())
        ' Several tests call Scans on the same schema. Deleting first leaves exactly one row for
        ' each of 3001 and 2001.
        Query("DELETE FROM """ & Syletor & """.""SCANDOCS_SBODEMO"" WHERE DocNumber IN ('3001', '2001')")
        ' The two "?" take the invoice path and then the delivery path. The delivery's date
        ' (10/03) is earlier than the invoice's, which the date sort relies on.
        Query("INSERT INTO """ & Syletor & """.""SCANDOCS_SBODEMO"" (DocNumber, DocTable, Remarks, Description, Path, Date, Time, UserName, Type, Manual, Signs) VALUES " &
              "('3001', 'OINV', 'r1', 'd1', ?, '2024-03-20', 1000, 'manager', 'PDF', 'Y', 0), " &
              "('2001', 'ODLN', 'r2', 'd2', ?, '2024-03-10', 900, 'manager', 'PDF', 'Y', 0)", sPdf, Path.Combine(sDir, "dln2001.pdf"))
        ' Callers get the invoice's file path to check mails, signing and deletion.
        Return sPdf
    End Function

    ''' <summary>
    ''' Builds a one-page PDF whose cross-reference table holds the real byte offset of each object.
    ''' </summary>
    Private Shared Function SmallPdf() As Byte()
        Dim objs = {"<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>", "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 200 200] >>"}
        Dim pdf As New Text.StringBuilder("%PDF-1.4" & vbLf)
        Dim offs As New List(Of Integer)
        For i = 0 To objs.Length - 1
            ' The text is all ASCII, so its length so far is the byte offset of the next object.
            ' The first object starts at 9, the length of "%PDF-1.4" plus its line feed.
            offs.Add(pdf.Length)
            pdf.Append(i + 1).Append(" 0 obj" & vbLf).Append(objs(i)).Append(vbLf & "endobj" & vbLf)
        Next
        ' The table's own offset is kept for startxref.
        Dim xref As Integer = pdf.Length
        ' "0 4" covers object 0, the free entry, and the three objects; Size 4 in the trailer
        ' matches.
        pdf.Append("xref" & vbLf & "0 4" & vbLf & "0000000000 65535 f " & vbLf)
        For Each o In offs
            ' Offsets are zero-padded to ten digits: 9 becomes "0000000009".
            pdf.Append(o.ToString("D10")).Append(" 00000 n " & vbLf)
        Next
        pdf.Append("trailer" & vbLf & "<< /Size 4 /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        ' ASCII encoding keeps one byte per character, so the recorded offsets stay true.
        Return Text.Encoding.ASCII.GetBytes(pdf.ToString())
    End Function

    <Fact>
    Public Sub ScanAndSendWriteTheHandOffFilesAndStopDeletesTheLocalOne()
        ' Two folders are used so that each hand-off file shows which settings row it came from.
        Dim sShared As String = Path.Combine(sDir, "xml"), sLocal As String = Path.Combine(sDir, "xmlloc")
        ' The default row points at sShared and the manager row at sLocal. The asserts expect
        ' a1.xml and b1.xml in the first and syletor.xml and Send2erp.xml in the second.
        Query("UPDATE """ & Syletor & """.""SMADSET_SBODEMO"" SET PathToXML = ?, PathToSendXML = ? WHERE UserName = 'default'", sShared, sShared)
        Settings("PathToXML = ?, PathToSendXML = ?, ShowScanMsg = '0'", sLocal, sLocal)
        Dim sOut As String = Run(sDir, Invoice & "show" & vbLf & "click F_1 scan_btn" & vbLf & "menu mnuSend_F_1" & vbLf)
        Assert.Contains("scan_btn: button ""Scan...""", sOut)
        Assert.Contains("mnuDocs_F_1 ""Docs...""", sOut)
        Assert.Contains("value=""01I3001""", File.ReadAllText(Path.Combine(sShared, "a1.xml")))
        Assert.Contains("value=""01I3001""", File.ReadAllText(Path.Combine(sLocal, "syletor.xml")))
        Assert.True(File.Exists(Path.Combine(sShared, "b1.xml")))
        Assert.True(File.Exists(Path.Combine(sLocal, "Send2erp.xml")))
        ' A second run in the same folder: Stop removes only the local syletor.xml, and the shared
        ' a1.xml remains.
        sOut = Run(sDir, Invoice & "click F_1 stop_btn" & vbLf)
        Assert.Contains("Link to scan deleted", sOut)
        Assert.False(File.Exists(Path.Combine(sLocal, "syletor.xml")))
        Assert.True(File.Exists(Path.Combine(sShared, "a1.xml")))
    End Sub

    <Fact>
    Public Sub ScanWithDescriptionGoesThroughAddInfoForm()
        Dim sLocal As String = Path.Combine(sDir, "xmlloc")
        ' ShowScanMsg 'Y' makes the scan message appear, and AllowAddDesc routes Scan through the
        ' addinfo form.
        Settings("PathToXML = ?, ShowScanMsg = 'Y', AllowAddDesc = 'Y'", sLocal)
        Dim sOut As String = Run(sDir, Invoice & "click F_1 scan_btn" & vbLf & "type addinfo desc ""Signed contract""" & vbLf & "click addinfo adddesc" & vbLf)
        ' The flags are set back before the asserts, so a failing assert cannot leave them on for
        ' the other tests.
        Settings("ShowScanMsg = '0', AllowAddDesc = '0'")
        Assert.Contains("You can now scan the document", sOut)
        Dim sXml As String = File.ReadAllText(Path.Combine(sLocal, "syletor.xml"))
        ' The typed description becomes the document name in the hand-off file.
        Assert.Contains("Document name=""Signed contract""", sXml)
        Assert.Contains("value=""01I3001""", sXml)
    End Sub

    <Fact>
    Public Sub ShowHideButtonsSavesTheChoice()
        ' Starting from an empty list means the menu toggles the buttons from shown to hidden.
        Settings("FormsHideButtons = ''")
        Dim sOut As String = Run(sDir, Invoice & "menu mnuBtnShow_F_1" & vbLf & "show F_1" & vbLf & "open 133 """" 8=3002 10=25/03/2024 @DocEntry=2" & vbLf & "show F_2" & vbLf)
        Assert.Contains("scan_btn: button ""Scan..."" (hidden)", sOut)
        ' Carriage returns are removed so that the match ending in vbLf holds whatever line ends
        ' the output uses.
        Assert.Contains("mnuBtnShow_F_1 ""Show syletor buttons""" & vbLf, sOut.Replace(vbCr, ""))
        ' and on the next invoice opened in the same run
        Assert.Contains("scan_btn: button ""Scan..."" (hidden)", sOut.Substring(sOut.IndexOf("> show F_2")))
        ' The choice is stored on the manager row as the form type, "133".
        Assert.Equal("133", Query("SELECT FormsHideButtons FROM """ & Syletor & """.""SMADSET_SBODEMO"" WHERE UserName = 'manager'")(0))
        ' a listed type that only contains 133 leaves the invoice's buttons shown
        Settings("FormsHideButtons = '1330'")
        ' The type is matched as a whole, so "1330" does not hide the buttons of type 133.
        Assert.DoesNotContain("(hidden)", Run(sDir, Invoice & "show F_1" & vbLf))
        Settings("FormsHideButtons = ''")
    End Sub

    <Fact>
    Public Sub IndicatorShowsWhetherTheDocumentHasFiles()
        ' Scans gives invoice 3001 a file; the second invoice opened, 9999, has none.
        Scans()
        Settings("AllowCheckExist = 'Y'")
        Dim sOut As String = Run(sDir, Invoice & "show F_1" & vbLf & "open 133 """" 8=9999 10=01/01/2024" & vbLf & "show F_2" & vbLf)
        Assert.Contains("ind_btn: button """" image=exist.bmp", sOut)
        Assert.Contains("ind_btn: button """" image=notexist.bmp", sOut)
    End Sub

    <Fact>
    Public Sub DocsListsTheFilesEditsSortsShowsLinkedAndPrintStopsAtTheLicence()
        Scans()
        Dim sOut As String = Run(sDir, Invoice & "click F_1 docs_btn" & vbLf & "show ScanDocs" & vbLf &
                                 "type ScanDocs doc_grid[Remarks,0] ""new remark""" & vbLf & "type ScanDocs doc_grid[Description,0] ""new desc""" & vbLf &
                                 "click ScanDocs Show" & vbLf & "dblclick ScanDocs doc_grid[Date,-1]" & vbLf & "show ScanDocs" & vbLf & "click ScanDocs print" & vbLf)
        ' Part 1 is the output of the first show and part 2 that of the show after Show and the
        ' date sort.
        Dim parts = sOut.Split({"> show ScanDocs"}, StringSplitOptions.None)
        ' At first only the invoice's own file is listed. Show adds the delivery's linked file,
        ' making two rows.
        Assert.Contains("doc_grid: grid 1 rows", parts(1))
        Assert.Contains("inv3001.pdf | חשבוניות מס | r1 | d1 | 20/03/2024", parts(1))
        Assert.Contains("doc_grid: grid 2 rows", parts(2))
        ' sorted by date: the delivery's file (10/03) comes first
        Assert.Matches("0 \| \S*dln2001.pdf[^\n]*\n\s*1 \| \S*inv3001.pdf \| חשבוניות מס \| new remark \| new desc", parts(2).Replace(vbCr, ""))
        Assert.Contains("QuickPDF not licensed", sOut)
        ' The edited remark has been written back to the table.
        Assert.Equal("new remark", Query("SELECT Remarks FROM """ & Syletor & """.""SCANDOCS_SBODEMO"" WHERE DocNumber = '3001'")(0))
        ' A file added at midnight (Time 0) shows no time, so its row cannot be saved: the error shows.
        Query("UPDATE """ & Syletor & """.""SCANDOCS_SBODEMO"" SET Time = 0 WHERE DocNumber = '3001'")
        ' Editing the row triggers the save that fails on the missing time.
        sOut = Run(sDir, Invoice & "click F_1 docs_btn" & vbLf & "type ScanDocs doc_grid[Description,0] ""midnight""" & vbLf)
        Assert.Contains("[SAP status error] Error: Input string was not in a correct format", sOut)
    End Sub

    <Fact>
    Public Sub AddFileTakesTheDialogAndTheDescription()
        Scans()
        Dim sNew As String = Path.Combine(sDir, "contract.pdf")
        File.WriteAllBytes(sNew, SmallPdf())
        Dim sShare As String = Path.Combine(sDir, "share")
        Directory.CreateDirectory(sShare)
        ' AllowFolderLink is set to '0' and ToShare turned on; the share folder itself is read
        ' from the default row.
        Settings("AllowFolderLink = '0', ToShare = 'Y'")
        Query("UPDATE " & Syletor & ".SMADSET_" & Company & " SET ShrFldr = ? WHERE UserName = 'default'", sShare)
        ' RunAnswering types the new file's path into the "Add Document" dialog and presses Enter.
        Dim sOut As String = RunAnswering(sDir, Invoice & "menu mnuDocs_F_1" & vbLf & "click ScanDocs add" & vbLf & "type inputbox desc Contract" & vbLf &
                                 "type inputbox rems ""first page""" & vbLf & "click inputbox adddesc" & vbLf & "show ScanDocs" & vbLf, "Add Document", sNew)
        ' ToShare is set back before the asserts, so a failing assert cannot leave it on.
        Settings("ToShare = '0'")
        ' copied to the share folder, under the path the add-on writes (with its "\")
        Assert.Contains(sShare & "\contract.pdf | חשבוניות מס | first page | Contract", sOut)
        Assert.True(File.Exists(Path.Combine(sShare, "contract.pdf")))
        ' The row is looked up by the stored path, which is joined with "\".
        Assert.Equal("Contract", Query("SELECT Description FROM """ & Syletor & """.""SCANDOCS_SBODEMO"" WHERE Path = ?", sShare & "\contract.pdf")(0))
    End Sub

    <Fact>
    Public Sub EmailListsTheContactsAndSendWritesTheMail()
        Dim sPdf As String = Scans()
        ' To is ticked on contact 0 and CC on contact 1. BCC on contact 1 is clicked twice.
        Dim sOut As String = Run(sDir, Invoice & "menu mnuDocs_F_1" & vbLf & "click ScanDocs email" & vbLf & "show EmailForm" & vbLf &
                                 "click EmailForm c_grid[To,0]" & vbLf & "click EmailForm c_grid[CC,1]" & vbLf &
                                 "click EmailForm c_grid[BCC,1]" & vbLf & "click EmailForm c_grid[BCC,1]" & vbLf & "click EmailForm send" & vbLf)
        Assert.Contains("Moshe Cohen | moshe@cohen-building.example", sOut)
        ' The test's folder is new, so the first mail file is the one Send wrote.
        Dim mail As String = File.ReadAllText(Directory.GetFiles(Path.Combine(sDir, "outbox"))(0))
        Assert.Contains("To: moshe@cohen-building.example", mail)
        Assert.Contains("CC: rina@cohen-building.example", mail)
        ' a box ticked and unticked again adds no one
        Assert.Matches("(?m)^BCC: $", mail)
        Assert.Contains("Attachment: " & sPdf, mail)
    End Sub

    <Fact>
    Public Sub SignStartsSignPDFForEachFileAndCountsTheSigns()
        Dim sPdf As String = Scans()
        ' signservice.py was copied from bin into the test's folder. It is started here, before
        ' the add-on, with the argument 0.
        Using service As Process = Process.Start(New ProcessStartInfo("python3", """" & Path.Combine(sDir, "signservice.py") & """ 0") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Try
                ' ReadLine waits for the service's first line; the text after its last ":" is the
                ' port.
                Dim sPort As String = service.StandardOutput.ReadLine().Split(":"c).Last()
                ' The port is bound as an integer, and SignerPath points at the copied
                ' SignPDF.exe.
                Settings("IP = '127.0.0.1', Port = ?, Channel = 'chan-1', SignerPath = ?", CInt(sPort), Path.Combine(sDir, "SignPDF.exe"))
                ' no row selected: the invoice's file and the delivery's (linked) are both signed
                Dim sOut As String = Run(sDir, Invoice & "menu mnuDocs_F_1" & vbLf & "click ScanDocs Show" & vbLf & "click ScanDocs sign" & vbLf & "show ScanDocs" & vbLf)
                Assert.Contains(sPdf & " successfully signed.", sOut)
                Assert.Contains("Sign process completed for 2 documents. 2 signed successfully, 0 failed.", sOut)
                Assert.Contains("sign: button """" image=upsign.png", sOut)
                ' Both rows hold 1, so the order of the returned rows does not matter.
                Assert.Equal({"1", "1"}, Query("SELECT Signs FROM """ & Syletor & """.""SCANDOCS_SBODEMO"" WHERE DocNumber IN ('3001', '2001')"))
                ' The signed file was changed in place and now holds a signature object.
                Assert.Contains("/Type /Sig", File.ReadAllText(sPdf))
            Finally
                ' Kill runs in Finally, so the service stops even when an assert fails.
                service.Kill()
            End Try
        End Using
    End Sub
    <Fact>
    Public Sub DeleteRowsAndFilesRemovesTheRowAndTheFile()
        Dim sPdf As String = Scans()
        ' Deletion of files is allowed only while this flag is 'Y', and it is set back right after
        ' the run.
        Settings("AllowDeleteFiles = 'Y'")
        ' The grid is shown without Show, so it lists only the invoice's file. After that one row
        ' is deleted, the grid is empty.
        Dim sOut As String = Run(sDir, Invoice & "menu mnuDocs_F_1" & vbLf & "click ScanDocs doc_grid[Path,0]" & vbLf & "answer 2" & vbLf & "click ScanDocs delete" & vbLf & "show ScanDocs" & vbLf)
        Settings("AllowDeleteFiles = '0'")
        Assert.Contains("doc_grid: grid 0 rows", sOut)
        Assert.False(File.Exists(sPdf))
        ' Both the stored row and the file on disk are gone.
        Assert.Empty(Query("SELECT Code FROM """ & Syletor & """.""SCANDOCS_SBODEMO"" WHERE DocNumber = '3001'"))
    End Sub
End Class
