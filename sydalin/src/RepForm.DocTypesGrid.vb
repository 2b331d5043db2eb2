Namespace sydalin
Partial Friend Class RepForm



#Region "Fill combo"
    ''' <summary>
    ''' Fills the document-type grid with one row per form that passes FormEnabled, then ticks each
    ''' row whose caption is listed in the saved report configuration.
    ''' </summary>
    Private Sub BuildDocTypesGrid()
        ' Any failure jumps to the handler and abandons the rest of the build, so the grid can be
        ' left with only some of its rows or ticks.
        On Error GoTo ErrHandler
        Dim row As Integer
        Dim DataColumn As SAPbouiCOM.DataColumn
        Dim GridColumn As SAPbouiCOM.GridColumn
        Dim sStep As String = ""

        oDTDocTypes = oForm.DataSources.DataTables.Add("DocTypes")

        ' The column order set here is the grid's column order, which puts the tick box first; the
        ' Check cell holds "Y" when ticked.
        DataColumn = oDTDocTypes.Columns.Add("Check", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        DataColumn = oDTDocTypes.Columns.Add("DocType", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        DataColumn = oDTDocTypes.Columns.Add("FormNum", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
        ' The grid must be bound before the Columns.Item calls below, because the grid columns
        ' come from this table.
        oGridTypes.DataTable = oDTDocTypes

        GridColumn = oGridTypes.Columns.Item("DocType")
        GridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        GridColumn.TitleObject.Caption = oLng("DocType", "Doc Type")
        GridColumn.RightJustified = True

        GridColumn = oGridTypes.Columns.Item("FormNum")
        GridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
        GridColumn.TitleObject.Caption = ""
        ' FormNum keeps each row's form number with its caption without showing it to the user.
        GridColumn.Visible = False

        GridColumn = oGridTypes.Columns.Item("Check")
        GridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
        GridColumn.TitleObject.Caption = oLng("ok", "ok")

        ' The row counter is the index of the row just appended, so it must advance only inside an
        ' If that added a row. For example, if "139" is not enabled and "140" is, the "140" row is
        ' written at index 0.
        row = 0
        If FormEnabled("139") Then
            oDTDocTypes.Rows.Add()
            ' The order of these blocks is the order the rows appear in the grid.
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "הזמנות"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "139"
            row = row + 1
        End If

        If FormEnabled("140") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "תעודות משלוח"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "140"
            row = row + 1
        End If

        If FormEnabled("133") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "חשבוניות מס"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "133"
            row = row + 1
        End If

        If FormEnabled("60090") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "חשבוניות מס קבלה"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "60090"
            row = row + 1
        End If
        If FormEnabled("60091") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "חשבוניות שריון"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "60091"
            row = row + 1
        End If

        If FormEnabled("179") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "חשבוניות מס זיכוי"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "179"
            row = row + 1
        End If

        If FormEnabled("180") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "החזרות"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "180"
            row = row + 1
        End If

        If FormEnabled("149") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "הצעות מחיר"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "149"
            row = row + 1
        End If

        If FormEnabled("143") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "תעודת משלוח רכש"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "143"
            row = row + 1
        End If

        If FormEnabled("181") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "זיכוי רכש"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "181"
            row = row + 1
        End If

        If FormEnabled("142") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "הזמנת רכש"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "142"
            row = row + 1
        End If

        If FormEnabled("60110") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "קריאת שירות"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "60110"
            row = row + 1
        End If

        If FormEnabled("141") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "תעודת רכש"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "141"
            row = row + 1
        End If

        If FormEnabled("60092") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "חשבונית שריון רכש"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "60092"
            row = row + 1
        End If

        If FormEnabled("182") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "החזרת רכש"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "182"
            row = row + 1
        End If

        If FormEnabled("170") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "קבלות"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "170"
            row = row + 1
        End If

        If FormEnabled("134") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "כרטיס לקוחות\ספקים"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "134"
            row = row + 1
        End If

        If FormEnabled("392") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "תנועות יומן"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "392"
            row = row + 1
        End If

        If FormEnabled("992") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "תיק יבוא"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "992"
            row = row + 1
        End If


        If FormEnabled("60100") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "ניהול עובדים"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "60100"
            row = row + 1
        End If

        If FormEnabled("385") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "דפי בנק"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "385"
            row = row + 1
        End If

        If FormEnabled("940") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "העברה בין מחסנים"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "940"
            row = row + 1
        End If


        If FormEnabled("150") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "כרטיס פריט"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "150"
            row = row + 1
        End If

        If FormEnabled("651") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "פעילות"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "651"
            row = row + 1
        End If

        If FormEnabled("60126") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "חוזה שירות"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "60126"
            row = row + 1
        End If

        If FormEnabled("65211") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "הזמנת ייצור"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "65211"
            row = row + 1
        End If
        If FormEnabled("385") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "דפי בנק לפי קוד חשבון"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "385"
            row = row + 1
        End If

        If FormEnabled("320") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "הזדמנות מכירה"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "320"
            row = row + 1
        End If

        If FormEnabled("426") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "תשלומים לספקים"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "426"
            row = row + 1
        End If

        If FormEnabled("721") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "כניסה למלאי"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "721"
            row = row + 1
        End If

        If FormEnabled("720") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "יציאה מהמלאי"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "720"
            row = row + 1
        End If

        If FormEnabled("85") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "רשימת איסוף"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "85"
            row = row + 1
        End If

        If FormEnabled("229") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "פקודת יומן"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "229"
            row = row + 1
        End If


        If FormEnabled("65309") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "חשבון עסקה"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "65309"
            row = row + 1
        End If
        ' This row needs IsOPQTExists as well as FormEnabled; with And rather than AndAlso, both
        ' calls run every time.
        If IsOPQTExists() And FormEnabled("540000988") Then
            oDTDocTypes.Rows.Add()
            oDTDocTypes.Columns.Item("DocType").Cells.Item(row).Value = "הצעת מחיר לקניה"
            oDTDocTypes.Columns.Item("FormNum").Cells.Item(row).Value = "540000988"
            row = row + 1
        End If
        ' Resizing comes after all rows are added, so the widths fit the longest caption.
        oGridTypes.AutoResizeColumns()
        'Check
        Dim DocTypes() As String = oConfigTable.RepDocType.Split("|"c)
        Dim strTemp As String = ""

        ' The row counter is reused here; grid rows match the table rows one to one because the
        ' grid is bound to oDTDocTypes. A caption that appears more than once in the saved list
        ' just sets "Y" again, and rows with no match keep an empty Check.
        For row = 0 To oGridTypes.Rows.Count - 1
            For i As Integer = 0 To DocTypes.Length - 1
                If oDTDocTypes.GetValue("DocType", row) = DocTypes(i) Then
                    oDTDocTypes.SetValue("Check", row, "Y")
                End If
            Next
        Next

        ' This keeps the normal path from falling into the error handler.
        Exit Sub
ErrHandler:
        ' The error is shown briefly in the status bar and also logged, so it can be traced after
        ' the message is gone.
        oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        LogInfo("Error in sub RepForm::BuildDocTypesGrid: " & sStep & " : " & Err.Description)
    End Sub
#End Region


End Class
End Namespace
