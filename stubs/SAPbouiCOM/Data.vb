' Stand-in for the SAP Business One UI API (SAPbouiCOM): a form's data sources (user data sources,
' the client's DB data sources, DataTables). DataTable.ExecuteQuery runs the SQL on the company
' database through ODBC (the "odbc=" part of the connection string, see Application.vb).

Imports System.Data.Odbc

Public Class DataSource
    Private ReadOnly uds As New UserDataSources()
    Private ReadOnly dbs As DBDataSources
    Private ReadOnly dts As New DataTables()
    Friend Sub New(f As Form)
        dbs = New DBDataSources(f)
    End Sub
    Public ReadOnly Property UserDataSources As UserDataSources
        Get
            Return uds
        End Get
    End Property
    Public ReadOnly Property DBDataSources As DBDataSources
        Get
            Return dbs
        End Get
    End Property
    Public ReadOnly Property DataTables As DataTables
        Get
            Return dts
        End Get
    End Property
End Class

Public Class UserDataSources
    Friend ReadOnly List As New List(Of UserDataSource)
    Friend Function Find(uid As String) As UserDataSource
        Return List.Find(Function(x) x.UID = uid)
    End Function
    ''' <summary>
    ''' DataType and Length are ignored, so the source only ever holds a string in ValueEx. In
    ''' SAPbouiCOM, a user data source keeps its type and length.
    ''' </summary>
    Public Function Add(UID As String, DataType As BoDataType, Optional Length As Integer = 254) As UserDataSource
        If Find(UID) IsNot Nothing Then Throw New ArgumentException("User data source already exists: " & UID)
        Dim u As New UserDataSource(UID)
        List.Add(u)
        Return u
    End Function
    Default Public ReadOnly Property Item(Index As Object) As UserDataSource
        Get
            If TypeOf Index Is String Then
                Dim u = Find(CStr(Index))
                If u Is Nothing Then Throw New ArgumentException("User data source not found: " & CStr(Index))
                Return u
            End If
            Return List(CInt(Index))
        End Get
    End Property
End Class

Public Class UserDataSource
    Friend ReadOnly UID As String
    Friend Sub New(uid As String)
        Me.UID = uid
    End Sub
    Public Property ValueEx As String = ""
End Class

' The client's own data sources of its forms; the console's "open" fills their fields.
Public Class DBDataSources
    Friend ReadOnly List As New List(Of DBDataSource)
    Private ReadOnly form As Form
    Friend Sub New(f As Form)
        form = f
    End Sub
    Default Public ReadOnly Property Item(Index As Object) As DBDataSource
        Get
            If List.Count = 0 AndAlso form.IsHost Then List.Add(New DBDataSource())
            ' Any name gives the first data source here, whatever table it names. SAPbouiCOM picks
            ' the DB data source of that table.
            If TypeOf Index Is String Then Return List(0)
            Dim i As Integer = CInt(Index)
            If i < 0 OrElse i >= List.Count Then Throw New ArgumentException("DB data source not found: " & i)
            Return List(i)
        End Get
    End Property
End Class

Public Class DBDataSource
    Friend ReadOnly Fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' RecordNumber is ignored, so each field has one value. SAPbouiCOM reads the field at that
    ''' record of the source.
    ''' </summary>
    Public Function GetValue(Index As Object, RecordNumber As Integer) As String
        Dim v As String = Nothing
        Return If(Fields.TryGetValue(CStr(Index), v), v, "")
    End Function
End Class

Public Class DataTables
    Friend ReadOnly List As New List(Of DataTable)
    Public Function Add(UID As String) As DataTable
        If List.Exists(Function(x) x.UID = UID) Then Throw New ArgumentException("Data table already exists: " & UID)
        Dim t As New DataTable(UID)
        List.Add(t)
        Return t
    End Function
    Default Public ReadOnly Property Item(Index As Object) As DataTable
        Get
            Return ByKey(List, Index, Function(x) x.UID, "Data table not found: ")
        End Get
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property
End Class

Public Class DataTable
    Friend ReadOnly UID As String
    Friend ReadOnly Cols As New List(Of DataColumn)
    Friend ReadOnly Data As New List(Of Object())
    Friend Version As Integer           ' goes up whenever the columns change (grids follow it)
    Private ReadOnly mColumns As DataColumns
    Private ReadOnly mRows As DataRows

    Friend Sub New(uid As String)
        Me.UID = uid
        mColumns = New DataColumns(Me)
        mRows = New DataRows(Me)
    End Sub
    Public ReadOnly Property Columns As DataColumns
        Get
            Return mColumns
        End Get
    End Property
    Public ReadOnly Property Rows As DataRows
        Get
            Return mRows
        End Get
    End Property

    Public Sub ExecuteQuery(QueryStr As String)
        Dim cs = Host.App.OdbcString
        If cs = "" Then Throw New InvalidOperationException("No company database: the connection string has no odbc=")
        Using cn As New OdbcConnection(cs)
            cn.Open()
            Using cmd As New OdbcCommand(QueryStr, cn), rd = cmd.ExecuteReader()
                Clear()
                For i = 0 To rd.FieldCount - 1
                    Dim t = rd.GetFieldType(i)
                    Cols.Add(New DataColumn(Me, rd.GetName(i), If(t Is GetType(DateTime), BoFieldsType.ft_Date, BoFieldsType.ft_AlphaNumeric), t))
                Next
                Do While rd.Read()
                    Dim row(Cols.Count - 1) As Object
                    For i = 0 To Cols.Count - 1
                        row(i) = Cols(i).Convert(rd.GetValue(i))
                    Next
                    Data.Add(row)
                Loop
            End Using
        End Using
        Version += 1
    End Sub

    Friend Function ColumnIndex(Column As Object) As Integer
        If TypeOf Column Is String Then
            Dim i = Cols.FindIndex(Function(c) c.Name = CStr(Column))
            If i < 0 Then Throw New ArgumentException("Data table " & UID & ": column not found: " & CStr(Column))
            Return i
        End If
        Dim n As Integer = CInt(Column)
        If n < 0 OrElse n >= Cols.Count Then Throw New ArgumentException("Data table " & UID & ": column index out of range: " & n)
        Return n
    End Function

    Private Function RowOf(rowIndex As Integer) As Object()
        If rowIndex < 0 OrElse rowIndex >= Data.Count Then Throw New ArgumentException("Data table " & UID & ": row out of range: " & rowIndex)
        Return Data(rowIndex)
    End Function

    Public Function GetValue(Column As Object, rowIndex As Integer) As Object
        Return RowOf(rowIndex)(ColumnIndex(Column))
    End Function

    Public Sub SetValue(Column As Object, rowIndex As Integer, Value As Object)
        Dim i = ColumnIndex(Column)
        RowOf(rowIndex)(i) = Cols(i).Convert(Value)
    End Sub

    ' Removes the rows and the columns.
    Public Sub Clear()
        Cols.Clear()
        Data.Clear()
        Version += 1
    End Sub
End Class

Public Class DataColumns
    Private ReadOnly table As DataTable
    Friend Sub New(t As DataTable)
        table = t
    End Sub
    Default Public ReadOnly Property Item(Index As Object) As DataColumn
        Get
            Return table.Cols(table.ColumnIndex(Index))
        End Get
    End Property
    ''' <summary>
    ''' DataSize is ignored here. SAPbouiCOM uses it as the column's maximum length.
    ''' </summary>
    Public Function Add(UID As String, ColFieldType As BoFieldsType, Optional DataSize As Integer = 254) As DataColumn
        If table.Cols.Exists(Function(x) x.Name = UID) Then Throw New ArgumentException("Data table " & table.UID & ": column already exists: " & UID)
        Dim c As New DataColumn(table, UID, ColFieldType, If(ColFieldType = BoFieldsType.ft_Date, GetType(DateTime), GetType(String)))
        table.Cols.Add(c)
        For i = 0 To table.Data.Count - 1
            Dim row = table.Data(i)
            ReDim Preserve row(table.Cols.Count - 1)
            row(table.Cols.Count - 1) = c.Convert(Nothing)
            table.Data(i) = row
        Next
        table.Version += 1
        Return c
    End Function
    Public ReadOnly Property Count As Integer
        Get
            Return table.Cols.Count
        End Get
    End Property
End Class

Public Class DataColumn
    Private ReadOnly table As DataTable, mName As String, mType As BoFieldsType
    Friend ReadOnly NetType As System.Type
    Private ReadOnly mCells As DataCells
    Friend Sub New(t As DataTable, name As String, type As BoFieldsType, netType As System.Type)
        table = t : mName = name : mType = type : Me.NetType = netType
        mCells = New DataCells(t, Me)
    End Sub
    Public ReadOnly Property Name As String
        Get
            Return mName
        End Get
    End Property
    Public ReadOnly Property Type As BoFieldsType
        Get
            Return mType
        End Get
    End Property
    Public ReadOnly Property Cells As DataCells
        Get
            Return mCells
        End Get
    End Property

    ' Text columns hold String ("" for empty), date columns Date (Nothing for empty), others their type.
    Friend Function Convert(v As Object) As Object
        If NetType Is GetType(String) Then
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
            Return CStr(v)
        End If
        If v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso CStr(v).Trim() = "") Then
            Return If(NetType Is GetType(DateTime), Nothing, If(NetType.IsValueType, Activator.CreateInstance(NetType), Nothing))
        End If
        If NetType Is GetType(DateTime) AndAlso TypeOf v Is String Then
            Dim d As DateTime
            If DateTime.TryParseExact(CStr(v), "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, d) Then Return d
            Return DateTime.Parse(CStr(v))
        End If
        Return System.Convert.ChangeType(v, NetType)
    End Function
End Class

Public Class DataCells
    Private ReadOnly table As DataTable, col As DataColumn
    Friend Sub New(t As DataTable, c As DataColumn)
        table = t : col = c
    End Sub
    Default Public ReadOnly Property Item(Index As Object) As DataCell
        Get
            Return New DataCell(table, col, CInt(Index))
        End Get
    End Property
End Class

Public Class DataCell
    Private ReadOnly table As DataTable, col As DataColumn, row As Integer
    Friend Sub New(t As DataTable, c As DataColumn, r As Integer)
        table = t : col = c : row = r
    End Sub
    Public Property Value As Object
        Get
            Return table.GetValue(table.Cols.IndexOf(col), row)
        End Get
        Set(value As Object)
            table.SetValue(table.Cols.IndexOf(col), row, value)
        End Set
    End Property
End Class

Public Class DataRows
    Private ReadOnly table As DataTable
    Friend Sub New(t As DataTable)
        table = t
    End Sub
    Public Sub Add(Optional Count As Integer = 1)
        For n = 1 To Count
            Dim row(table.Cols.Count - 1) As Object
            For i = 0 To table.Cols.Count - 1
                row(i) = table.Cols(i).Convert(Nothing)
            Next
            table.Data.Add(row)
        Next
    End Sub
    Public Sub Clear()
        table.Data.Clear()
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return table.Data.Count
        End Get
    End Property
    Public Sub Remove(RowIndex As Integer)
        If RowIndex < 0 OrElse RowIndex >= table.Data.Count Then Throw New ArgumentException("Row out of range: " & RowIndex)
        table.Data.RemoveAt(RowIndex)
    End Sub
End Class
