' User Documents (ClientRep), Project Documents (ProjectRep) and Customer documents collection
' (DocCol) reports, on the demo company's documents with scanned files of our own.
Public Class ClientRepTests
    Inherits AddInTest
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own folder of
    ''' programs and settings file, which AddInTest's Dispose removes when the test ends.
    ''' </summary>
    Private ReadOnly sDir As String = NewFolder()

    ' Scanned files on invoices 3002 (C30000) and 3003 (C40000), delivery 2001 (C20000), order 1002
    ' (C30000) and journal entry 1 (C20000, project 1001/24).
    Public Sub New()
        ' With the default schema this is SYLETOR.SCANDOCS_SBODEMO; SYDALIN_TEST_SCHEMA replaces
        ' the schema part.
        Dim sTable As String = Syletor & ".SCANDOCS_" & Company
        ' Emptying the table first leaves exactly the five rows below, whatever an earlier test or
        ' class inserted into the shared schema.
        Query("DELETE FROM " & sTable)
        ' Each entry is the document number, its table, the file name and the description; "seq 7"
        ' and "seq 9" are the descriptions that the sequence check reads.
        For Each r In {({"3002", "OINV", "inv3002.pdf", "seq 7"}), ({"3003", "OINV", "inv3003.txt", "seq 9"}),
                        ({"2001", "ODLN", "dln2001.pdf", ""}), ({"1002", "ORDR", "rdr1002.pdf", ""}), ({"1", "OJDT", "jdt1.pdf", ""})}
            Dim sFile As String = Path.Combine(sDir, r(2))
            ' Only a PDF header line is written, even into the .txt file; the reports only need
            ' the file to exist at the stored path.
            File.WriteAllText(sFile, "%PDF-1.4" & vbLf)
            ' The four "?" are bound in the order of the values: DocNumber, DocTable, Description
            ' (r(3)), then Path; Remarks and Signs are fixed.
            Query("INSERT INTO " & sTable & " (DocNumber, DocTable, Remarks, Description, Path, Signs) VALUES (?, ?, 'r', ?, ?, 0)", r(0), r(1), r(3), sFile)
        Next
    End Sub

    ''' <summary>
    ''' The script several tests start with: type 133 in the type combo, clients C30000 and C40000
    ''' picked in the grid, then Perform, which lists invoices 3002 and 3003.
    ''' </summary>
    Private Const Invoices As String = "menu ClientRep" & vbLf & "combo ClientRep cmbType 133" & vbLf & "click ClientRep cmbType" & vbLf &
        "cfl ClientRep grClients[CardCode,0] C30000 C40000" & vbLf & "click ClientRep Perform" & vbLf

    ' The Path title sorts by path (DESC), where the client code would put 3003 first.
    <Fact>
    Public Sub ChosenClientsInvoicesAreListedAndSortedByAColumnTitle()
        ' Only the stored path changes. Both paths share sDir, so descending order compares
        ' "inv3002.pdf" with "a-inv3003.txt": "i" sorts after "a", so 3002 comes first. Sorting by
        ' number would put 3003 first.
        Query("UPDATE " & Syletor & ".SCANDOCS_" & Company & " SET Path = ? WHERE DocNumber = '3003'", Path.Combine(sDir, "a-inv3003.txt"))
        ' Row -1 is the column title. The list is shown before and after the double-click so that
        ' both orders can be checked.
        Dim sOut As String = Run(sDir, Invoices & "show ClientRep" & vbLf & "dblclick ClientRep doc_grid[Path,-1]" & vbLf & "show ClientRep" & vbLf)
        ' Rows reads the last show in the text it gets. Cutting the output at the echoed
        ' double-click makes it read the first show.
        Dim sFirst As String = sOut.Substring(0, sOut.IndexOf("> dblclick"))
        Assert.Contains("Found 2 Documents", sFirst)
        Dim lst = Rows(sFirst, "ClientRep")
        Assert.Equal(2, lst.Count)
        Assert.Contains("inv3002.pdf", lst(0)) : Assert.Contains("| 3002 |", lst(0)) : Assert.Contains("C30000", lst(0))
        Assert.Contains("| 3003 |", lst(1))
        ' The whole output ends with the show after sorting, so these rows are in Path order. 3002
        ' stays first only because its path sorts later.
        lst = Rows(sOut, "ClientRep")
        Assert.Contains("| 3002 |", lst(0))
        Assert.Contains("| 3003 |", lst(1))
    End Sub

    <Fact>
    Public Sub DeliveriesAndOrdersOfAllClientsAreListedTogetherWithOrWithoutFiles()
        ' The first Perform lists only documents with files. Check3 is ticked before the second
        ' Perform, which also brings in the documents without files.
        Dim sOut As String = Run(sDir, "menu ClientRep" & vbLf & "combo ClientRep cmbType 0" & vbLf & "click ClientRep cmbType" & vbLf &
                                 "click ClientRep Check2" & vbLf & "click ClientRep Perform" & vbLf & "show ClientRep" & vbLf &
                                 "click ClientRep Check3" & vbLf & "click ClientRep Perform" & vbLf & "show ClientRep" & vbLf)
        ' The output is cut at the Check3 click so that Rows reads the show of the first Perform.
        Dim lst = Rows(sOut.Substring(0, sOut.IndexOf("> click ClientRep Check3")), "ClientRep")
        Assert.Equal(2, lst.Count)
        Assert.Contains("dln2001.pdf", lst(0)) : Assert.Contains("C20000", lst(0))
        Assert.Contains("rdr1002.pdf", lst(1)) : Assert.Contains("C30000", lst(1))
        ' with the documents that have no file: order 1001 and delivery 2002
        lst = Rows(sOut, "ClientRep")
        ' The four rows are delivery 2001 and order 1002 with files, plus order 1001 and delivery
        ' 2002 without.
        Assert.Equal(4, lst.Count)
        ' Order 1001 heads the list, and its path cell and two later cells are empty because it
        ' has no file.
        Assert.Matches("^   0 \| 1 \|  \| [^|]+\|  \|  \| 1001 \|", lst(0))
    End Sub

    <Fact>
    Public Sub TheStatusFilterHoldsForDocumentsWithoutFiles()
        ' Unlike Invoices, no client is picked and cmbType is not clicked; the status combo limits
        ' the list to open invoices.
        Dim sOut As String = Run(sDir, "menu ClientRep" & vbLf & "combo ClientRep cmbType 133" & vbLf & "click ClientRep Check2" & vbLf &
                                 "click ClientRep Check3" & vbLf & "combo ClientRep cmbStatus Open" & vbLf & "click ClientRep Perform" & vbLf & "show ClientRep" & vbLf)
        ' the closed invoices 3001 and 3004 stay out
        Dim lst = Rows(sOut, "ClientRep")
        ' Only the two open invoices remain, and both have files.
        Assert.Equal(2, lst.Count)
        Assert.Contains("| 3002 |", lst(0)) : Assert.Contains("| 3003 |", lst(1))
    End Sub

    <Fact>
    Public Sub DoubleClickOnADocumentNumberFindsItInItsForm()
        ' Document Number row 1 is invoice 3003, the second row of the Invoices list.
        Dim sOut As String = Run(sDir, Invoices & "menuform 2053 133" & vbLf & "dblclick ClientRep ""doc_grid[Document Number,1]""" & vbLf & "show" & vbLf)
        ' The double-click opens the invoice form, and the final bare show prints it last, so the
        ' last "[form " starts that form.
        Dim sForm As String = sOut.Substring(sOut.LastIndexOf("[form "))
        Assert.Contains("type=133", sForm)
        Assert.Contains("mode=fm_FIND_MODE", sForm)
        ' Field 8 holds the document number, as in the invoice scripts of the ScanDocs tests.
        Assert.Contains("8: edit ""3003""", sForm)
    End Sub

    <Fact>
    Public Sub PrintAndMergedPdfEndAtTheLicenceCheck()
        ' Print and Specpdf each reach the licence check once.
        Dim sOut As String = Run(sDir, Invoices & "click ClientRep Print" & vbLf & "wait 1500" & vbLf & "click ClientRep Specpdf" & vbLf)
        ' The merged PDF joins the listed files in grid order, comma-separated.
        Assert.Contains("Try to join selected documents : " & Path.Combine(sDir, "inv3002.pdf") & "," & Path.Combine(sDir, "inv3003.txt"), sOut)
        ' Splitting on the message gives one more piece than there are occurrences, so this
        ' asserts exactly two: one from Print and one from Specpdf.
        Assert.Equal(2, sOut.Split({"QuickPDF not licensed"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub EmailAttachesTheListedFiles()
        Run(sDir, Invoices & "click ClientRep Email" & vbLf)
        ' Single fails unless exactly one mail file is in the outbox; the test's folder is new, so
        ' any mail there comes from this run.
        Dim sMail As String = File.ReadAllText(Directory.GetFiles(Path.Combine(sDir, "outbox")).Single())
        Assert.Contains("Attachment: " & Path.Combine(sDir, "inv3002.pdf"), sMail)
        Assert.Contains("Attachment: " & Path.Combine(sDir, "inv3003.txt"), sMail)
    End Sub

    <Fact>
    Public Sub CheckSequenceShowsTheNumbersOfTheDescriptions()
        Dim sOut As String = Run(sDir, Invoices & "click ClientRep chkseq" & vbLf & "show chkseq" & vbLf)
        ' The range and gap come from the numbers in the descriptions "seq 7" and "seq 9".
        Assert.Contains("From number: 7    To number: 9", sOut)
        Assert.Contains("Missing numbers: 8", sOut)
    End Sub

    ' The save dialog is a Windows Forms window: xdotool types the file name into it.
    <Fact>
    Public Sub ExportWritesTheListAsCsv()
        Dim sCsv As String = Path.Combine(sDir, "rep.csv")
        RunAnswering(sDir, Invoices & "click ClientRep Export" & vbLf, "Save", sCsv)
        ' The three lines are the header and the two invoices.
        Dim lines = File.ReadAllLines(sCsv)
        Assert.Equal(3, lines.Length)
        ' A leading U+FEFF byte order mark is removed before the header is compared.
        Assert.StartsWith("#,Path,Date,Description,Remarks,Document Number,", lines(0).TrimStart(ChrW(&HFEFF)))
        Assert.Contains(Path.Combine(sDir, "inv3002.pdf") & ",", lines(1))
    End Sub

    <Fact>
    Public Sub ProjectDocumentsListJournalEntriesAndMailTheirFiles()
        Dim sOut As String = Run(sDir, "menu ProjectRep" & vbLf & "click ProjectRep Perform" & vbLf & "show ProjectRep" & vbLf &
                                 "click ProjectRep Print" & vbLf & "wait 1500" & vbLf & "click ProjectRep Email" & vbLf)
        Dim lst = Rows(sOut, "ProjectRep")
        ' Journal entry 1 is the only OJDT row, so Perform with no filter lists one row.
        Assert.Single(lst)
        Assert.StartsWith("   0 | " & Path.Combine(sDir, "jdt1.pdf") & " |", lst(0))
        Assert.Contains("QuickPDF not licensed", sOut)
        ' The test's folder is new, so the outbox holds only this run's mail.
        Dim sMail As String = File.ReadAllText(Directory.GetFiles(Path.Combine(sDir, "outbox")).Single())
        Assert.Contains("Attachment: " & Path.Combine(sDir, "jdt1.pdf"), sMail)
        ' With journal entry 2's file, the Path title sorts by path (DESC), not by number, and a
        ' description with a comma is exported quoted.
        Query("UPDATE " & Syletor & ".SCANDOCS_" & Company & " SET Description = 'one, two' WHERE DocTable = 'OJDT'")
        ' Descending path order compares "jdt1.pdf" with "a-jdt2.pdf": "j" sorts after "a", so
        ' entry 1 stays above entry 2 even though its number is lower.
        Query("INSERT INTO " & Syletor & ".SCANDOCS_" & Company & " (DocNumber, DocTable, Remarks, Description, Path, Signs) VALUES ('2', 'OJDT', 'r', 'd', ?, 0)", Path.Combine(sDir, "a-jdt2.pdf"))
        Dim sCsv As String = Path.Combine(sDir, "proj.csv")
        ' This run needs RunAnswering because Export opens the Save dialog, into which proj.csv is
        ' typed.
        sOut = RunAnswering(sDir, "menu ProjectRep" & vbLf & "click ProjectRep Perform" & vbLf & "dblclick ProjectRep doc_grid[Path,-1]" & vbLf &
                            "show ProjectRep" & vbLf & "click ProjectRep Export" & vbLf, "Save", sCsv)
        lst = Rows(sOut, "ProjectRep")
        Assert.Contains("jdt1.pdf", lst(0)) : Assert.Contains("a-jdt2.pdf", lst(1))
        Assert.StartsWith(Path.Combine(sDir, "jdt1.pdf") & ",20/03/2024,""one, two"",r,1,", File.ReadAllLines(sCsv)(1))
    End Sub

    ' The collection's outer query names its columns in Hebrew, as the Hebrew client's captions are.
    <Fact>
    Public Sub CustomerCollectionListsAllDocumentsOfTheChosenClientAndSortsThem()
        ' This runs with the Hebrew language, so the double-click names the Hebrew number column.
        Dim sOut As String = Run(sDir, "menu DocCol" & vbLf & "cfl DocCol Button C30000" & vbLf & "click DocCol Perform" & vbLf & "show DocCol" & vbLf &
                                 "click DocCol Print" & vbLf & "wait 1500" & vbLf & "dblclick DocCol doc_grid[מספר,-1]" & vbLf &
                                 "click DocCol Perform" & vbLf & "show DocCol" & vbLf, "ln_Hebrew")
        ' Before the sort, both C30000 documents with files are listed in either order, which is
        ' why the asserts here do not depend on row positions.
        Dim lst = Rows(sOut.Substring(0, sOut.IndexOf("> dblclick")), "DocCol")
        Assert.Equal(2, lst.Count)
        Assert.Contains(lst, Function(l) l.Contains("inv3002.pdf"))
        Assert.Contains(lst, Function(l) l.Contains("rdr1002.pdf"))
        Assert.Contains("QuickPDF not licensed", sOut)
        ' sorted by the number (מספר), descending, and still after a second Perform
        lst = Rows(sOut, "DocCol")
        ' After the descending sort, 3002 comes before 1002.
        Assert.Contains("| 3002 |", lst(0)) : Assert.Contains("| 1002 |", lst(1))
    End Sub
End Class
