' Stand-in for the SAP Business One client: its user, as a console on standard input. This is the
' stand-in's only addition to the UI API. One action a line, applied on the add-on's UI thread (the
' thread that called GetApplication and runs System.Windows.Forms.Application.Run), each finished
' before the next line is read. Words are split on blanks; "double quotes" keep blanks in a word.
' An item may be written ITEM or, for a grid or matrix cell, ITEM[COLUMN,ROW] (grid rows from 0,
' matrix rows from 1, row -1 = the column title).
'
'   menu UID                      choose a menu (MenuEvent before/after; a client menu opens its form)
'   menuform UID FORMTYPE         declare the form type that client menu UID opens
'   click FORM ITEM               click (et_CLICK; buttons, check boxes, option buttons: et_ITEM_PRESSED;
'                                 button "2" then closes the form, unless the add-on cancelled)
'   dblclick FORM ITEM            double click (et_DOUBLE_CLICK)
'   link FORM ITEM                press a link arrow (et_MATRIX_LINK_PRESSED)
'   type FORM ITEM TEXT           replace the text: keys each character (et_KEY_DOWN,
'                                 et_CHARACTER_PRESSED), then et_VALIDATE, et_LOST_FOCUS
'   key FORM ITEM KEY             press one key: a character, a number, tab, enter or backspace
'   combo FORM ITEM VALUE         pick a combo value or description (et_COMBO_SELECT)
'   cfl FORM ITEM [VALUE...]      pick rows in the item's choose-from-list (none = cancel)
'   answer N                      the button (1-3) the next SAP message box gets (default 1)
'   open TYPE UID [SPEC...]       open a form of the client itself, with et_FORM_LOAD; SPEC is
'                                 ITEM=VALUE (an edit), ITEM:KIND=VALUE (KIND edit, static, button,
'                                 check, combo, matrix: VALUE = rows of column 1, comma-separated,
'                                 "*" before a selected row) or @FIELD=VALUE (its DB data source)
'   activate FORM                 bring a form to the front (et_FORM_ACTIVATE)
'   data FORM load|add|update     the form's record is loaded, added or updated (FormDataEvent)
'   close FORM                    close a form (et_FORM_CLOSE, then et_FORM_UNLOAD)
'   show [FORM]                   print a form (default: the active one): items, values, grid rows,
'                                 its form menu (checked entries [x])
'   forms                         list the open forms
'   menus [UID]                   print the menu tree (under UID): ids and captions
'   trace on|off                  print every event delivered to the add-on
'   wait MS                       pause
'   # ...                         comment
' At the end of the input the add-on gets aet_ShutDown and the client closes it.

Imports System.Text
Imports System.Text.RegularExpressions

Friend Module Host
    Friend App As Application
    Private ui As System.Windows.Forms.Control
    Private formCount As Integer

    ' A collection's default member: by its key (a String) or by its 0-based position.
    Friend Function ByKey(Of T As Class)(list As List(Of T), index As Object, key As Func(Of T, String), what As String) As T
        If TypeOf index Is String Then
            Dim x = list.Find(Function(o) key(o) = CStr(index))
            If x Is Nothing Then Throw New ArgumentException(what & CStr(index))
            Return x
        End If
        Return list(CInt(index))
    End Function

    Friend Function IsHostId(id As String) As Boolean
        Return id <> "" AndAlso Regex.IsMatch(id, "^-?[0-9]+$")
    End Function

    Friend Function NewFormUID() As String
        Do
            formCount += 1
        Loop While App.Forms.List.Exists(Function(x) x.UniqueID = "F_" & formCount)
        Return "F_" & formCount
    End Function

    Friend Function Text(v As Object) As String
        If v Is Nothing Then Return ""
        If TypeOf v Is DateTime Then Return CDate(v).ToString("dd/MM/yyyy")
        Return CStr(v)
    End Function

    Friend Sub StartConsole()
        Console.OutputEncoding = New UTF8Encoding(False)
        ui = New System.Windows.Forms.Control()
        ui.CreateControl()
        Dim h = ui.Handle
        Dim t As New Threading.Thread(AddressOf ReadInput) With {.IsBackground = True, .Name = "SAP console"}
        t.Start()
    End Sub

    Private Sub ReadInput()
        Dim stdin As New IO.StreamReader(Console.OpenStandardInput(), Encoding.UTF8)
        Do
            Dim line = stdin.ReadLine()
            If line Is Nothing Then Exit Do
            line = line.Trim()
            If line = "" OrElse line.StartsWith("#") Then Continue Do
            Dim words = Split(line)
            If words(0) = "wait" Then Threading.Thread.Sleep(CInt(words(1))) : Continue Do
            ui.Invoke(New Action(Sub() Run(words)))
        Loop
        ui.Invoke(New Action(Sub()
                                 App.RaiseApp(BoAppEventTypes.aet_ShutDown)
                                 System.Windows.Forms.Application.Exit()
                             End Sub))
        Threading.Thread.Sleep(3000)
        Environment.Exit(0)
    End Sub

    Private Function Split(line As String) As List(Of String)
        Dim words As New List(Of String)
        For Each m As Match In Regex.Matches(line, """([^""]*)""|(\S+)")
            words.Add(If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value))
        Next
        Return words
    End Function

    Private Sub Run(w As List(Of String))
        Try
            Console.WriteLine("> " & String.Join(" ", w))
            Dim arg = Function(i As Integer) If(i < w.Count, w(i), "")
            Select Case w(0)
                Case "menu" : UserMenu(w(1))
                Case "menuform" : App.MenuForms(w(1)) = w(2)
                Case "click", "dblclick", "link"
                    Dim a = Address(w(1), w(2))
                    If a.Item Is Nothing Then Return
                    If w(0) = "link" Then
                        Pair(a.Item.Form, BoEventTypes.et_MATRIX_LINK_PRESSED, a.Item.UniqueID, a.Col, a.Row, Nothing)
                    Else
                        Click(a.Item, a.Col, a.Row, w(0) = "dblclick")
                    End If
                Case "type", "key"
                    Dim a = Address(w(1), w(2))
                    If a.Item Is Nothing Then Return
                    If w(0) = "key" Then
                        Key(a, KeyCode(arg(3)))
                    Else
                        SetText(a, "")
                        For Each c In arg(3)
                            Key(a, AscW(c))
                        Next
                        Pair(a.Item.Form, BoEventTypes.et_VALIDATE, a.Item.UniqueID, a.Col, a.Row, Nothing)
                        Pair(a.Item.Form, BoEventTypes.et_LOST_FOCUS, a.Item.UniqueID, a.Col, a.Row, Nothing)
                    End If
                Case "combo"
                    Dim a = Address(w(1), w(2))
                    If a.Item Is Nothing Then Return
                    Dim vv As ValidValues = If(TypeOf a.Item.Specific Is ComboBox, CType(a.Item.Specific, ComboBox).ValidValues, CType(CType(a.Item.Specific, Grid).Columns.Item(a.Col), ComboBoxColumn).ValidValues)
                    Dim v = vv.Find(arg(3), BoSearchKey.psk_ByValue).Value
                    Pair(a.Item.Form, BoEventTypes.et_COMBO_SELECT, a.Item.UniqueID, a.Col, a.Row, Sub() SetText(a, v))
                Case "cfl" : ChooseFromList(Address(w(1), w(2)), w.GetRange(3, w.Count - 3))
                Case "answer" : App.Answers.Enqueue(CInt(w(1)))
                Case "open" : OpenClientForm(w(1), arg(2), w.GetRange(Math.Min(3, w.Count), Math.Max(0, w.Count - 3)))
                Case "activate"
                    Dim f = App.Forms.Item(w(1))
                    f.Select()
                    Pair(f, BoEventTypes.et_FORM_ACTIVATE, "", "", -1, Nothing)
                Case "close" : App.Forms.Item(w(1)).Close()
                Case "data"
                    Dim f = App.Forms.Item(w(1))
                    Dim t = If(arg(2) = "add", BoEventTypes.et_FORM_DATA_ADD, If(arg(2) = "update", BoEventTypes.et_FORM_DATA_UPDATE, BoEventTypes.et_FORM_DATA_LOAD))
                    If App.RaiseFormData(f, t, True) Then App.RaiseFormData(f, t, False)
                Case "show"
                    Dim f = If(arg(1) = "", App.Forms.ActiveForm, App.Forms.Item(arg(1)))
                    If f Is Nothing Then Console.WriteLine("(no active form)") Else Show(f)
                Case "forms"
                    For Each f In App.Forms.List
                        Console.WriteLine("  {0} type={1} ""{2}""{3}", f.UniqueID, f.TypeEx, f.Title, If(f.Visible, "", " (hidden)"))
                    Next
                Case "menus"
                    Dim m = If(arg(1) = "", Nothing, App.Menus.Find(arg(1)))
                    If arg(1) <> "" AndAlso m Is Nothing Then Throw New ArgumentException("Menu - Not found: " & arg(1))
                    ShowMenus(If(m Is Nothing, App.Menus, m.SubMenus), "  ")
                Case "trace" : App.Trace = (arg(1) <> "off")
                Case Else : Console.WriteLine("unknown command: " & w(0))
            End Select
        Catch ex As Exception
            Console.WriteLine("[SAP] " & w(0) & " failed: " & ex.Message)
        End Try
    End Sub

    Private Structure Target
        Dim Item As Item, Col As String, Row As Integer
    End Structure

    Private Function Address(formUID As String, spec As String) As Target
        Dim t As New Target With {.Col = "", .Row = -1}
        Dim m = Regex.Match(spec, "^(.*)\[(.*),(-?[0-9]+)\]$")
        If m.Success Then spec = m.Groups(1).Value : t.Col = m.Groups(2).Value : t.Row = CInt(m.Groups(3).Value)
        t.Item = App.Forms.Item(formUID).Items.Item(spec)
        If Not t.Item.Enabled OrElse Not t.Item.Visible Then
            Console.WriteLine("[SAP] item {0} on {1} is disabled or hidden", spec, formUID)
            t.Item = Nothing
        End If
        Return t
    End Function

    ' One event, before and after; the action runs in between unless the add-on cancelled it.
    Private Function Pair(f As Form, t As BoEventTypes, item As String, col As String, row As Integer, action As Action, Optional ch As Integer = 0) As Boolean
        If Not App.RaiseItem(f, t, True, item, col, row, ch) Then Return False
        If action IsNot Nothing Then action()
        App.RaiseItem(f, t, False, item, col, row, ch)
        Return True
    End Function

    Friend Function ItemOf(spec As Object) As Item
        For Each f In App.Forms.List
            For Each it In f.Items.List
                If it.Specific Is spec Then Return it
            Next
        Next
        Throw New InvalidOperationException("The control is on no open form")
    End Function

    ' A click, from the console or from Item.Click / cell clicks; on a grid cell it selects the row.
    Friend Sub Click(it As Item, col As String, row As Integer, dbl As Boolean)
        Dim f = it.Form
        Dim spec = it.Specific
        Dim selectRow As Action =
            Sub()
                If row < 0 Then Return
                If TypeOf spec Is Grid Then
                    Dim g As Grid = spec
                    g.Sync()
                    If g.SelectionMode <> BoMatrixSelect.ms_None Then g.Selected.Clear() : g.Selected.Add(row)
                ElseIf TypeOf spec Is Matrix Then
                    CType(spec, Matrix).SelectedRows.Clear()
                    CType(spec, Matrix).SelectedRows.Add(row)
                End If
            End Sub
        If dbl Then
            Pair(f, BoEventTypes.et_DOUBLE_CLICK, it.UniqueID, col, row, selectRow)
            Return
        End If
        If Not Pair(f, BoEventTypes.et_CLICK, it.UniqueID, col, row, selectRow) Then Return
        Dim press As Action = Nothing
        If TypeOf spec Is Button Then
            press = Sub()
                    End Sub
        ElseIf TypeOf spec Is CheckBox Then
            press = Sub() CType(spec, CheckBox).Checked = Not CType(spec, CheckBox).Checked
        ElseIf TypeOf spec Is OptionBtn Then
            press = Sub() CType(spec, OptionBtn).Selected = True
        ElseIf TypeOf spec Is Grid AndAlso row >= 0 AndAlso col <> "" Then
            Dim gc = CType(spec, Grid).Columns.Item(col)
            If gc.Type = BoGridColumnType.gct_CheckBox AndAlso gc.Editable Then
                Dim dt = CType(spec, Grid).DataTable
                press = Sub() dt.SetValue(col, row, If(CStr(dt.GetValue(col, row)) = "Y", "N", "Y"))
            End If
        End If
        If press Is Nothing OrElse Not Pair(f, BoEventTypes.et_ITEM_PRESSED, it.UniqueID, col, row, press) Then Return
        ' The client closes a form when its item "2" (Cancel) was pressed and not cancelled.
        If it.UniqueID = "2" AndAlso TypeOf spec Is Button Then f.Close()
    End Sub

    Private Function KeyCode(k As String) As Integer
        Select Case k.ToLowerInvariant()
            Case "tab" : Return System.Windows.Forms.Keys.Tab
            Case "enter" : Return System.Windows.Forms.Keys.Enter
            Case "backspace" : Return System.Windows.Forms.Keys.Back
        End Select
        If k.Length > 1 AndAlso IsNumeric(k) Then Return CInt(k)
        Return AscW(k(0))
    End Function

    Private Function GetText(a As Target) As String
        If TypeOf a.Item.Specific Is EditText Then Return CType(a.Item.Specific, EditText).String
        If TypeOf a.Item.Specific Is Grid Then Return Text(CType(a.Item.Specific, Grid).DataTable.GetValue(a.Col, a.Row))
        If TypeOf a.Item.Specific Is Matrix Then Return CType(a.Item.Specific, Matrix).Columns.Item(a.Col).Cells.Item(a.Row).Specific.Value
        Throw New InvalidOperationException("Item " & a.Item.UniqueID & " takes no text")
    End Function

    Private Sub SetText(a As Target, v As String)
        Dim s = a.Item.Specific
        If TypeOf s Is EditText Then
            CType(s, EditText).String = v
        ElseIf TypeOf s Is ComboBox Then
            CType(s, ComboBox).H.Raw = v
        ElseIf TypeOf s Is Grid Then
            Dim g As Grid = s
            If Not g.Columns.Item(a.Col).Editable Then Throw New InvalidOperationException("Column " & a.Col & " is not editable")
            g.DataTable.SetValue(a.Col, a.Row, v)
        ElseIf TypeOf s Is Matrix Then
            CType(s, Matrix).Columns.Item(a.Col).Cells.Item(a.Row).Specific.Value = v
        Else
            Throw New InvalidOperationException("Item " & a.Item.UniqueID & " takes no text")
        End If
    End Sub

    ' A key: et_KEY_DOWN and et_CHARACTER_PRESSED; unless cancelled, the character goes into the field.
    Private Sub Key(a As Target, code As Integer)
        Dim f = a.Item.Form, uid = a.Item.UniqueID
        If Not App.RaiseItem(f, BoEventTypes.et_KEY_DOWN, True, uid, a.Col, a.Row, code) Then Return
        Pair(f, BoEventTypes.et_CHARACTER_PRESSED, uid, a.Col, a.Row,
             Sub()
                 If code = System.Windows.Forms.Keys.Back Then
                     Dim s = GetText(a)
                     If s <> "" Then SetText(a, s.Substring(0, s.Length - 1))
                 ElseIf code >= 32 Then
                     SetText(a, GetText(a) & ChrW(code))
                 End If
             End Sub, code)
        App.RaiseItem(f, BoEventTypes.et_KEY_DOWN, False, uid, a.Col, a.Row, code)
    End Sub

    Private Sub UserMenu(uid As String)
        Dim af = App.Forms.ActiveForm
        Dim m = App.Menus.Find(uid)
        If m Is Nothing AndAlso af IsNot Nothing Then m = af.Menu.Find(uid)
        If m IsNot Nothing AndAlso Not m.Enabled Then Console.WriteLine("[SAP] menu {0} is disabled", uid) : Return
        App.ActivateMenuItem(uid)
    End Sub

    ' The chooser of the item (or grid column) picks the given values; none given = cancelled.
    Private Sub ChooseFromList(a As Target, values As List(Of String))
        If a.Item Is Nothing Then Return
        Dim s = a.Item.Specific, cfl = "", field = ""
        If TypeOf s Is EditText Then
            cfl = CType(s, EditText).ChooseFromListUID : field = CType(s, EditText).ChooseFromListAlias
        ElseIf TypeOf s Is Button Then
            cfl = CType(s, Button).ChooseFromListUID
        ElseIf TypeOf s Is Grid Then
            Dim c As EditTextColumn = CType(s, Grid).Columns.Item(a.Col)
            cfl = c.ChooseFromListUID : field = c.ChooseFromListAlias
        End If
        If cfl = "" Then Throw New InvalidOperationException("Item " & a.Item.UniqueID & " has no choose-from-list")
        Dim f = a.Item.Form
        Dim chooser = f.ChooseFromLists.Item(cfl)
        If values.Count > 1 AndAlso Not chooser.Multi Then Throw New InvalidOperationException(cfl & " picks one row")
        If Not App.RaiseItem(f, BoEventTypes.et_CHOOSE_FROM_LIST, True, a.Item.UniqueID, a.Col, a.Row, 0, cfl) Then Return
        Dim picked As DataTable = Nothing
        If values.Count > 0 Then
            picked = New DataTable(cfl)
            picked.Columns.Add(If(field = "", "Code", field), BoFieldsType.ft_AlphaNumeric, 254)
            For Each v In values
                picked.Rows.Add()
                picked.SetValue(0, picked.Rows.Count - 1, v)
            Next
            If TypeOf s Is EditText Then CType(s, EditText).Value = values(0)
        End If
        App.RaiseItem(f, BoEventTypes.et_CHOOSE_FROM_LIST, False, a.Item.UniqueID, a.Col, a.Row, 0, cfl, picked)
    End Sub

    Friend Function OpenClientForm(formType As String, uid As String, specs As List(Of String)) As Form
        If uid = "" Then uid = NewFormUID()
        If App.Forms.List.Exists(Function(x) x.UniqueID = uid) Then Throw New ArgumentException("Form - Already exists: " & uid)
        Dim f As New Form(uid, formType, True)
        For Each spec In If(specs, New List(Of String))
            Dim m = Regex.Match(spec, "^(@?)([^=:]+)(?::(\w+))?=(.*)$")
            If Not m.Success Then Throw New ArgumentException("Bad form value: " & spec)
            Dim name = m.Groups(2).Value, kind = m.Groups(3).Value, v = m.Groups(4).Value
            If m.Groups(1).Value = "@" Then f.DataSources.DBDataSources.Item(0).Fields(name) = v : Continue For
            Select Case kind
                Case "", "edit" : CType(f.Items.Add(name, BoFormItemTypes.it_EDIT).Specific, EditText).Value = v
                Case "static" : CType(f.Items.Add(name, BoFormItemTypes.it_STATIC).Specific, StaticText).Caption = v
                Case "button" : CType(f.Items.Add(name, BoFormItemTypes.it_BUTTON).Specific, Button).Caption = v
                Case "check" : CType(f.Items.Add(name, BoFormItemTypes.it_CHECK_BOX).Specific, CheckBox).Checked = (v = "Y")
                Case "combo"
                    Dim cb As ComboBox = f.Items.Add(name, BoFormItemTypes.it_COMBO_BOX).Specific
                    cb.ValidValues.Add(v, v) : cb.Select(v, BoSearchKey.psk_ByValue)
                Case "matrix"
                    Dim rows = v.Split(","c)
                    Dim sel As New List(Of Integer)
                    For i = 0 To rows.Length - 1
                        If rows(i).StartsWith("*") Then sel.Add(i + 1) : rows(i) = rows(i).Substring(1)
                    Next
                    Dim it As New Item(f, name, CType(127, BoFormItemTypes), Nothing)
                    f.Items.List.Add(it)
                    it.SetSpecific(New Matrix(it, rows, sel))
                Case Else : Throw New ArgumentException("Unknown item kind: " & kind)
            End Select
        Next
        App.Forms.List.Add(f)
        If Not App.RaiseItem(f, BoEventTypes.et_FORM_LOAD, True) Then App.Forms.List.Remove(f) : Return Nothing
        f.Visible = True
        App.RaiseItem(f, BoEventTypes.et_FORM_LOAD, False)
        Return f
    End Function

    Private Sub Show(f As Form)
        Console.WriteLine("[form {0}] type={1} title=""{2}"" mode={3}{4}", f.UniqueID, f.TypeEx, f.Title, f.Mode, If(f.Visible, "", " (hidden)"))
        For Each it In f.Items.List
            Dim s = it.Specific, d As String
            If TypeOf s Is EditText Then
                d = "edit """ & CType(s, EditText).String & """"
            ElseIf TypeOf s Is StaticText Then
                d = "static """ & CType(s, StaticText).Caption & """"
            ElseIf TypeOf s Is Button Then
                d = "button """ & CType(s, Button).Caption & """" & If(CType(s, Button).Image = "", "", " image=" & IO.Path.GetFileName(CType(s, Button).Image.Replace("\", "/")))
            ElseIf TypeOf s Is CheckBox Then
                d = "check " & If(CType(s, CheckBox).Checked, "[x]", "[ ]") & " """ & CType(s, CheckBox).Caption & """"
            ElseIf TypeOf s Is OptionBtn Then
                d = "option " & If(CType(s, OptionBtn).Selected, "(*)", "( )") & " """ & CType(s, OptionBtn).Caption & """"
            ElseIf TypeOf s Is ComboBox Then
                Dim sel = CType(s, ComboBox).Selected
                d = "combo " & If(sel Is Nothing, "(none)", """" & sel.Value & """ (" & sel.Description & ")") & ", " & CType(s, ComboBox).ValidValues.Count & " values"
            ElseIf TypeOf s Is Grid Then
                d = "grid " & CType(s, Grid).Rows.Count & " rows"
            ElseIf TypeOf s Is Matrix Then
                d = "matrix " & CType(s, Matrix).Columns.Item(1).Cells.Count & " rows"
            Else
                d = it.Type.ToString()
            End If
            Console.WriteLine("  {0}: {1}{2}{3}", it.UniqueID, d, If(it.Visible, "", " (hidden)"), If(it.Enabled, "", " (disabled)"))
            If TypeOf s Is Grid AndAlso CType(s, Grid).DataTable IsNot Nothing Then ShowGrid(s)
        Next
        If f.Menu.List.Count > 0 Then Console.WriteLine("  form menu:") : ShowMenus(f.Menu, "    ")
    End Sub

    Private Sub ShowMenus(ms As Menus, indent As String)
        For Each m In ms.List
            Console.WriteLine("{0}{1} ""{2}""{3}{4}{5}", indent, m.UID, m.Caption, If(m.Type = BoMenuType.mt_POPUP, " >", ""), If(m.Enabled, "", " (disabled)"), If(m.Checked, " [x]", ""))
            ShowMenus(m.SubMenus, indent & "  ")
        Next
    End Sub

    Private Sub ShowGrid(g As Grid)
        Dim cols As New List(Of GridColumn)
        For Each c As GridColumn In g.Columns
            If c.Visible Then cols.Add(c)
        Next
        Console.WriteLine("    | " & String.Join(" | ", cols.ConvertAll(Function(c) c.UniqueID)))
        For r = 0 To g.Rows.Count - 1
            Dim row = r
            Console.WriteLine("   {0}{1}| {2}", r, If(g.Rows.IsSelected(r), "*", " "), String.Join(" | ", cols.ConvertAll(Function(c) Text(g.DataTable.GetValue(c.UniqueID, row)))))
        Next
    End Sub
End Module
