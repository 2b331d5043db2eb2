' Builds the filters, titles and outputs for the missing-items report on oForm.
' BuildAddQueryString turns the range fields and check boxes into a WHERE fragment, in bare-name
' or double-quoted-identifier syntax depending on bSQL. GetReportTitle and getWidthsOfcolumns both
' derive their result from the checked rows of oDTDocTypes. PrintReport hands these to a
' PrintHandler together with oDataTable, and ExportReport writes the same oDataTable to a CSV
' file, quoting fields through CsvField. The two Fill routines load combo boxes from the company
' database, switching between SqlClient and ODBC on bSQL.
Imports System.IO

Namespace sydalin
Partial Class RepForm

#Region "Class Varibles"

#End Region


#Region "Class Functions"


    'Building the additional conditions for queries
    Private Function BuildAddQueryString(ByVal sNumName As String, _
                                         ByVal sDateName As String) As String
        ' dFromDate and dToDate start at Date's default (the minimum date) and keep it while their
        ' field is disabled, yet both are still written into the date condition when Check1 is
        ' ticked.
        Dim dFromDate As Date
        Dim dToDate As Date
        Dim sFromNo As String
        Dim sToNo As String
        Dim bIsDateRange As Boolean
        Dim bIsNumRange As Boolean
        Dim oEditText As SAPbouiCOM.EditText
        Dim oCheckBox As SAPbouiCOM.CheckBox
        Dim oItem As SAPbouiCOM.Item
        'Getting the values from the form.
        oItem = oForm.Items.Item("Text1")
        oEditText = oItem.Specific

        If oItem.Enabled = True Then
            ' The result of TryParseExact is ignored here, so text that does not match sDateFormat
            ' leaves dFromDate at the minimum date, which leaves the range open at its lower end.
            Date.TryParseExact(oEditText.String, sDateFormat, System.Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dFromDate)
        End If

        oItem = oForm.Items.Item("Text2")
        oEditText = oItem.Specific
        If oItem.Enabled = True Then
            ' An empty or unparsable end date becomes Date.MaxValue, which leaves the range open
            ' at its upper end. A disabled Text2 keeps the default minimum date instead.
            If Not Date.TryParseExact(oEditText.String, sDateFormat, System.Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dToDate) Then dToDate = Date.MaxValue
        End If

        oEditText = oForm.Items.Item("Text3").Specific
        ' Single quotes are doubled so the number text can sit inside the N'...' literals built
        ' below; for example O'1 becomes O''1.
        sFromNo = Replace(oEditText.String, "'", "''")
        oEditText = oForm.Items.Item("Text4").Specific
        sToNo = Replace(oEditText.String, "'", "''")
        oCheckBox = oForm.Items.Item("Check2").Specific
        bIsNumRange = oCheckBox.Checked
        oCheckBox = oForm.Items.Item("Check1").Specific
        bIsDateRange = oCheckBox.Checked
        ' The result stays empty when neither check box is ticked. It also stays empty when only
        ' Check2 is ticked and both number fields are empty.
        BuildAddQueryString = ""
        'Seting up the query
        If bIsNumRange = True Then
            ' A missing bound turns the range into a strict one-sided comparison that excludes the
            ' given bound, while BETWEEN includes both ends. For example, sNumName "T0.DocNum"
            ' with From "100" and an empty To gives T0.DocNum > N'100'.
            If bSQL = True Then
                If sFromNo = "" And sToNo <> "" Then
                    BuildAddQueryString = sNumName + " < N'" & sToNo & "'"

                ElseIf sToNo = "" And sFromNo <> "" Then
                    BuildAddQueryString = sNumName + " > N'" & sFromNo & "'"

                ElseIf sToNo <> "" And sFromNo <> "" Then
                    BuildAddQueryString = sNumName + " BETWEEN N'" & sFromNo & "' AND N'" & sToNo & "'"

                End If
            Else
                If sFromNo = "" And sToNo <> "" Then
                    ' The HANA branch wraps the column name (and a table before it, e.g.
                    ' "OPCH"."DocNum") in double quotes, and quoted identifiers in HANA are
                    ' case-sensitive. The SQL Server branch uses the bare name.
                    BuildAddQueryString = """" + sNumName.Replace(".", """.""") + """" + " < N" & "'" & sToNo & "'"

                ElseIf sToNo = "" And sFromNo <> "" Then
                    ' With the same input, this branch gives "T0"."DocNum" > N'100', because each
                    ' dot becomes a quote-dot-quote and the whole name is wrapped in quotes.
                    BuildAddQueryString = """" + sNumName.Replace(".", """.""") + """" + " > N" & "'" & sFromNo & "'"

                ElseIf sToNo <> "" And sFromNo <> "" Then
                    BuildAddQueryString = """" + sNumName.Replace(".", """.""") + """" + " BETWEEN N" & "'" & sFromNo & "' AND N'" & sToNo & "'"

                End If
            End If

            ' The joining AND is added only when a number condition exists, so a date-only filter
            ' does not start with a dangling AND.
            If bIsDateRange = True And BuildAddQueryString <> "" Then
                BuildAddQueryString = BuildAddQueryString + " AND "
            End If
        End If
        ' The date part always starts with a space, so a date-only result begins with a space.
        ' Both dates are written as yyyy-MM-dd literals, and BETWEEN includes both days.
        If bIsDateRange = True Then
            If bSQL = True Then
                BuildAddQueryString = BuildAddQueryString + " " + sDateName + " BETWEEN N'" & dFromDate.ToString("yyyy-MM-dd") & "' AND N'" & dToDate.ToString("yyyy-MM-dd") & "'"
            Else
                BuildAddQueryString = BuildAddQueryString + " " + """" + sDateName.Replace(".", """.""") + """" + " BETWEEN N'" & dFromDate.ToString("yyyy-MM-dd") & "' AND N'" & dToDate.ToString("yyyy-MM-dd") & "'"
            End If
        End If

    End Function

    ''' <summary>
    ''' Walks the rows of oGridTypes and, for each row whose Check column in oDTDocTypes is "Y",
    ''' appends its DocType. The fixed label is prefixed even when nothing is checked, and the list
    ''' after it is then empty.
    ''' </summary>
    Private Function GetReportTitle() As String
        Dim i As Long
        Dim sRetVal As String = ""
        Dim j As Long = 0
        For i = 0 To oGridTypes.Rows.Count - 1
            If oDTDocTypes.GetValue("Check", CInt(i)) = "Y" Then
                ' j counts the appended types so the separator goes only between entries; two
                ' checked types A and B give "A,B" with no spaces.
                If j > 0 Then
                    sRetVal += ","
                End If
                sRetVal += oDTDocTypes.GetValue("DocType", CInt(i))
                j = j + 1
            End If
        Next

        Return "דוח חסרים : " + sRetVal
    End Function

    ''' <summary>
    ''' Returns Nothing when no type is checked and a fixed four-column set when more than one is
    ''' checked. Otherwise it returns a set chosen by the name of the single checked type.
    ''' </summary>
    Private Function getWidthsOfcolumns() As ArrayList
        Dim AwidthLst As ArrayList = New ArrayList()
        Dim i As Long
        Dim j As Long
        Dim sDocType As String = ""
        j = 0
        For i = 0 To oGridTypes.Rows.Count - 1
            If oDTDocTypes.GetValue("Check", CInt(i)) = "Y" Then
                ' sDocType keeps the last checked type, which only matters when exactly one is
                ' checked.
                sDocType = oDTDocTypes.GetValue("DocType", CInt(i))
                j = j + 1
            End If
        Next

        ' Two or more checked types share the layout 15, 55, 15, 15, which sums to 100.
        If j > 1 Then
            AwidthLst.Add(15)
            AwidthLst.Add(55)
            AwidthLst.Add(15)
            AwidthLst.Add(15)
            Return AwidthLst
        ElseIf j = 0 Then
            Return Nothing
        End If

        ' Matching uses the exact text held in the DocType column, so a name that matches no Case
        ' falls to the nine-column default. Most sets below sum to 100, for example 5+12+63+20.
        Select Case sDocType
            Case "הזמנת ייצור", "כניסה למלאי", "יציאה מהמלאי"
                AwidthLst.Add(5)
                AwidthLst.Add(12)
                AwidthLst.Add(63)
                AwidthLst.Add(20)
            Case "קריאת שירות"
                AwidthLst.Add(5)
                AwidthLst.Add(12)
                AwidthLst.Add(20)

                AwidthLst.Add(10)
                AwidthLst.Add(10)
                AwidthLst.Add(35)
                AwidthLst.Add(8)
            Case "הפקדות"
                AwidthLst.Add(5)
                AwidthLst.Add(20)
                AwidthLst.Add(63)
                AwidthLst.Add(12)
            Case "קבלות", "הזדמנות מכירה", "הצעת מחיר לקניה"
                AwidthLst.Add(5)
                AwidthLst.Add(15)
                AwidthLst.Add(27)
                AwidthLst.Add(33)
                AwidthLst.Add(12)
                AwidthLst.Add(8)
            Case "כרטיס לקוחות\ספקים"
                AwidthLst.Add(5)
                AwidthLst.Add(18)
                AwidthLst.Add(22)
                AwidthLst.Add(23)
                AwidthLst.Add(18)
                AwidthLst.Add(12)
            Case "תנועות יומן", "פקודות יומן", "רשימת איסוף"
                AwidthLst.Add(5)
                AwidthLst.Add(12)
                AwidthLst.Add(71)
                AwidthLst.Add(12)
            Case "תיק יבוא"
                AwidthLst.Add(5)
                AwidthLst.Add(8)
                AwidthLst.Add(25)
                AwidthLst.Add(25)
                AwidthLst.Add(25)
                AwidthLst.Add(12)
            Case "ניהול עובדים"
                AwidthLst.Add(5)
                AwidthLst.Add(12)
                AwidthLst.Add(12)
                AwidthLst.Add(12)
                AwidthLst.Add(25)
                AwidthLst.Add(22)
                AwidthLst.Add(12)
            Case "העברה בין מחסנים"
                AwidthLst.Add(5)
                AwidthLst.Add(12)
                AwidthLst.Add(12)
                AwidthLst.Add(59)
                AwidthLst.Add(12)
            Case "דפי בנק לפי קוד חשבון"
                AwidthLst.Add(5)
                AwidthLst.Add(32)
                AwidthLst.Add(31)
                AwidthLst.Add(32)
            Case "חוזה שירות"
                AwidthLst.Add(5)
                AwidthLst.Add(24)
                AwidthLst.Add(24)
                AwidthLst.Add(24)
                AwidthLst.Add(23)
            Case "הזדמות מכירה"
                AwidthLst.Add(5)
                AwidthLst.Add(24)
                AwidthLst.Add(24)
                AwidthLst.Add(24)
                AwidthLst.Add(23)
            ' Any type not listed above gets nine widths: 5+8+10+17+13+8+8+17+14 = 100.
            Case Else 'default for Document
                AwidthLst.Add(5)
                AwidthLst.Add(8)
                AwidthLst.Add(10)
                AwidthLst.Add(17)
                AwidthLst.Add(13)
                AwidthLst.Add(8)
                AwidthLst.Add(8)
                AwidthLst.Add(17)
                AwidthLst.Add(14)
        End Select
        Return AwidthLst
    End Function

    ''' <summary>
    ''' Sets every PrintHandler property before PrintPreview runs. The column count comes from
    ''' oDataTable, while the widths come from getWidthsOfcolumns, which returns Nothing when no
    ''' type is checked.
    ''' </summary>
    Private Sub PrintReport()
        Try
            Dim oPrintHandler As PrintHandler
            oPrintHandler = New PrintHandler
            With oPrintHandler
                .SetLngTable = oLng
                .LineThreshold = 500
                .NumberOfColumns = oDataTable.Columns.Count
                .WidthsOfcolumns = getWidthsOfcolumns()
                .DataTableToPrint = oDataTable
                .ReportTitle = GetReportTitle()
                .PrintPreview()
            End With
            oPrintHandler = Nothing
        Catch e As Exception
            ' Any failure while building or previewing is shown on the application status bar and
            ' is not rethrown.
            oAppSBO.SetStatusBarMessage("Error : " & e.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    ''' <summary>
    ''' Quotes a field only when it holds a comma, a double quote, CR or LF, and doubles inner
    ''' quotes in the usual CSV way. For example, a"b,c becomes "a""b,c", while abc is returned
    ''' unchanged. A Nothing argument throws at IndexOfAny.
    ''' </summary>
    Friend Shared Function CsvField(ByVal sValue As String) As String
        If sValue.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
            Return """" & sValue.Replace("""", """""") & """"
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' Writes oDataTable as comma-separated text: first a header line of column names, then one
    ''' line per row, with every value followed by a comma.
    ''' </summary>
    Private Sub ExportReport()

        Dim j As Integer
        Dim i As Integer
        Dim sVal As String
        Dim sCurVal As String
        Dim dcCount As Long

        dcCount = oDataTable.Columns.Count

        Dim myStream As System.IO.Stream


        'Showing the dialog in STA (to prevent thread locks.)
        Dim fd As New Windows.Forms.SaveFileDialog
        With fd
            ' Only .csv is offered, and the dialog starts in the user's Documents folder.
            .Filter = "Excel file (*.csv)|*.csv"
            .FilterIndex = 1
            .RestoreDirectory = True
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End With
        Dim t As New CommonDialog
        ' Cancelling the dialog returns before any file is opened or written.
        If t.STAShowDialog(fd) = Windows.Forms.DialogResult.OK Then
            myStream = fd.OpenFile()
        Else
            Exit Sub
        End If

        ' Encoding.UTF8 writes a UTF-8 byte-order mark before the header line.
        Using sw As StreamWriter = New StreamWriter(myStream, System.Text.Encoding.UTF8)
            sVal = ""
            For j = 0 To oDataTable.Columns.Count - 1
                sCurVal = oDataTable.Columns.Item(j).Name
                sVal = sVal & sCurVal & ","
            Next
            sw.WriteLine(sVal)

            For i = 0 To oDataTable.Rows.Count - 1

                'Add each row's cell to the file.
                sVal = ""
                For j = 0 To oDataTable.Columns.Count - 1
                    sCurVal = ""
                    ' Column index 2 is formatted as a day/month/year date with Format$. Every
                    ' other cell has its carriage returns removed, so a value holding CRLF keeps
                    ' only the LF and is then quoted by CsvField.
                    If j = 2 Then
                        sCurVal = Format$(oDataTable.GetValue(j, i), "dd/MM/yyyy").ToString()
                    Else
                        sCurVal = oDataTable.GetValue(j, i).ToString().Replace(vbCr, "")
                    End If
                    sVal = sVal & CsvField(sCurVal) & ","

                Next
                sw.WriteLine(sVal)

            Next

            sw.Close()
        End Using
        If myStream IsNot Nothing Then
            myStream.Close()
        End If
    End Sub

    ''' <summary>
    ''' Adds an "All" entry paired with "0", then one entry per OUSR row pairing USER_CODE with
    ''' USERID. With bSQL the table name is bare; otherwise the table is qualified by the
    ''' upper-cased company database name in double quotes and read through ODBC.
    ''' </summary>
    Private Sub FillUsersCombo(ByVal oComboBox As SAPbouiCOM.ComboBox)
        Dim oCmd As SqlClient.SqlCommand
        Dim oODBCCmd As Odbc.OdbcCommand
        Dim sSQL As String = ""
        Dim oRST As SqlClient.SqlDataReader
        Dim oODBCRst As Odbc.OdbcDataReader
        Dim oConnection As SqlClient.SqlConnection
        Dim oODBCConnection As Odbc.OdbcConnection
        If bSQL = True Then
            oConnection = Nothing
            oCmd = Nothing
            oRST = Nothing
            Try

                sSQL = "SELECT * FROM OUSR"
                oConnection = New SqlClient.SqlConnection(SAPConnectionString)
                oConnection.Open()
                oCmd = New SqlClient.SqlCommand(sSQL, oConnection)
                ' CloseConnection ties the connection to the reader, so closing oRST also closes
                ' oConnection.
                oRST = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim iIndx As Integer = 0
                ' The localized "All" entry is added first, so it precedes every user. A failure
                ' after this point leaves the entries already added in the combo.
                oComboBox.ValidValues.Add(oLng.Item("all", "All"), "0")

                While oRST.Read()
                    iIndx += 1
                    oComboBox.ValidValues.Add(oRST.Item("USER_CODE"), oRST.Item("USERID"))
                End While

                'Closing the reader object.
                oRST.Close()
                ' iIndx counts only the rows read, not the "All" entry.
                Globals.LogInfo("Found " & iIndx & " users")
                ' ClearPool drops the pooled connections for this connection string after the
                ' read; it runs only on the SqlClient path.
                SqlClient.SqlConnection.ClearPool(oConnection)
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Globals.LogInfo("Error in sub RepForm::FillUsersCombo: " + ex.Message + vbCrLf + "SQL Query : " + sSQL)
            Finally
                ' Cleanup receives the reader, command and connection after both success and
                ' failure. Any of them may still be Nothing if the failure came before it was
                ' created.
                Globals.Cleanup(oRST, oCmd, oConnection)
            End Try
        Else
            oODBCConnection = Nothing
            oODBCCmd = Nothing
            oODBCRst = Nothing
            Try

                ' The database name is upper-cased because quoted identifiers are case-sensitive
                ' in this branch.
                sSQL = "SELECT * FROM """ & oAppSBO.Company.DatabaseName.ToUpper() & """.""OUSR"""
                oODBCConnection = New Odbc.OdbcConnection(SAPConnectionString)
                oODBCConnection.Open()
                oODBCCmd = New Odbc.OdbcCommand(sSQL, oODBCConnection)
                oODBCRst = oODBCCmd.ExecuteReader(Data.CommandBehavior.CloseConnection)
                Dim iIndx As Integer = 0
                oComboBox.ValidValues.Add(oLng.Item("all", "All"), "0")

                While oODBCRst.Read
                    iIndx += 1
                    oComboBox.ValidValues.Add(oODBCRst.Item("USER_CODE"), oODBCRst.Item("USERID"))
                End While

                'Closing the reader object.
                oODBCRst.Close()
                Globals.LogInfo("Found " & iIndx & " users")

            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Globals.LogInfo("Error in sub RepForm::FillUsersCombo: " + ex.Message + vbCrLf + "SQL Query : " + sSQL)
            Finally
                Globals.Cleanup(oODBCRst, oODBCCmd, oODBCConnection)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Follows the same shape as FillUsersCombo, but reads OSCS and pairs Name with StatusID after
    ''' the "All"/"0" entry, and it logs no row count.
    ''' </summary>
    Private Sub FillStatusCombo(ByVal oComboBox As SAPbouiCOM.ComboBox)
        Dim oCmd As SqlClient.SqlCommand
        Dim oODBCCmd As Odbc.OdbcCommand
        Dim sSQL As String = ""
        Dim oRST As SqlClient.SqlDataReader
        Dim oODBCRst As Odbc.OdbcDataReader
        Dim oConnection As SqlClient.SqlConnection
        Dim oODBCConnection As Odbc.OdbcConnection
        If bSQL = True Then
            oConnection = Nothing
            oCmd = Nothing
            oRST = Nothing
            Try

                sSQL = "SELECT * FROM OSCS"
                oConnection = New SqlClient.SqlConnection(SAPConnectionString)
                oConnection.Open()
                oCmd = New SqlClient.SqlCommand(sSQL, oConnection)
                oRST = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
                oComboBox.ValidValues.Add(oLng.Item("all", "All"), "0")

                While oRST.Read()
                    oComboBox.ValidValues.Add(oRST.Item("Name"), oRST.Item("StatusID"))
                End While
                'Closing the reader object.
                oRST.Close()
                ' As in FillUsersCombo, the pool is cleared only on the SqlClient path.
                SqlClient.SqlConnection.ClearPool(oConnection)
            Catch ex As Exception
                ' The error is logged with its query text and shown on the status bar but not
                ' rethrown, so the caller carries on with a partly filled or empty combo.
                Globals.LogInfo("Error in sub RepForm::FillStatusCombo: " + ex.Message + vbCrLf + "SQL Query : " + sSQL)
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Finally
                Globals.Cleanup(oRST, oCmd, oConnection)
            End Try
        Else
            oODBCConnection = Nothing
            oODBCCmd = Nothing
            oODBCRst = Nothing
            Try

                ' The table is read from the schema named after the upper-cased company database,
                ' as in FillUsersCombo.
                sSQL = "SELECT * FROM """ & oAppSBO.Company.DatabaseName.ToUpper() & """.""OSCS"""
                oODBCConnection = New Odbc.OdbcConnection(SAPConnectionString)
                oODBCConnection.Open()
                oODBCCmd = New Odbc.OdbcCommand(sSQL, oODBCConnection)
                oODBCRst = oODBCCmd.ExecuteReader(Data.CommandBehavior.CloseConnection)
                oComboBox.ValidValues.Add(oLng.Item("all", "All"), "0")

                While oODBCRst.Read
                    oComboBox.ValidValues.Add(oODBCRst.Item("Name"), oODBCRst.Item("StatusID"))
                End While
                'Closing the reader object.
                oODBCRst.Close()

            Catch ex As Exception
                Globals.LogInfo("Error in sub RepForm::FillStatusCombo: " + ex.Message + vbCrLf + "SQL Query : " + sSQL)
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Finally
                Globals.Cleanup(oODBCRst, oODBCCmd, oODBCConnection)
            End Try
        End If
    End Sub
#End Region

End Class
End Namespace
