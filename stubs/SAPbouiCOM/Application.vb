' Stand-in for the SAP Business One client and its UI API (SAPbouiCOM): the connection, the
' application object with its events and filters, menus, and the creation-parameter objects.
' Only the members the add-on in sydalin calls; everything is held in memory.
'
' Connection string (SboGuiApi.Connect, the add-on's command line), key=value pairs separated by ';'
' with "odbc" LAST, since everything after "odbc=" (';' included) is the company database's ODBC
' connection string:
'   db=<company database>;user=<user name>;lang=<BoLanguages name or number>;odbc=<ODBC string>
' e.g.  db=SBODEMO;user=manager;lang=ln_English;odbc=DRIVER=HDBODBC;SERVERNODE=127.0.0.1:30015;UID=u;PWD=p
' The user's side of the client is a console on standard input: see Console.vb.

Public Class SboGuiApi
    Private conn As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Unlike the UI API's Connect, which attaches to a running SAP Business One client, this stub
    ''' only parses the string into key=value pairs held in memory; the "odbc" key takes the whole
    ''' remainder, so "db=X;odbc=A=1;B=2" gives odbc "A=1;B=2", and a string without db= is
    ''' rejected.
    ''' </summary>
    Public Sub Connect(ConnectionStr As String)
        Dim s As String = If(ConnectionStr, "").Trim()
        If s.Length = 2 AndAlso s.StartsWith("""") Then s = ""
        If s.StartsWith("""") AndAlso s.EndsWith("""") Then s = s.Substring(1, s.Length - 2)
        If s = "" Then Throw New ArgumentException("Connection string is empty")
        Do While s <> ""
            Dim eq = s.IndexOf("="c)
            If eq < 0 Then Throw New ArgumentException("Bad connection string near: " & s)
            Dim key = s.Substring(0, eq).Trim()
            Dim rest = s.Substring(eq + 1)
            If key.Equals("odbc", StringComparison.OrdinalIgnoreCase) Then conn(key) = rest : Exit Do
            Dim semi = rest.IndexOf(";"c)
            conn(key) = If(semi < 0, rest, rest.Substring(0, semi)).Trim()
            s = If(semi < 0, "", rest.Substring(semi + 1))
        Loop
        If Not conn.ContainsKey("db") Then Throw New ArgumentException("Connection string lacks db=")
    End Sub

    Public Function GetApplication(Optional AppId As Integer = -1) As Application
        If conn.Count = 0 Then Throw New InvalidOperationException("Not connected")
        If Host.App Is Nothing Then
            Dim lang As BoLanguages = BoLanguages.ln_English
            Dim l As String = Nothing
            If conn.TryGetValue("lang", l) AndAlso l <> "" Then
                If IsNumeric(l) Then lang = CType(CInt(l), BoLanguages) Else lang = CType([Enum].Parse(GetType(BoLanguages), l, True), BoLanguages)
            End If
            Dim u As String = Nothing, o As String = Nothing
            conn.TryGetValue("user", u) : conn.TryGetValue("odbc", o)
            Host.App = New Application(New Company(conn("db"), If(u, "")), lang, If(o, ""))
            Host.StartConsole()
        End If
        Return Host.App
    End Function
End Class

Public Class Application
    Public Event ItemEvent(ByVal FormUID As String, ByRef pVal As Global.SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event MenuEvent(ByRef pVal As Global.SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    Public Event AppEvent(ByVal EventType As BoAppEventTypes)
    Public Event FormDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)

    Private ReadOnly mCompany As Company
    Private ReadOnly mLanguage As BoLanguages
    Private ReadOnly mForms As New Forms()
    Private ReadOnly mMenus As New Menus(Nothing)
    Private ReadOnly mStatusBar As New StatusBar()
    Private mFilters As EventFilters
    Friend ReadOnly OdbcString As String
    Friend ReadOnly MenuForms As New Dictionary(Of String, String)
    Friend ReadOnly Answers As New Queue(Of Integer)
    Friend Trace As Boolean

    Friend Sub New(c As Company, lang As BoLanguages, odbc As String)
        mCompany = c : mLanguage = lang : OdbcString = odbc
    End Sub

    Public ReadOnly Property Company As Company
        Get
            Return mCompany
        End Get
    End Property
    Public ReadOnly Property Forms As Forms
        Get
            Return mForms
        End Get
    End Property
    Public ReadOnly Property Menus As Menus
        Get
            Return mMenus
        End Get
    End Property
    Public ReadOnly Property Desktop As New Desktop()
    Public ReadOnly Property StatusBar As StatusBar
        Get
            Return mStatusBar
        End Get
    End Property
    Public ReadOnly Property Language As BoLanguages
        Get
            Return mLanguage
        End Get
    End Property

    ''' <summary>
    ''' Seconds is ignored, and the text goes to standard output instead of the client's status bar;
    ''' IsError only adds " error" to the printed tag.
    ''' </summary>
    Public Sub SetStatusBarMessage(Text As String, Optional Seconds As BoMessageTime = BoMessageTime.bmt_Medium, Optional IsError As Boolean = True)
        Console.WriteLine("[SAP status{0}] {1}", If(IsError, " error", ""), Text)
    End Sub

    ''' <summary>
    ''' Unlike the UI API, which shows a modal box and waits for the user, this returns at once the
    ''' next answer queued by the console's answer command, or 1 when none is queued; DefaultBtn is
    ''' ignored, and empty captions are left out of the printed button list.
    ''' </summary>
    Public Function MessageBox(Text As String, Optional DefaultBtn As Integer = 1, Optional Btn1Caption As String = "Ok", Optional Btn2Caption As String = "", Optional Btn3Caption As String = "") As Integer
        Dim answer As Integer = If(Answers.Count > 0, Answers.Dequeue(), 1)
        Dim buttons As New List(Of String)
        For Each b In {Btn1Caption, Btn2Caption, Btn3Caption}
            If b <> "" Then buttons.Add("[" & (buttons.Count + 1) & " " & b & "]")
        Next
        Console.WriteLine("[SAP message] {0} {1} -> {2}", Text, String.Join(" ", buttons), answer)
        Return answer
    End Function

    ''' <summary>
    ''' Only these three creatable types are supported in this stub; any other BoCreatableObjectType
    ''' throws, whereas the UI API creates other kinds of objects too.
    ''' </summary>
    Public Function CreateObject(Type As BoCreatableObjectType) As Object
        Select Case Type
            Case BoCreatableObjectType.cot_FormCreationParams : Return New FormCreationParams()
            Case BoCreatableObjectType.cot_MenuCreationParams : Return New MenuCreationParams()
            Case BoCreatableObjectType.cot_ChooseFromListCreationParams : Return New ChooseFromListCreationParams()
        End Select
        Throw New ArgumentException("CreateObject: unsupported type " & Type.ToString())
    End Function

    Public Sub SetFilter(Optional Filters As EventFilters = Nothing)
        mFilters = Filters
    End Sub

    ' Opens what a menu of the client does (a form type declared with the console's "menuform"),
    ' between the before and after passes of MenuEvent.
    Public Sub ActivateMenuItem(MenuUID As String)
        Dim isHost = Host.IsHostId(MenuUID)
        Dim af = mForms.ActiveForm
        If Not isHost AndAlso mMenus.Find(MenuUID) Is Nothing AndAlso (af Is Nothing OrElse af.Menu.Find(MenuUID) Is Nothing) Then
            Throw New ArgumentException("Menu - Not found: " & MenuUID)
        End If
        If Not RaiseMenu(MenuUID, True) Then Return
        Dim formType As String = Nothing
        If MenuForms.TryGetValue(MenuUID, formType) Then Host.OpenClientForm(formType, Nothing, Nothing)
        RaiseMenu(MenuUID, False)
    End Sub

    ''' <summary>
    ''' Unlike the UI API, which passes the keystrokes on to the client, this stub does nothing with
    ''' them beyond printing them when trace is on.
    ''' </summary>
    Public Sub SendKeys(Keys As String)
        If Trace Then Console.WriteLine("[SAP] keys " & Keys)
    End Sub

    ' --- delivery, as the filters set by SetFilter allow, to each attached handler ---
    Friend Function Wants(t As BoEventTypes, formType As String) As Boolean
        If mFilters Is Nothing Then Return True
        For Each f In mFilters.List
            If f.EventType = t AndAlso (f.FormTypes.Count = 0 OrElse f.FormTypes.Contains(formType)) Then Return True
        Next
        Return False
    End Function

    ' Raises one pass of an item event; returns False when the before pass was cancelled.
    Friend Function RaiseItem(f As Form, t As BoEventTypes, before As Boolean, Optional itemUID As String = "", Optional colUID As String = "", Optional row As Integer = -1, Optional ch As Integer = 0, Optional cfl As String = "", Optional selected As DataTable = Nothing) As Boolean
        If Not Wants(t, f.TypeEx) Then Return True
        Dim e As New Global.SAPbouiCOM.ItemEvent(t, before, f, itemUID, colUID, row, ch, cfl, selected)
        If Trace Then Console.WriteLine("[SAP event] {0} {1} form={2} item={3} col={4} row={5}", t, If(before, "before", "after"), f.UniqueID, itemUID, colUID, row)
        Return Deliver(ItemEventEvent, "ItemEvent", f.UniqueID, e, True) OrElse Not before
    End Function

    Friend Function RaiseMenu(uid As String, before As Boolean) As Boolean
        Dim af = mForms.ActiveForm
        If Not Wants(BoEventTypes.et_MENU_CLICK, If(af Is Nothing, "", af.TypeEx)) Then Return True
        Dim e As New Global.SAPbouiCOM.MenuEvent(uid, before)
        If Trace Then Console.WriteLine("[SAP event] menu {0} {1}", uid, If(before, "before", "after"))
        Return Deliver(MenuEventEvent, "MenuEvent", e, True) OrElse Not before
    End Function

    Friend Function RaiseFormData(f As Form, t As BoEventTypes, before As Boolean) As Boolean
        If Not Wants(t, f.TypeEx) Then Return True
        Dim e As New BusinessObjectInfo(t, before, f.UniqueID)
        Return Deliver(FormDataEventEvent, "FormDataEvent", e, True) OrElse Not before
    End Function

    Friend Sub RaiseApp(t As BoAppEventTypes)
        Deliver(AppEventEvent, "AppEvent", t)
    End Sub

    ' Each handler the add-on attaches to an event is a sink of its own: it is called with args,
    ' whose last one, where it is BubbleEvent (ByRef), starts True for each sink; any sink that
    ' sets it False cancels the before pass (the others cannot set it back). A handler that throws
    ' is reported and counts as not cancelling.
    Private Shared Function Deliver(d As [Delegate], name As String, ParamArray args() As Object) As Boolean
        Dim bubble As Boolean = True
        If d Is Nothing Then Return True
        For Each sink In d.GetInvocationList()
            Dim a = CType(args.Clone(), Object())
            Try
                sink.DynamicInvoke(a)
            Catch ex As Reflection.TargetInvocationException
                Console.WriteLine("[SAP] the add-on's " & name & " handler failed: " & ex.InnerException.ToString())
            End Try
            If TypeOf a(a.Length - 1) Is Boolean Then bubble = bubble And CBool(a(a.Length - 1))
        Next
        Return bubble
    End Function
End Class

Public Class Company
    Private ReadOnly db As String, usr As String
    Friend Sub New(database As String, user As String)
        db = database : usr = user
    End Sub
    Public ReadOnly Property DatabaseName As String
        Get
            Return db
        End Get
    End Property
    Public ReadOnly Property UserName As String
        Get
            Return usr
        End Get
    End Property
End Class

Public Class Desktop
    Private ReadOnly size As System.Drawing.Size = DesktopSize()
    ''' <summary>
    ''' The UI API reports the client's desktop; this stub uses the primary screen's size instead,
    ''' or 1024 by 768 when reading the screen throws.
    ''' </summary>
    Private Shared Function DesktopSize() As System.Drawing.Size
        Try
            Return System.Windows.Forms.Screen.PrimaryScreen.Bounds.Size
        Catch
            Return New System.Drawing.Size(1024, 768)
        End Try
    End Function
    Public ReadOnly Property Width As Integer
        Get
            Return size.Width
        End Get
    End Property
    Public ReadOnly Property Height As Integer
        Get
            Return size.Height
        End Get
    End Property
End Class

Public Class StatusBar
    ''' <summary>
    ''' Stoppable is ignored, and the text is printed once; the returned bar is only an object here,
    ''' so setting Value or calling Stop shows nothing, unlike the client's progress bar in its
    ''' status bar.
    ''' </summary>
    Public Function CreateProgressBar(Text As String, Maximum As Integer, Stoppable As Boolean) As ProgressBar
        Console.WriteLine("[SAP progress] " & Text)
        Return New ProgressBar(Maximum)
    End Function
End Class

Public Class ProgressBar
    Private ReadOnly max As Integer
    Friend Sub New(maximum As Integer)
        max = maximum
    End Sub
    Public Property Value As Integer
    Public Sub [Stop]()
    End Sub
End Class

Public Class EventFilters
    Friend ReadOnly List As New List(Of EventFilter)
    Public Function Add(EventType As BoEventTypes) As EventFilter
        Dim f As New EventFilter(EventType)
        List.Add(f)
        Return f
    End Function
End Class

Public Class EventFiltersClass
    Inherits EventFilters
End Class

Public Class EventFilter
    Friend ReadOnly EventType As BoEventTypes
    Friend ReadOnly FormTypes As New HashSet(Of String)
    Friend Sub New(t As BoEventTypes)
        EventType = t
    End Sub
    Public Sub AddEx(FormType As String)
        FormTypes.Add(FormType)
    End Sub
End Class

Public Interface IChooseFromListEvent
    ReadOnly Property ChooseFromListUID As String
    ReadOnly Property BeforeAction As Boolean
    ReadOnly Property SelectedObjects As DataTable
End Interface

Public Class ItemEvent
    Implements IChooseFromListEvent
    Private ReadOnly t As BoEventTypes, before As Boolean, form As Form
    Private ReadOnly item As String, col As String, r As Integer, ch As Integer, cfl As String, sel As DataTable

    Friend Sub New(t As BoEventTypes, before As Boolean, f As Form, item As String, col As String, row As Integer, ch As Integer, cfl As String, sel As DataTable)
        Me.t = t : Me.before = before : form = f : Me.item = item : Me.col = col : r = row : Me.ch = ch : Me.cfl = cfl : Me.sel = sel
    End Sub
    Public ReadOnly Property EventType As BoEventTypes
        Get
            Return t
        End Get
    End Property
    Public ReadOnly Property Before_Action As Boolean
        Get
            Return before
        End Get
    End Property
    Public ReadOnly Property FormUID As String
        Get
            Return form.UniqueID
        End Get
    End Property
    Public ReadOnly Property FormType As Integer
        Get
            Return form.Type
        End Get
    End Property
    Public ReadOnly Property FormTypeEx As String
        Get
            Return form.TypeEx
        End Get
    End Property
    Public ReadOnly Property ItemUID As String
        Get
            Return item
        End Get
    End Property
    Public ReadOnly Property ColUID As String
        Get
            Return col
        End Get
    End Property
    Public ReadOnly Property Row As Integer
        Get
            Return r
        End Get
    End Property
    Public ReadOnly Property CharPressed As Integer
        Get
            Return ch
        End Get
    End Property
    Public ReadOnly Property ChooseFromListUID As String Implements IChooseFromListEvent.ChooseFromListUID
        Get
            Return cfl
        End Get
    End Property
    Public ReadOnly Property BeforeAction As Boolean Implements IChooseFromListEvent.BeforeAction
        Get
            Return before
        End Get
    End Property
    Public ReadOnly Property SelectedObjects As DataTable Implements IChooseFromListEvent.SelectedObjects
        Get
            Return sel
        End Get
    End Property
End Class

Public Class MenuEvent
    Private ReadOnly uid As String, before As Boolean
    Friend Sub New(uid As String, before As Boolean)
        Me.uid = uid : Me.before = before
    End Sub
    Public ReadOnly Property MenuUID As String
        Get
            Return uid
        End Get
    End Property
    Public ReadOnly Property BeforeAction As Boolean
        Get
            Return before
        End Get
    End Property
End Class

Public Class BusinessObjectInfo
    Private ReadOnly t As BoEventTypes, before As Boolean, uid As String
    Friend Sub New(t As BoEventTypes, before As Boolean, uid As String)
        Me.t = t : Me.before = before : Me.uid = uid
    End Sub
    Public ReadOnly Property EventType As BoEventTypes
        Get
            Return t
        End Get
    End Property
    Public ReadOnly Property BeforeAction As Boolean
        Get
            Return before
        End Get
    End Property
    Public ReadOnly Property FormUID As String
        Get
            Return uid
        End Get
    End Property
End Class

' --- menus: the application's tree and each form's own menu ---
Public Class Menus
    Friend ReadOnly List As New List(Of MenuItem)
    Private ReadOnly root As Menus
    Friend Sub New(root As Menus)
        Me.root = If(root, Me)
    End Sub

    Friend Function Find(uid As String) As MenuItem
        For Each m In List
            If m.UID = uid Then Return m
            Dim s = m.SubMenus.Find(uid)
            If s IsNot Nothing Then Return s
        Next
        Return Nothing
    End Function

    Private Function Parent(uid As String) As Menus
        For Each m In List
            If m.UID = uid Then Return Me
            Dim p = m.SubMenus.Parent(uid)
            If p IsNot Nothing Then Return p
        Next
        Return Nothing
    End Function

    ' Menus of the client itself (numeric ids) are its own tree, so they come into being when asked for.
    Default Public ReadOnly Property Item(Index As Object) As MenuItem
        Get
            Dim uid As String = CStr(Index)
            Dim m = Find(uid)
            If m Is Nothing AndAlso Host.IsHostId(uid) Then
                m = New MenuItem(uid, "", BoMenuType.mt_POPUP, root)
                List.Add(m)
            End If
            If m Is Nothing Then Throw New ArgumentException("Menu - Not found: " & uid)
            Return m
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Public Function Exists(UniqueID As String) As Boolean
        Return Find(UniqueID) IsNot Nothing
    End Function

    Public Function AddEx(CreationPackage As MenuCreationParams) As MenuItem
        Dim p = CreationPackage
        If root.Find(p.UniqueID) IsNot Nothing Then Throw New ArgumentException("Menu - Already exists: " & p.UniqueID)
        Dim m As New MenuItem(p.UniqueID, p.String, p.Type, root) With {.Checked = p.Checked}
        m.Image = p.Image : m.Enabled = p.Enabled
        Dim pos = p.Position - 1
        If pos >= 0 AndAlso pos < List.Count Then List.Insert(pos, m) Else List.Add(m)
        Return m
    End Function

    Public Sub RemoveEx(UniqueID As String)
        Dim p = Parent(UniqueID)
        If p Is Nothing Then Throw New ArgumentException("Menu - Not found: " & UniqueID)
        p.List.RemoveAll(Function(m) m.UID = UniqueID)
    End Sub
End Class

Public Class MenuItem
    Friend ReadOnly UID As String
    Friend Caption As String, Type As BoMenuType, Image As String, Enabled As Boolean = True
    Private ReadOnly subs As Menus
    Friend Sub New(uid As String, caption As String, type As BoMenuType, root As Menus)
        Me.UID = uid : Me.Caption = caption : Me.Type = type
        subs = New Menus(root)
    End Sub
    Public ReadOnly Property SubMenus As Menus
        Get
            Return subs
        End Get
    End Property
    Public Property Checked As Boolean
    Public Sub Activate()
        Host.App.ActivateMenuItem(UID)
    End Sub
End Class

Public Class MenuCreationParams
    Public Property Type As BoMenuType = BoMenuType.mt_STRING
    Public Property UniqueID As String = ""
    Public Property [String] As String = ""
    Public Property Image As String = ""
    Public Property Enabled As Boolean = True
    Public Property Checked As Boolean
    Public Property Position As Integer = -1
End Class

Public Class FormCreationParams
    Public Property BorderStyle As BoFormBorderStyle = BoFormBorderStyle.fbs_Sizable
    Public Property UniqueID As String = ""
    Public Property FormType As String = ""
End Class

' --- choose from list ---
Public Class ChooseFromListCreationParams
    Public Property MultiSelection As Boolean
    Public Property ObjectType As String = ""
    Public Property UniqueID As String = ""
End Class

Public Class ChooseFromListCollection
    Friend ReadOnly List As New List(Of ChooseFromList)
    Public Function Add(CreationParams As ChooseFromListCreationParams) As ChooseFromList
        If List.Exists(Function(x) x.UID = CreationParams.UniqueID) Then Throw New ArgumentException("Choose from list already exists: " & CreationParams.UniqueID)
        Dim c As New ChooseFromList(CreationParams.UniqueID, CreationParams.ObjectType, CreationParams.MultiSelection)
        List.Add(c)
        Return c
    End Function
    Default Public ReadOnly Property Item(Index As Object) As ChooseFromList
        Get
            Return ByKey(List, Index, Function(x) x.UID, "Choose from list not found: ")
        End Get
    End Property
End Class

Public Class ChooseFromList
    Friend ReadOnly UID As String, ObjectType As String, Multi As Boolean
    Private conds As New Conditions()
    Friend Sub New(uid As String, objectType As String, multi As Boolean)
        Me.UID = uid : Me.ObjectType = objectType : Me.Multi = multi
    End Sub
    Public Function GetConditions() As Conditions
        Dim c As New Conditions()
        c.List.AddRange(conds.List)
        Return c
    End Function
    Public Sub SetConditions(Conditions As Conditions)
        conds = If(Conditions, New Conditions())
    End Sub
End Class

Public Class Conditions
    Friend ReadOnly List As New List(Of Condition)
    Public Function Add() As Condition
        Dim c As New Condition()
        List.Add(c)
        Return c
    End Function
End Class

Public Class Condition
    Public Property [Alias] As String = ""
    Public Property Operation As BoConditionOperation = BoConditionOperation.co_EQUAL
    Public Property CondVal As String = ""
End Class
