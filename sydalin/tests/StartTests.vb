Imports sydalin

' The add-on's start: first start with the DB dialog, and a start with its settings file.
Public Class StartTests
    Inherits AddInTest
    <Fact>
    Public Sub FirstStartOpensTheDBDialogAndItsOKWritesTheSettingsFile()
        ' False gives a folder in which the start opens the DB dialog, as the asserts below check.
        Dim sDir As String = NewFolder(False)
        Dim sOut As String = Run(sDir, "forms" & vbLf & DBDialogScript() & "show dbinp" & vbLf & "click dbinp OK" & vbLf)
        Assert.Contains("dbinp type=dbinp", sOut)
        ' The password is masked with one star per character: "hana" has four.
        Assert.Contains("txt4: edit ""****""", sOut)
        Dim sIni As String = File.ReadAllText(Path.Combine(sDir, "smadardb.ini"))
        Assert.Contains("DBType=HANA", sIni)
        Assert.Contains("InitialCatalog=" & Syletor, sIni)
        ' Splitting on both CR and LF with empty entries removed handles either line ending;
        ' Substring(9) drops the nine characters of "Password=".
        Dim sPass As String = sIni.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).First(Function(l) l.StartsWith("Password=")).Substring(9)
        ' The file holds the password encrypted, and only decrypting it gives back "hana".
        Assert.Equal("hana", SBOHandler.Decrypt(sPass))
        Assert.Contains("Syletor module was successfully loaded!", sOut)
    End Sub

    <Fact>
    Public Sub StartWithTheSettingsFileCreatesTheTablesAndTheMenu()
        Dim sOut As String = Run(NewFolder(), "menu ScanDocs" & vbLf & "forms" & vbLf)
        Assert.Contains("menu created successfully or exists", sOut)
        Assert.DoesNotContain("dbinp", sOut)
        Assert.Contains("ScanDocs type=ScanDocs", sOut)
        ' SYS.M_TABLES is HANA's catalog of tables, filtered here to the Syletor schema.
        Dim tables = Query("SELECT TABLE_NAME FROM SYS.M_TABLES WHERE SCHEMA_NAME = ?", Syletor)
        Assert.Contains("SCANDOCS_" & Company, tables)
        Assert.Contains("SMADSET_" & Company, tables)
    End Sub
End Class
