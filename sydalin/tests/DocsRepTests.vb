' Documents Report (DocsRep: the documents that have no scanned file) and Signs Report (SignsRep),
' on the demo company's documents with scanned files of our own.
Public Class DocsRepTests
    Inherits AddInTest
    Private ReadOnly sDir As String = NewFolder()

    ' Scanned: invoice 3002, and the vendor invoices 8001 (2 signs) and 8002 (unsigned). The report
    ' defaults go back to one type, the deliveries (grid row 1), before each test.
    Public Sub New()
        Dim sTable As String = Syletor & ".SCANDOCS_" & Company
        Query("DELETE FROM " & sTable)
        For Each r In {({"3002", "OINV", "0"}), ({"8001", "OPCH", "2"}), ({"8002", "OPCH", "0"})}
            Query("INSERT INTO " & sTable & " (DocNumber, DocTable, Remarks, Description, Path, Signs) VALUES (?, ?, 'r', 'd', ?, ?)", r(0), r(1), "f" & r(0) & ".pdf", CInt(r(2)))
        Next
        Query("UPDATE " & Syletor & ".SMADSET_" & Company & " SET RepDocType = 'תעודות משלוח', ByDate = '0', ByNum = '0', RepDocStatus = '0'")
    End Sub

    ' Invoices alone (grid row 2), then deliveries alone, sorted by the Comments title (2002 has none).
    <Fact>
    Public Sub OneTypeListsItsDocumentsWithoutScansAndSortsByAColumnTitle()
        Dim sOut As String = Run(sDir, "menu DocsRep" & vbLf & "click DocsRep gridTypes[Check,1]" & vbLf & "click DocsRep gridTypes[Check,2]" & vbLf &
                                 "click DocsRep Perform" & vbLf & "show DocsRep" & vbLf &
                                 "click DocsRep gridTypes[Check,2]" & vbLf & "click DocsRep gridTypes[Check,1]" & vbLf & "click DocsRep Perform" & vbLf &
                                 "dblclick DocsRep doc_grid[Comments,-1]" & vbLf & "show DocsRep" & vbLf)
        Dim sFirst As String = sOut.Substring(0, sOut.IndexOf("> click DocsRep gridTypes[Check,2]", sOut.IndexOf("> show")))
        Assert.Contains("Found 2 Documents", sFirst)
        Dim lst = Rows(sFirst, "DocsRep")
        Assert.Equal(2, lst.Count)
        Assert.Contains("| 3001 |", lst(0)) : Assert.Contains("| 3003 |", lst(1))
        lst = Rows(sOut, "DocsRep")
        Assert.Equal(2, lst.Count)
        Assert.Contains("| 2002 |", lst(0)) : Assert.Contains("| 2001 |", lst(1))
    End Sub

    ' Orders (row 0) and opportunities (row 27) with the deliveries; Delete with no row selected
    ' drops none; a number opens its order; Delete drops the selected row; OK keeps the types as the
    ' defaults.
    <Fact>
    Public Sub SeveralTypesAreListedTogetherOpenDeleteAndOKSavesTheDefaults()
        Dim sOut As String = Run(sDir, "menu DocsRep" & vbLf & "click DocsRep gridTypes[Check,0]" & vbLf & "click DocsRep gridTypes[Check,27]" & vbLf & "click DocsRep Perform" & vbLf & "click DocsRep Delete" & vbLf & "show DocsRep" & vbLf &
                                 "menuform 2050 139" & vbLf & "dblclick DocsRep doc_grid[DocNum,1]" & vbLf & "show" & vbLf &
                                 "click DocsRep doc_grid[DocNum,1]" & vbLf & "click DocsRep Delete" & vbLf & "show DocsRep" & vbLf & "click DocsRep OK" & vbLf)
        Dim sFirst As String = sOut.Substring(0, sOut.IndexOf("> menuform"))
        Dim lst = Rows(sFirst, "DocsRep")
        Assert.Equal(5, lst.Count)
        Assert.Contains("| 1001 |", lst(0)) : Assert.Contains("| הזמנות", lst(0))
        Assert.Contains("| 1002 |", lst(1)) : Assert.Contains("| 2001 |", lst(2)) : Assert.Contains("| תעודות משלוח", lst(3))
        Assert.Contains("| 1 | Furniture for the second branch |", lst(4)) : Assert.Contains("| הזדמנות מכירה", lst(4))
        Dim sForm As String = sOut.Substring(sOut.IndexOf("[form ", sOut.IndexOf("> dblclick")))
        Assert.StartsWith("[form F_1] type=139", sForm)
        Assert.Contains("mode=fm_FIND_MODE", sForm.Substring(0, sForm.IndexOf(vbLf)))
        Assert.Contains("8: edit ""1002""", sForm)
        lst = Rows(sOut, "DocsRep")
        Assert.Equal(4, lst.Count)
        Assert.DoesNotContain(lst, Function(l) l.Contains("| 1002 |"))
        Assert.Equal("הזמנות|תעודות משלוח|הזדמנות מכירה", Query("SELECT RepDocType FROM " & Syletor & ".SMADSET_" & Company & " WHERE UserName = 'manager'").Single())
    End Sub

    ' Deliveries with the vendor invoices (row 12, whose columns the query names with their table),
    ' numbers 2002 to 9000: delivery 2002 (the vendor invoices have files).
    <Fact>
    Public Sub SeveralTypesWithAPurchaseTypeAreFilteredByNumber()
        Dim sOut As String = Run(sDir, "menu DocsRep" & vbLf & "click DocsRep gridTypes[Check,12]" & vbLf & "click DocsRep Check2" & vbLf &
                                 "type DocsRep Text3 2002" & vbLf & "type DocsRep Text4 9000" & vbLf & "click DocsRep Perform" & vbLf & "show DocsRep" & vbLf)
        Dim lst = Rows(sOut, "DocsRep")
        Assert.Single(lst)
        Assert.Contains("| 2002 |", lst(0))
    End Sub

    ' The save dialog is a Windows Forms window: xdotool types the file name into it.
    <Fact>
    Public Sub ExportWritesTheListAsCsv()
        Dim sCsv As String = Path.Combine(sDir, "rep.csv")
        RunAnswering(sDir, "menu DocsRep" & vbLf & "click DocsRep Perform" & vbLf & "click DocsRep Export" & vbLf, "Save", sCsv)
        Dim lines = File.ReadAllLines(sCsv)
        Assert.Equal(3, lines.Length)
        Assert.Equal("Row,DocNum,DocDate,CardName,CardCode,SlpName,TrnspName,Address,Comments,", lines(0).TrimStart(ChrW(&HFEFF)))
        Assert.StartsWith("1,2001,10/03/2024,Cohen Building Ltd,C20000,", lines(1))
    End Sub

    ' All vendors (the total follows the ticks), then only the documents with 2 signs.
    <Fact>
    Public Sub SignsReportListsTheSignsOfTheVendorsDocuments()
        Dim sOut As String = Run(sDir, "menu SignsRep" & vbLf & "click SignsRep Perform" & vbLf & "show SignsRep" & vbLf &
                                 "click SignsRep doc_grid[Sel,0]" & vbLf & "show SignsRep" & vbLf & "click SignsRep optSigns" & vbLf & "type SignsRep txtSigns 2" & vbLf & "click SignsRep Perform" & vbLf & "show SignsRep" & vbLf)
        Dim sFirst As String = sOut.Substring(0, sOut.IndexOf("> click SignsRep doc_grid"))
        Dim lst = Rows(sFirst, "SignsRep")
        Assert.Equal(2, lst.Count)
        Assert.Contains("| V10000 |", lst(0)) : Assert.Contains("| INV-5531 | 8001 |", lst(0)) : Assert.Contains("| 2 |", lst(0))
        Assert.Contains("| V20000 |", lst(1)) : Assert.Contains("| 8002 |", lst(1))
        Assert.Contains("Total: Documents 2, Number of signs 2", sFirst)
        ' the total once the tick of 8001 (2 signs) is off
        Assert.Contains("Total: Documents 1, Number of signs 0", sOut.Substring(sOut.IndexOf("> click SignsRep doc_grid")))
        lst = Rows(sOut, "SignsRep")
        Assert.Single(lst)
        Assert.Contains("| 8001 |", lst(0))
    End Sub
End Class
