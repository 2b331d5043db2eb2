Imports System.Text.RegularExpressions

' The settings form (menu ConfTab, form SmadSet) and Test Queries (menu TestQuery), as a user runs
' them in the SAP client's console.
Public Class SettingsTests
    Inherits AddInTest
    ''' <summary>
    ''' The per-company settings table in the Syletor schema; every test here reads and writes its
    ''' 'default' row, so they all share that row's state.
    ''' </summary>
    Private ReadOnly sTable As String = Syletor & ".SMADSET_" & Company

    ' A settings folder, with the shared password cleared (the form opens unlocked), no hidden buttons and AddDesc off.
    Private Function Folder() As String
        Dim sDir As String = NewFolder()
        ' The default row is reset after the folder is made, so each test starts from the same
        ' password, hidden-button and AddDesc values whatever an earlier test saved.
        Query("UPDATE " & sTable & " SET Pass = NULL, FormsHideButtons = '', AddDesc = '0' WHERE UserName = 'default'")
        Return sDir
    End Function

    Private Function DefaultRow(ByVal sColumn As String) As String
        ' Single() throws unless exactly one default row exists, so a missing or duplicated row
        ' fails the test.
        Return Query("SELECT " & sColumn & " FROM " & sTable & " WHERE UserName = 'default'").Single()
    End Function

    <Fact>
    Public Sub SaveWritesTheGridTheShareFolderAndTheCheckBoxesAndAddAddsARow()
        Dim sDir As String = Folder()
        Dim sPath As String = "/xml/" & Guid.NewGuid().ToString("N")
        ' The same path goes into grid cell PathToXML of row 0 and into the share field; click 1
        ' saves, then add appends a row before the form is shown and cancelled.
        Dim sOut As String = Run(sDir, "menu ConfTab" & vbLf & "type SmadSet Matrix1[PathToXML,0] " & sPath & vbLf &
            "type SmadSet share " & sPath & vbLf & "click SmadSet adddesc" & vbLf & "click SmadSet 1" & vbLf &
            "click SmadSet add" & vbLf & "show SmadSet" & vbLf & "click SmadSet Cancel" & vbLf & "forms" & vbLf)
        Assert.Equal(sPath, DefaultRow("PathToXML"))
        Assert.Equal(sPath, DefaultRow("ShrFldr"))
        ' Folder set AddDesc to '0', so "Y" proves the ticked box was saved.
        Assert.Equal("Y", DefaultRow("AddDesc"))
        ' The row made by add has a NULL user name, which COALESCE turns into the empty string
        ' this looks for.
        Assert.Contains("", Query("SELECT COALESCE(UserName, '') FROM " & sTable))
        ' The pattern accepts 2 to 9 rows, so the grid must have grown past the single default
        ' row.
        Assert.Matches("Matrix1: grid [2-9] rows", sOut)
        ' The forms listing comes after Cancel, so SmadSet must no longer be open.
        Assert.DoesNotContain("SmadSet type=SmadSet", sOut)
    End Sub

    <Fact>
    Public Sub HideButtonsRowsAreSavedAndDeleted()
        Dim sDir As String = Folder()
        ' add2 appends a row to Matrix2, the combos pick user default and form 139, and click 1
        ' saves.
        Run(sDir, "menu ConfTab" & vbLf & "click SmadSet add2" & vbLf & "combo SmadSet Matrix2[UserName,0] default" & vbLf &
            "combo SmadSet Matrix2[FormName,0] 139" & vbLf & "click SmadSet 1" & vbLf)
        Assert.Equal("139", DefaultRow("FormsHideButtons"))
        ' A second run selects row 0 and deletes it, which must empty both the column and the
        ' grid.
        Dim sOut As String = Run(sDir, "menu ConfTab" & vbLf & "click SmadSet Matrix2[UserName,0]" & vbLf & "click SmadSet delete2" & vbLf & "show SmadSet" & vbLf)
        Assert.Equal("", DefaultRow("FormsHideButtons"))
        Assert.Contains("Matrix2: grid 0 rows", sOut)
    End Sub

    <Fact>
    Public Sub ChangedPasswordLocksTheFormAndOnlyTheRightLoginUnlocksIt()
        Dim sDir As String = Folder()
        ' After the password becomes abc, the form is reopened and add is clicked twice: once
        ' before any login and once after the wrong login with abd; only then is abc entered.
        Dim sOut As String = Run(sDir, "menu ConfTab" & vbLf & "click SmadSet ch_pass" & vbLf & "type passinp new1 abc" & vbLf &
            "type passinp new2 abc" & vbLf & "show passinp" & vbLf & "click passinp pass" & vbLf & "close SmadSet" & vbLf &
            "menu ConfTab" & vbLf & "click SmadSet add" & vbLf & "type SmadSet pass abd" & vbLf & "click SmadSet login" & vbLf &
            "click SmadSet add" & vbLf & "click SmadSet pass" & vbLf & "type SmadSet pass abc" & vbLf & "click SmadSet login" & vbLf & "show SmadSet" & vbLf)
        Assert.Contains("new1: edit ""***""", sOut)
        Assert.Contains("Password successfully changed", sOut)
        Assert.Equal("abc", DefaultRow("Pass"))
        Assert.Contains("item add on SmadSet is disabled", sOut)
        Assert.Contains("Login is failed", sOut)
        ' Exactly two disabled messages means add was blocked before login and after the failed
        ' one, but not after the right login.
        Assert.Equal(2, Regex.Matches(sOut, "item add on SmadSet is disabled").Count)
        Assert.Contains("pass: edit ""***""", sOut)
        ' Carriage returns are removed so the match holds whichever line ending the output uses.
        Assert.Contains("add: button ""Add""" & vbLf, sOut.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub ExportWritesTheUsersAndImportSetsTheirPaths()
        Dim sDir As String = Folder()
        Dim sCsv As String = Path.Combine(sDir, "in.csv")
        ' Three lines: default with both paths, nobody with no paths, and dana with both paths.
        File.WriteAllText(sCsv, "default,/in/send,/in/xml" & vbLf & "nobody" & vbLf & "dana,/in/dsend,/in/dxml" & vbLf)
        ' The last two arguments pair a prompt text with the reply given to it, here the export
        ' file path.
        RunAnswering(sDir, "menu ConfTab" & vbLf & "click SmadSet Export" & vbLf, "Users list file", Path.Combine(sDir, "out.csv"))
        Assert.Contains("default,", File.ReadAllText(Path.Combine(sDir, "out.csv")))
        ' Deleting dana first means the row checked below can only come from the import.
        Query("DELETE FROM " & sTable & " WHERE UserName = 'dana'")
        Dim sOut As String = RunAnswering(sDir, "menu ConfTab" & vbLf & "click SmadSet import" & vbLf, "Users list file", sCsv)
        Assert.DoesNotContain("Error", sOut)
        Assert.Equal({"/in/dxml"}, Query("SELECT PathToXML FROM " & sTable & " WHERE UserName = 'dana'"))
        ' The second field of a line goes to PathToSendXML and the third to PathToXML.
        Assert.Equal("/in/send", DefaultRow("PathToSendXML"))
        Assert.Equal("/in/xml", DefaultRow("PathToXML"))
    End Sub

    ' Scanned files linked to a card (C30000) and an item (S001) by code are linked by DocEntry after.
    <Fact>
    Public Sub UpdateLinksReplacesCardAndItemCodesWithTheirDocEntry()
        Dim sDir As String = Folder()
        Dim sScans As String = Syletor & ".SCANDOCS_" & Company
        ' Earlier rows are cleared so the ordered query returns just these two.
        Query("DELETE FROM " & sScans & " WHERE DocTable IN ('OCRD', 'OITM')")
        Query("INSERT INTO " & sScans & " (DocNumber, DocTable, Path, Signs) VALUES (?, 'OCRD', 'c.pdf', 0), (?, 'OITM', 'i.pdf', 0)", "C30000", "S001")
        Assert.Contains("Items and Client Cards updated successfully", Run(sDir, "menu ConfTab" & vbLf & "click SmadSet upid" & vbLf))
        ' OCRD sorts before OITM, so "2" is the card's DocEntry and "3" the item's.
        Assert.Equal({"2", "3"}, Query("SELECT DocNumber FROM " & sScans & " WHERE DocTable IN ('OCRD', 'OITM') ORDER BY DocTable"))
    End Sub

    <Fact>
    Public Sub DBParametersOpensTheDBDialogWithTheSettings()
        Dim sOut As String = Run(Folder(), "menu ConfTab" & vbLf & "click SmadSet db" & vbLf & "show dbinp" & vbLf)
        Assert.Contains("txt2: edit """ & Company & """", sOut)
        Assert.Contains("stxt2: edit """ & Syletor & """", sOut)
    End Sub

    <Fact>
    Public Sub TestQueriesAskForThePasswordAndRunOnTheChosenDatabase()
        Dim sDir As String = Folder()
        ' The first login uses a wrong password and the second the right one; any prompt reading
        ' exactly OK is answered with an empty reply.
        Dim sOut As String = RunAnswering(sDir, "menu TestQuery" & vbLf & "type login pass_box 1234" & vbLf & "click login OK" & vbLf & "forms" & vbLf &
            "menu TestQuery" & vbLf & "type login pass_box 0267" & vbLf & "click login OK" & vbLf &
            "type TestQuery Query ""SELECT UserName FROM " & sTable & " WHERE UserName = 'default'""" & vbLf &
            "click TestQuery Run" & vbLf & "show TestQuery" & vbLf & "click TestQuery SAP" & vbLf &
            "type TestQuery Query ""SELECT 'sap' AS src""" & vbLf & "click TestQuery Run" & vbLf & "show TestQuery" & vbLf &
            "type TestQuery Query ""SELECT nosuch""" & vbLf & "click TestQuery Run" & vbLf, "^OK$", "")
        Assert.Contains("[SAP message] The password is wrong", sOut)
        ' Nothing is printed between forms and the next menu, so the wrong password left no form
        ' open.
        Assert.Matches("> forms\s+> menu TestQuery", sOut)
        Assert.Matches("Grid: grid 1 rows\s+\| UserName\s+0 \| default", sOut)
        ' This query runs after the SAP button switches the database it goes to.
        Assert.Matches("Grid: grid 1 rows\s+\| src\s+0 \| sap", sOut)
        ' the bad query is shown on the status bar and logged beside the add-on
        Assert.Matches("Error : .*nosuch", sOut)
        Assert.Contains("SQL Query : SELECT nosuch", File.ReadAllText(Path.Combine(sDir, "sydalin.exe.log")))
    End Sub
End Class
