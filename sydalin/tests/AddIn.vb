' All test classes share one Syletor schema: the settings rows and the SCANDOCS table. Run them one
' after another. In parallel, the first starts of a fresh schema each insert a "default" settings
' row, and the add-on's HANA settings load stops at the second one.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Runs the add-on as the SAP client starts it: bin/ copied to a fresh folder, the connection string
' on the command line, the user's actions (the SAP client stand-in's console) on standard input, and
' the company database on the HANA stand-in (stubs/hana/start.sh, started here if it is down).
Public Module AddIn
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../.."))
    Public ReadOnly Bin As String = Path.Combine(Root, "bin")
    Public Const Company As String = "SBODEMO"
    Public ReadOnly Syletor As String = If(Environment.GetEnvironmentVariable("SYDALIN_TEST_SCHEMA"), "SYLETOR")
    Public Const Server As String = "127.0.0.1:30015"
    Private sIni As String
    Private ReadOnly lstFolders As New List(Of String)

    ' Removes the folders that NewFolder made (again, should a later run have written into one), and
    ' the files that the add-on's images make beside them: written through GDI+, which keeps the
    ' "\" of a path, they are named "<folder>\<image>". Each test calls it when it ends (AddInTest).
    Public Sub RemoveFolders()
        Process.Start("bash", "-c ""rm -rf " & String.Join(" ", lstFolders.Select(Function(d) "'" & d & "'*")) & """").WaitForExit()
    End Sub

    Public Function ConnectionString(Optional ByVal sLang As String = "ln_English") As String
        Return "db=" & Company & ";user=manager;lang=" & sLang & ";odbc=DRIVER={HDBODBC};SERVERNODE=" & Server & ";UID=SYSTEM;PWD=hana;DATABASE=" & Company
    End Function

    ' The DB dialog's answers on the first start (HANA, both databases on the stand-in).
    Public Function DBDialogScript() As String
        Return "click dbinp HANA" & vbLf &
            "type dbinp txt1 " & Server & vbLf & "type dbinp txt2 " & Company & vbLf &
            "type dbinp txt3 SYSTEM" & vbLf & "type dbinp txt4 hana" & vbLf & "type dbinp txt5 01" & vbLf &
            "type dbinp stxt1 " & Server & vbLf & "type dbinp stxt2 " & Syletor & vbLf &
            "type dbinp stxt3 SYSTEM" & vbLf & "type dbinp stxt4 hana" & vbLf
    End Function

    ' A new folder holding the programs; with bIni, the settings file of a first start as well.
    Public Function NewFolder(Optional ByVal bIni As Boolean = True) As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "sydalin-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        lstFolders.Add(sDir)
        For Each f As String In Directory.GetFiles(Bin)
            File.Copy(f, Path.Combine(sDir, Path.GetFileName(f)))
        Next
        If bIni Then
            If sIni Is Nothing Then
                Dim sFirst As String = NewFolder(False)
                Run(sFirst, DBDialogScript() & "click dbinp OK" & vbLf)
                sIni = File.ReadAllText(Path.Combine(sFirst, "smadardb.ini"))
            End If
            File.WriteAllText(Path.Combine(sDir, "smadardb.ini"), sIni)
        End If
        Return sDir
    End Function

    ' Starts the add-on in sDir, feeds it the script and returns what the client printed.
    Public Function Run(ByVal sDir As String, ByVal sScript As String, Optional ByVal sLang As String = "ln_English") As String
        StartHana()
        Dim psi As New ProcessStartInfo("mono", "sydalin.exe """ & ConnectionString(sLang) & """")
        psi.WorkingDirectory = sDir
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("ODBCSYSINI") = Path.Combine(Root, "stubs", "hana")
        Using p As Process = Process.Start(psi)
            Dim output = p.StandardOutput.ReadToEndAsync()
            p.StandardInput.Write(sScript)
            p.StandardInput.Close()
            If Not p.WaitForExit(120000) Then p.Kill()
            Return output.Result
        End Using
    End Function

    ' Runs the add-on while each Windows Forms window titled sTitle (a file dialog, or a message
    ' box's OK button) that opens is answered from the same X display: sTyped typed, then Enter.
    Public Function RunAnswering(ByVal sDir As String, ByVal sScript As String, ByVal sTitle As String, ByVal sTyped As String) As String
        Dim sType As String = If(sTyped = "", "", "xdotool type --window $w '" & sTyped & "'; ")
        Dim sAnswer As String = "while true; do for w in $(xdotool search --onlyvisible --name '" & sTitle & "' 2>/dev/null); do sleep 0.5; " &
            sType & "xdotool key --window $w Return; done; sleep 0.5; done"
        Using p As Process = Process.Start(New ProcessStartInfo("bash", "-c """ & sAnswer & """") With {.UseShellExecute = False, .RedirectStandardError = True})
            Try
                Return Run(sDir, sScript)
            Finally
                p.Kill()
            End Try
        End Using
    End Function

    ' The rows of doc_grid in the last "show" of form sForm.
    Public Function Rows(ByVal sOut As String, ByVal sForm As String) As List(Of String)
        Dim sShown As String = sOut.Substring(sOut.LastIndexOf("[form " & sForm & "]"))
        sShown = sShown.Substring(sShown.IndexOf("doc_grid:"))
        Return sShown.Split({vbLf}, StringSplitOptions.None).Skip(2).TakeWhile(Function(l) l.StartsWith("   ")).ToList()
    End Function

    Public Sub StartHana()
        Using p As Process = Process.Start(New ProcessStartInfo("bash", """" & Path.Combine(Root, "stubs", "hana", "start.sh") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
    End Sub

    ' Runs one statement on the HANA stand-in, the values bound to its "?" in order, and returns the
    ' first column of each row.
    Public Function Query(ByVal sSQL As String, ByVal ParamArray values() As Object) As List(Of String)
        Dim lst As New List(Of String)
        Using con As New System.Data.Odbc.OdbcConnection("DRIVER={HDBODBC};SERVERNODE=" & Server & ";UID=SYSTEM;PWD=hana")
            con.Open()
            Using cmd As New System.Data.Odbc.OdbcCommand(sSQL, con)
                For Each v In values
                    cmd.Parameters.AddWithValue("?", v)
                Next
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        lst.Add(If(rd.IsDBNull(0), "", rd.GetValue(0).ToString()))
                    End While
                End Using
            End Using
        End Using
        Return lst
    End Function
End Module

' A test of the add-on: its folders under the temporary folder go when it ends.
Public MustInherit Class AddInTest
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveFolders()
    End Sub
End Class
