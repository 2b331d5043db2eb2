' Stand-in for the SAP Business One UI API (SAPbouiCOM): forms, items and the controls behind
' Item.Specific (edit, static, button, check box, option button, combo box, grid, matrix), in memory.
' Forms of the client itself (opened from the console or by a menu of the client) are "host" forms:
' their item lists belong to the client, so an item of the client (its UID a number, as the client's
' own items are) asked for the first time is made as an edit; other UIDs are the add-on's own items.

Public Class Forms
    Friend ReadOnly List As New List(Of Form)   ' in activation order, the active form last

    Default Public ReadOnly Property Item(Index As Object) As Form
        Get
            If TypeOf Index Is String Then
                Dim f = List.Find(Function(x) x.UniqueID = CStr(Index))
                If f Is Nothing Then Throw New ArgumentException("Form - Invalid Form: " & CStr(Index))
                Return f
            End If
            Dim i As Integer = CInt(Index)
            If i < 0 OrElse i >= List.Count Then Throw New ArgumentException("Form - Invalid Form index: " & i)
            Return List(i)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Public ReadOnly Property ActiveForm As Form
        Get
            For i = List.Count - 1 To 0 Step -1
                If List(i).Visible Then Return List(i)
            Next
            Return Nothing
        End Get
    End Property

    Public Function AddEx(CreationPackage As FormCreationParams) As Form
        Dim uid = CreationPackage.UniqueID
        If uid = "" Then uid = Host.NewFormUID()
        If List.Exists(Function(x) x.UniqueID = uid) Then Throw New ArgumentException("Form - Already exists: " & uid)
        Dim f As New Form(uid, CreationPackage.FormType, False)
        List.Add(f)
        Return f
    End Function

    Public Function GetForm(Type As String, Count As Integer) As Form
        Dim n = 0
        For Each f In List
            If f.TypeEx = Type Then
                n += 1
                If n = Count Then Return f
            End If
        Next
        Throw New ArgumentException("Form - Not found: type " & Type & ", count " & Count)
    End Function

    Friend Sub Activate(f As Form)
        List.Remove(f)
        List.Add(f)
    End Sub
End Class

Public Class Form
    Private ReadOnly uid As String, typ As String
    Friend ReadOnly IsHost As Boolean
    Friend Closing As Boolean
    Private vis As Boolean
    Private ReadOnly mItems As Items
    Private ReadOnly mData As DataSource
    Private ReadOnly mMenu As New Menus(Nothing)
    Private ReadOnly mCfl As New ChooseFromListCollection()

    Friend Sub New(uid As String, type As String, host As Boolean)
        Me.uid = uid : typ = type : IsHost = host
        mItems = New Items(Me)
        mData = New DataSource(Me)
    End Sub

    Public ReadOnly Property UniqueID As String
        Get
            Return uid
        End Get
    End Property
    Public ReadOnly Property TypeEx As String
        Get
            Return typ
        End Get
    End Property
    Public ReadOnly Property Type As Integer
        Get
            Dim n As Integer
            Return If(Integer.TryParse(typ, n), n, 0)
        End Get
    End Property
    Public Property Title As String = ""
    Public Property Left As Integer
    Public Property Top As Integer
    Public Property Width As Integer = 600
    Public Property Height As Integer = 400
    Public Property ClientWidth As Integer
        Get
            Return Width - 16
        End Get
        Set(value As Integer)
            Width = value + 16
        End Set
    End Property
    Public ReadOnly Property ClientHeight As Integer
        Get
            Return Height - 38
        End Get
    End Property
    Public Property Visible As Boolean
        Get
            Return vis
        End Get
        Set(value As Boolean)
            vis = value
            If value Then Host.App.Forms.Activate(Me)
        End Set
    End Property
    Public Property Mode As BoFormMode = BoFormMode.fm_OK_MODE
    Public Property State As BoFormStateEnum = BoFormStateEnum.fs_Restore
    Public Property DefButton As String = ""
    Public Property ActiveItem As String = ""
    Public ReadOnly Property Items As Items
        Get
            Return mItems
        End Get
    End Property
    Public ReadOnly Property DataSources As DataSource
        Get
            Return mData
        End Get
    End Property
    Public ReadOnly Property Menu As Menus
        Get
            Return mMenu
        End Get
    End Property
    Public ReadOnly Property ChooseFromLists As ChooseFromListCollection
        Get
            Return mCfl
        End Get
    End Property
    ''' <summary>
    ''' Empty here, so freezing has no effect. In SAPbouiCOM, Freeze(True) holds back redrawing
    ''' until Freeze(False).
    ''' </summary>
    Public Sub Freeze(newVal As Boolean)
    End Sub
    Public Sub [Select]()
        Visible = True
    End Sub
    ''' <summary>
    ''' Empty here. In SAPbouiCOM, Update redraws the form.
    ''' </summary>
    Public Sub Update()
    End Sub

    ' Closing raises et_FORM_CLOSE and then et_FORM_UNLOAD; a False BubbleEvent on a before pass keeps the form.
    Public Sub Close()
        Dim app = Host.App
        If Closing OrElse Not app.Forms.List.Contains(Me) Then Return
        Closing = True
        Try
            If Not app.RaiseItem(Me, BoEventTypes.et_FORM_CLOSE, True) Then Return
            app.RaiseItem(Me, BoEventTypes.et_FORM_CLOSE, False)
            If Not app.RaiseItem(Me, BoEventTypes.et_FORM_UNLOAD, True) Then Return
            vis = False
            app.Forms.List.Remove(Me)
            app.RaiseItem(Me, BoEventTypes.et_FORM_UNLOAD, False)
        Finally
            Closing = False
        End Try
    End Sub
End Class

Public Class Items
    Implements IEnumerable
    Friend ReadOnly List As New List(Of Item)
    Private ReadOnly form As Form
    Friend Sub New(f As Form)
        form = f
    End Sub

    Friend Function Find(uid As String) As Item
        Dim it = List.Find(Function(x) x.UniqueID = uid)
        ' Items 1 and 2 of the client's forms are its OK/Add/Find and Cancel buttons.
        If it Is Nothing AndAlso form.IsHost AndAlso IsHostId(uid) Then it = Add(uid, If(uid = "1" OrElse uid = "2", BoFormItemTypes.it_BUTTON, BoFormItemTypes.it_EDIT))
        Return it
    End Function

    Default Public ReadOnly Property Item(Index As Object) As Item
        Get
            If TypeOf Index Is String Then
                Dim it = Find(CStr(Index))
                If it Is Nothing Then Throw New ArgumentException("Item - Invalid item: " & CStr(Index) & " on form " & form.UniqueID)
                Return it
            End If
            Dim i As Integer = CInt(Index)
            If i < 0 OrElse i >= List.Count Then Throw New ArgumentException("Item - Invalid index: " & i)
            Return List(i)
        End Get
    End Property

    Public Function Add(UID As String, Type As BoFormItemTypes) As Item
        If List.Exists(Function(x) x.UniqueID = UID) Then Throw New ArgumentException("Item - Already exists: " & UID)
        Dim it As New Item(form, UID, Type)
        List.Add(it)
        Return it
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List.ToArray().GetEnumerator()
    End Function
End Class

Public Class Item
    Friend ReadOnly Form As Form
    Private ReadOnly uid As String, typ As BoFormItemTypes
    Private spec As Object

    Friend Sub SetSpecific(s As Object)
        spec = s
    End Sub

    Friend Sub New(f As Form, uid As String, type As BoFormItemTypes, Optional specific As Object = Nothing)
        Form = f : Me.uid = uid : typ = type
        spec = specific
        If spec Is Nothing Then
            Select Case type
                Case BoFormItemTypes.it_BUTTON : spec = New Button()
                Case BoFormItemTypes.it_STATIC : spec = New StaticText()
                Case BoFormItemTypes.it_EDIT, BoFormItemTypes.it_EXTEDIT : spec = New EditText(Me)
                Case BoFormItemTypes.it_COMBO_BOX : spec = New ComboBox(Me)
                Case BoFormItemTypes.it_CHECK_BOX : spec = New CheckBox(Me)
                Case BoFormItemTypes.it_OPTION_BUTTON : spec = New OptionBtn(Me)
                Case BoFormItemTypes.it_GRID : spec = New Grid()
            End Select
        End If
    End Sub

    Public ReadOnly Property UniqueID As String
        Get
            Return uid
        End Get
    End Property
    Public ReadOnly Property Type As BoFormItemTypes
        Get
            Return typ
        End Get
    End Property
    Public Property Left As Integer
    Public Property Top As Integer
    Public Property Width As Integer = 80
    Public Property Height As Integer = 15
    Public Property Visible As Boolean = True
    Public Property Enabled As Boolean = True
    Public Property LinkTo As String = ""
    Public Property BackColor As Integer
    Public Property FromPane As Integer
    Public Property ToPane As Integer
    Public Property TextStyle As Integer
    Public ReadOnly Property Specific As Object
        Get
            Return spec
        End Get
    End Property
    ''' <summary>
    ''' ClickType is ignored and every call is a plain single click. SAPbouiCOM honours the other
    ''' click types, such as a double click.
    ''' </summary>
    Public Sub Click(Optional ClickType As BoCellClickType = BoCellClickType.ct_Regular)
        Host.Click(Me, "", -1, False)
    End Sub
End Class

Public Class DataBind
    Friend [Alias] As String
    ''' <summary>
    ''' TableName is ignored, so only user data sources can be bound. In SAPbouiCOM, a table name
    ''' binds the control to a field of that DB data source.
    ''' </summary>
    Public Sub SetBound(Bound As Boolean, Optional TableName As String = "", Optional [Alias] As String = "")
        Me.Alias = If(Bound, [Alias], Nothing)
    End Sub
End Class

' A control's value lives in its own field, or in the form's user data source it is bound to.
Friend Class Holder
    Friend ReadOnly Owner As Item
    Friend ReadOnly Bind As New DataBind()
    Private own As String
    Friend Sub New(owner As Item, initial As String)
        Me.Owner = owner : own = initial
    End Sub
    Friend Property Raw As String
        Get
            Dim u = Source()
            Return If(u Is Nothing, own, u.ValueEx)
        End Get
        Set(value As String)
            Dim u = Source()
            If u Is Nothing Then own = If(value, "") Else u.ValueEx = If(value, "")
        End Set
    End Property
    Private Function Source() As UserDataSource
        If Bind.Alias Is Nothing OrElse Owner Is Nothing Then Return Nothing
        Return Owner.Form.DataSources.UserDataSources.Find(Bind.Alias)
    End Function
End Class

Public Class StaticText
    Public Property Caption As String = ""
End Class

Public Class EditText
    Friend ReadOnly H As Holder
    Friend Sub New(owner As Item, Optional value As String = "")
        H = New Holder(owner, value)
    End Sub
    Public ReadOnly Property DataBind As DataBind
        Get
            Return H.Bind
        End Get
    End Property
    Public Property Value As String
        Get
            Return H.Raw
        End Get
        Set(value As String)
            H.Raw = value
        End Set
    End Property
    ''' <summary>
    ''' Gives the same text as Value here. In SAPbouiCOM, String is the text as shown, which for
    ''' dates and numbers can differ from Value.
    ''' </summary>
    Public Property [String] As String
        Get
            Return H.Raw
        End Get
        Set(value As String)
            H.Raw = value
        End Set
    End Property
    Public Property Active As Boolean
        Get
            Return H.Owner IsNot Nothing AndAlso H.Owner.Form.ActiveItem = H.Owner.UniqueID
        End Get
        Set(value As Boolean)
            If value AndAlso H.Owner IsNot Nothing Then H.Owner.Form.ActiveItem = H.Owner.UniqueID
        End Set
    End Property
    Public Property ChooseFromListUID As String = ""
    Public Property ChooseFromListAlias As String = ""
End Class

Public Class Button
    Public Property Caption As String = ""
    Public Property Image As String = ""
    Public Property Type As BoButtonTypes = BoButtonTypes.bt_Caption
    Public Property ChooseFromListUID As String = ""
End Class

Public Class CheckBox
    Friend ReadOnly H As Holder
    Friend Sub New(owner As Item)
        H = New Holder(owner, "N")
    End Sub
    Public ReadOnly Property DataBind As DataBind
        Get
            Return H.Bind
        End Get
    End Property
    Public Property Caption As String = ""
    Public Property Checked As Boolean
        Get
            Return H.Raw = "Y"
        End Get
        Set(value As Boolean)
            H.Raw = If(value, "Y", "N")
        End Set
    End Property
End Class

Public Class OptionBtn
    Friend ReadOnly H As Holder
    Friend Group As New List(Of OptionBtn)
    Friend Sub New(owner As Item)
        H = New Holder(owner, "N")
        Group.Add(Me)
    End Sub
    Public ReadOnly Property DataBind As DataBind
        Get
            Return H.Bind
        End Get
    End Property
    Public Property Caption As String = ""
    Public Property Selected As Boolean
        Get
            Return H.Raw = "Y"
        End Get
        Set(value As Boolean)
            If value Then
                For Each o In Group
                    If o IsNot Me Then o.H.Raw = "N"
                Next
            End If
            H.Raw = If(value, "Y", "N")
        End Set
    End Property
    Public Sub GroupWith(ItemUID As String)
        Dim other As OptionBtn = H.Owner.Form.Items.Item(ItemUID).Specific
        For Each o In Group
            If Not other.Group.Contains(o) Then other.Group.Add(o)
        Next
        For Each o In other.Group
            o.Group = other.Group
        Next
    End Sub
End Class

Public Class ComboBox
    Friend ReadOnly H As Holder
    Private ReadOnly values As New ValidValues()
    Friend Sub New(owner As Item)
        H = New Holder(owner, "")
    End Sub
    Public ReadOnly Property DataBind As DataBind
        Get
            Return H.Bind
        End Get
    End Property
    Public ReadOnly Property ValidValues As ValidValues
        Get
            Return values
        End Get
    End Property
    Public ReadOnly Property Selected As ValidValue
        Get
            Dim v = H.Raw
            Return values.List.Find(Function(x) x.Value = v)
        End Get
    End Property
    Public Property Active As Boolean
    ' By value or by description (the other kind is tried when the first finds nothing), or by index.
    Public Sub [Select](Index As Object, Optional SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
        H.Raw = values.Find(Index, SearchKey).Value
    End Sub
End Class

Public Class ValidValues
    Friend ReadOnly List As New List(Of ValidValue)
    Public Function Add(Value As String, Description As String) As ValidValue
        Dim v As New ValidValue(Value, Description)
        List.Add(v)
        Return v
    End Function
    Friend Function Find(Index As Object, key As BoSearchKey) As ValidValue
        Dim s = CStr(Index)
        Dim v As ValidValue = Nothing
        If key = BoSearchKey.psk_Index Then
            Dim i As Integer
            If Integer.TryParse(s, i) AndAlso i >= 0 AndAlso i < List.Count Then v = List(i)
        Else
            Dim byValue = List.Find(Function(x) x.Value = s)
            Dim byDesc = List.Find(Function(x) x.Description = s)
            v = If(key = BoSearchKey.psk_ByValue, If(byValue, byDesc), If(byDesc, byValue))
        End If
        If v Is Nothing Then Throw New ArgumentException("Valid value not found: " & s)
        Return v
    End Function
    Public Sub Remove(Index As Object, Optional SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
        List.Remove(Find(Index, SearchKey))
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property
End Class

Public Class ValidValue
    Private ReadOnly v As String, d As String
    Friend Sub New(value As String, description As String)
        v = If(value, "") : d = If(description, "")
    End Sub
    Public ReadOnly Property Value As String
        Get
            Return v
        End Get
    End Property
    Public ReadOnly Property Description As String
        Get
            Return d
        End Get
    End Property
End Class

' --- matrix (items of the client's own forms): column 0 holds row numbers, column 1 the values ---
Public Class Matrix
    Private ReadOnly cols As New Columns()
    Friend ReadOnly SelectedRows As New HashSet(Of Integer)
    Friend Sub New(owner As Item, values As IEnumerable(Of String), selected As IEnumerable(Of Integer))
        Dim nums As New Column("#", owner), vals As New Column("1", owner)
        Dim r = 0
        For Each v In values
            r += 1
            nums.Cells.List.Add(New Cell(nums, r, r.ToString()))
            vals.Cells.List.Add(New Cell(vals, r, v))
        Next
        cols.List.Add(nums) : cols.List.Add(vals)
        SelectedRows.UnionWith(selected)
    End Sub
    Public ReadOnly Property Columns As Columns
        Get
            Return cols
        End Get
    End Property
    Public Function IsRowSelected(RowNumber As Integer) As Boolean
        Return SelectedRows.Contains(RowNumber)
    End Function
End Class

Public Class Columns
    Friend ReadOnly List As New List(Of Column)
    Default Public ReadOnly Property Item(Index As Object) As Column
        Get
            Return ByKey(List, Index, Function(x) x.UID, "Column not found: ")
        End Get
    End Property
End Class

Public Class Column
    Friend ReadOnly UID As String, Owner As Item
    Private ReadOnly mCells As New Cells()
    Friend Sub New(uid As String, owner As Item)
        Me.UID = uid : Me.Owner = owner
    End Sub
    Public ReadOnly Property Cells As Cells
        Get
            Return mCells
        End Get
    End Property
End Class

Public Class Cells
    Friend ReadOnly List As New List(Of Cell)
    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(Index As Object) As Cell
        Get
            Dim i As Integer = CInt(Index)
            If i < 1 OrElse i > List.Count Then Throw New ArgumentException("Row out of range: " & i)
            Return List(i - 1)
        End Get
    End Property
End Class

Public Class Cell
    Private ReadOnly col As Column, row As Integer, edit As EditText
    Friend Sub New(c As Column, r As Integer, value As String)
        col = c : row = r
        edit = New EditText(Nothing, value)
    End Sub
    Public ReadOnly Property Specific As Object
        Get
            Return edit
        End Get
    End Property
    ''' <summary>
    ''' ClickType and ModifiersMask are ignored here, as in Item.Click, so a modifier key or other
    ''' click type changes nothing.
    ''' </summary>
    Public Sub Click(Optional ClickType As BoCellClickType = BoCellClickType.ct_Regular, Optional ModifiersMask As Integer = 0)
        Host.Click(col.Owner, col.UID, row, False)
    End Sub
End Class

' --- grid over a DataTable; its columns follow the table's columns ---
Public Class Grid
    Private table As DataTable
    Private seenVersion As Integer = -1
    Private ReadOnly mColumns As New GridColumns(Me)
    Private ReadOnly mRows As New GridRows(Me)
    Friend ReadOnly Selected As New SortedSet(Of Integer)

    Public Property DataTable As DataTable
        Get
            Return table
        End Get
        Set(value As DataTable)
            table = value
            seenVersion = -1
        End Set
    End Property
    Public ReadOnly Property Columns As GridColumns
        Get
            Sync()
            Return mColumns
        End Get
    End Property
    Public ReadOnly Property Rows As GridRows
        Get
            Return mRows
        End Get
    End Property
    Public ReadOnly Property RowHeaders As New RowHeaders()
    Public Property SelectionMode As BoMatrixSelect = BoMatrixSelect.ms_Auto
    ''' <summary>
    ''' Empty here. SAPbouiCOM sizes the grid's columns to their contents.
    ''' </summary>
    Public Sub AutoResizeColumns()
    End Sub

    Friend Sub Sync()
        If table Is Nothing OrElse table.Version = seenVersion Then Return
        seenVersion = table.Version
        Selected.Clear()
        mColumns.List.Clear()
        For Each c In table.Cols
            mColumns.List.Add(New ComboBoxColumn(Me, c.Name))
        Next
    End Sub
End Class

Public Class GridRows
    Private ReadOnly grid As Grid
    Friend Sub New(g As Grid)
        grid = g
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return If(grid.DataTable Is Nothing, 0, grid.DataTable.Data.Count)
        End Get
    End Property
    Public Function IsSelected(RowIndex As Integer) As Boolean
        grid.Sync()
        Return RowIndex < Count AndAlso grid.Selected.Contains(RowIndex)
    End Function
    ''' <summary>
    ''' Only Count is offered here. SAPbouiCOM's SelectedRows also gives each selected row by
    ''' position.
    ''' </summary>
    Public ReadOnly Property SelectedRows As SelectedRows
        Get
            grid.Sync()
            Dim n = Count
            Dim k = 0
            For Each r In grid.Selected
                If r < n Then k += 1
            Next
            Return New SelectedRows(k)
        End Get
    End Property
End Class

Public Class SelectedRows
    Private ReadOnly n As Integer
    Friend Sub New(count As Integer)
        n = count
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return n
        End Get
    End Property
End Class

Public Class RowHeaders
    Public Property Width As Integer = 20
End Class

Public Class GridColumns
    Implements IEnumerable
    Friend ReadOnly List As New List(Of GridColumn)
    Private ReadOnly grid As Grid
    Friend Sub New(g As Grid)
        grid = g
    End Sub
    Default Public ReadOnly Property Item(Index As Object) As GridColumn
        Get
            grid.Sync()
            Return ByKey(List, Index, Function(x) x.UniqueID, "Grid column not found: ")
        End Get
    End Property
    Public ReadOnly Property Count As Integer
        Get
            grid.Sync()
            Return List.Count
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        grid.Sync()
        Return List.ToArray().GetEnumerator()
    End Function
End Class

Public Class GridColumn
    Friend ReadOnly Grid As Grid
    Private ReadOnly uid As String
    Private ReadOnly title As New ColumnTitle()
    Friend Sub New(g As Grid, uid As String)
        Grid = g : Me.uid = uid
        title.Caption = uid
    End Sub
    Public ReadOnly Property UniqueID As String
        Get
            Return uid
        End Get
    End Property
    Public Property Type As BoGridColumnType = BoGridColumnType.gct_EditText
    Public Property Editable As Boolean = True
    Public Property Visible As Boolean = True
    Public Property Width As Integer = 60
    Public Property RightJustified As Boolean
    Public ReadOnly Property TitleObject As ColumnTitle
        Get
            Return title
        End Get
    End Property
    Public Sub Click(rowIndex As Integer, Optional doubleClick As Boolean = False, Optional ModifiersMask As Integer = 0)
        Host.Click(Host.ItemOf(Grid), uid, rowIndex, doubleClick)
    End Sub
End Class

Public Class ColumnTitle
    Public Property Caption As String = ""
End Class

' One column object serves as GridColumn, EditTextColumn and ComboBoxColumn, whatever its Type.
Public Class EditTextColumn
    Inherits GridColumn
    Friend Sub New(g As Grid, uid As String)
        MyBase.New(g, uid)
    End Sub
    Public Property ChooseFromListUID As String = ""
    Public Property ChooseFromListAlias As String = ""
    Public Property LinkedObjectType As BoLinkedObject = BoLinkedObject.lf_None
    Public Function GetText(RowIndex As Integer) As String
        Return Host.Text(Grid.DataTable.GetValue(UniqueID, RowIndex))
    End Function
End Class

Public Class ComboBoxColumn
    Inherits EditTextColumn
    Private ReadOnly values As New ValidValues()
    Friend Sub New(g As Grid, uid As String)
        MyBase.New(g, uid)
    End Sub
    Public Property DisplayType As BoComboDisplayType = BoComboDisplayType.cdt_Value
    Public ReadOnly Property ValidValues As ValidValues
        Get
            Return values
        End Get
    End Property
End Class
