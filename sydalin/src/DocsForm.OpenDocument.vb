Imports SAPbouiCOM
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.InteropServices

Namespace sydalin
Partial Friend Class DocsForm
#Region ""

#End Region

#Region ""
    Public Class FormData
        Public TableName As String
        Public ControlKey As String          'Type of Document
        Public DocumentNumber As String      'DocNum
        Public DocumentEntry As String       'DocEntry
        Public DocumentDate As String        'DocDate

        Public ReadOnly Property IsFilled() As Boolean
            Get
                Return TableName.Length > 0 And ControlKey.Length > 0
            End Get
        End Property
    End Class
#End Region

#Region ""
    ''' <summary>
    ''' Returns False when no row is selected, a confirmation is refused, the user cancels or an
    ''' error is caught, and True when nothing qualifies or the delete has run.
    ''' </summary>
    Private Function DeleteSelected2() As Boolean
        Dim sSQL As String = ""

        Try
            If oGrid.Rows.SelectedRows.Count = 0 Then Return False

            'Make sure his request is duplicate of Docs Form
            Dim configForm As DataRow = oConfig.Form2Data(oRelatedForm.TypeEx, False)

            ' The table and document number come from the first selected row, and every selected
            ' row is deleted under them.
            Dim iFirst As Integer = 0
            Do While oGrid.Rows.IsSelected(iFirst) = False
                iFirst += 1
            Loop
            Dim RelativeTable As String = oDataTable.GetValue("DocTable", iFirst).Trim(" ")
            RelativeTable = oConfig.FormNameToTableName(RelativeTable)
            Dim CurrentTable As Object = oConfig.FormTypeToTableName(oRelatedForm.TypeEx)
            ' Only button 1 (Yes) goes on when the row's table differs from the open form's table.
            If RelativeTable <> CurrentTable Then
                If oAppSBO.MessageBox("The selected document belongs to the associated document. Are you sure you want to delete it?", 2, "Yes", "No", "") <> 1 Then
                    Return False
                End If
            End If

            Dim DOCNUM As String = oDataTable.GetValue("DocNumber", iFirst).Trim(" ")

            sSQL = BuildDeleteQuery(DOCNUM, RelativeTable)

            Dim lsFileNames As New ArrayList
            Dim FirstTime As Boolean
            Dim DeleteQuestion As String = oLng("del_doc", "Are you sure to delete permanently the next documents?")

            ' Each accepted path adds one alternative inside a single bracketed OR group, which is
            ' closed only once at least one path was added.
            sSQL = sSQL & " AND ( "
            FirstTime = True
            For j As Integer = 0 To oGrid.Rows.Count - 1
                If oGrid.Rows.IsSelected(j) = False Then Continue For
                ' A row of another document is left out, as the query matches only this one.
                If oDataTable.GetValue("DocNumber", j).Trim(" ") <> DOCNUM Or oConfig.FormNameToTableName(oDataTable.GetValue("DocTable", j).Trim(" ")) <> RelativeTable Then Continue For

                Dim sPath As String = ""
                ' A HiddenPath setting of "Y" reads the HiddenPath column instead of Path.
                ' OpenDocument makes the same choice, so opened and deleted files come from the
                ' same column.
                If oConfigTable.HiddenPath("") = "Y" Then
                    sPath = oDataTable.GetValue("HiddenPath", j).Trim(" ")
                Else
                    sPath = oDataTable.GetValue("Path", j).Trim(" ")
                End If

                ' Single quotes are doubled so a path stays inside the N'...' literal, for example
                ' O'Neil.pdf becomes O''Neil.pdf.
                Dim sPath2 As Object = sPath.Replace("'", "''")
                If bSQL Then
                    ' The same condition goes to AllowDelete and to the delete query, so both
                    ' match the same rows. A refused row is left out of the query, the file list
                    ' and the question.
                    If AllowDelete(DOCNUM, RelativeTable, "CAST(Path AS NVARCHAR(MAX)) = N'" & sPath2 & "'") = False Then
                        Continue For
                    End If

                    If FirstTime Then
                        FirstTime = False
                    Else
                        sSQL &= " OR "
                    End If
                    lsFileNames.Add(sPath)
                    DeleteQuestion &= ControlChars.NewLine & "  - " & sPath
                    sSQL = sSQL & "CAST(Path AS NVARCHAR(MAX)) = N'" & sPath2 & "'"
                Else
                    ' HANA casts Path to NVARCHAR(255) where SQL Server uses NVARCHAR(MAX).
                    If AllowDelete(DOCNUM, RelativeTable, "CAST(Path AS NVARCHAR(255)) = N'" & sPath2 & "'") = False Then
                        Continue For
                    End If

                    If FirstTime Then
                        FirstTime = False
                    Else
                        sSQL &= " OR "
                    End If
                    lsFileNames.Add(sPath)
                    DeleteQuestion &= ControlChars.NewLine & "  - " & sPath
                    sSQL = sSQL & "CAST(Path AS NVARCHAR(255)) = N'" & sPath2 & "'"
                End If
            Next

            ' FirstTime still True means no selected row passed AllowDelete, so the user is not
            ' asked and nothing is deleted.
            If FirstTime Then Return True

            sSQL &= ")"

            ' Button 1 deletes rows only, 2 deletes rows and files, and 3 cancels.
            Dim iRes As Object = oAppSBO.MessageBox(DeleteQuestion, 3, oLng("rows", "&Rows only"), oLng("rows_fls", "Rows+&Files"), oLng("cancel", "&Cancel"))
            If iRes = 3 Then Return False

            Try

                If bSQL Then
                    Dim CN As SqlConnection = Nothing
                    Dim cmd As SqlCommand = Nothing
                    Dim dr As SqlDataReader = Nothing

                    Try
                        'Open connection sql
                        CN = New SqlConnection(ConnectionString)
                        CN.Open()

                        cmd = New SqlCommand(sSQL, CN)
                        LogInfo("DocsForm::DeleteSelected: SQL Query : " & sSQL)
                        ' CloseConnection makes closing the reader also close the connection.
                        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                        dr.Close()

                        'clean up
                        SqlConnection.ClearPool(CN)
                    Catch ex As Exception
                        LogInfo("Error in sub DocsForm::DeleteSelected: " & ex.Message & ControlChars.NewLine & "SQL Query : " & sSQL)
                        Return False
                    Finally
                        Globals.Cleanup(dr, cmd, CN)
                    End Try
                Else
                    Dim CN As OdbcConnection = Nothing
                    Dim cmd As OdbcCommand = Nothing
                    Dim dr As OdbcDataReader = Nothing

                    Try
                        'Open connection hana
                        CN = New OdbcConnection(ConnectionString)
                        CN.Open()
                        LogInfo("DocsForm::DeleteSelected: SQL Query : " & sSQL)
                        cmd = New OdbcCommand(sSQL, CN)
                        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                        dr.Close()
                    Catch ex As Exception
                        LogInfo("Error in sub DocsForm::DeleteSelected: " & ex.Message & ControlChars.NewLine & "SQL Query : " & sSQL)
                        Return False
                    Finally
                        Globals.Cleanup(dr, cmd, CN)
                    End Try

                End If

                ' The inner handlers log a failing query and return False, so execution reaches
                ' this point only after the query has run.
                If iRes = 1 Then Return True

                For Each sFileName As String In lsFileNames
                    ' If one delete throws, the remaining files stay and the outer handler reports
                    ' the error and returns False.
                    File.Delete(sFileName)
                Next

                Return True
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub DocsForm::DeleteSelected: " & ex.Message & ControlChars.NewLine & "SQL Query : " & sSQL)
                Return False
            End Try

        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LogInfo("Error in sub TransTable::DeleteSelected: " & ex.Message & ControlChars.NewLine & "SQL Query : " & sSQL)
            Return False
        End Try

    End Function
    Private Sub OpenDocument(ByVal Row As Integer)
        Dim sPath As String = ""

        If oConfigTable.HiddenPath("") = "Y" Then
            sPath = oDataTable.GetValue("HiddenPath", Row).Trim(" ")
        Else
            sPath = oDataTable.GetValue("Path", Row).Trim(" ")
        End If

        ' The path is opened with the application associated with its file type.
        Process.Start(sPath)
    End Sub
    Private Sub SelectRow(ByVal Row As Integer, ByVal ColUID As String)
        If Row = 0 Then Exit Sub
    End Sub

#End Region

#Region ""

#Region "Event Handlers"

    Private Sub oAppSBO_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        If pVal.MenuUID = "File" And Not pVal.BeforeAction Then
            oAppSBO.MessageBox("My sub menu item was clicked", 1, "Ok", "", "")
        End If
    End Sub

#End Region

#End Region

#Region ""
    ''UI checks connectivity with SBO server.
    ''Parameters:
    ''The function takes two parameters:<ul>
    ''<li>Hostname string type used to connect to SBO server.</li>
    ''<li>uPort unsigned integer tipe, represent the services. Its value is always 30000.</li></ul>
    <UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet:=CharSet.Unicode)>
    Public Delegate Function dCheckConnection(ByVal szHost As String, ByVal uPort As UInt32) As Boolean

    ''Sign Digitally a given DocumentXML file.
    ''Parameters:
    ''The function accepts four parameters:<ul>
    ''<li>Hostname string type used to connect to SYLETOR server.</li>
    ''<li>uPort unsigned integer tipe, represent the services. Its value is always 30000.</li>
    ''<li>Path full path to XMLDoc file.</li>
    ''<li>Reference full path to OutFile file. The return value of the function gets a value this parameter.</li></ul>
    ''Returns:
    ''True/False boolean indicating success of representation of the type.
    <UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet:=CharSet.Unicode)>
    Public Delegate Function dSign(ByVal szHost As String, ByVal uPort As UInt32, ByVal szDocIn As String, ByVal szDocOut As String) As Boolean

#End Region

End Class
End Namespace
