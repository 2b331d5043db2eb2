' Keeps per-user configuration settings in one database table named after the current company
' database, talking either to SQL Server through SqlClient or to an ODBC source, as chosen by
' m_bSQL. The constructor creates or upgrades the table first, then BuildLocalArray loads every
' row into m_UsersLists, an in-memory map from user name to column/value pairs. Property getters
' read that cache through SelectValue and, when they get an empty string, usually write a default
' back through AddValue. Setters go through AddValue, which updates the database row and the cache
' together. AddConstData inserts a row of fixed values whenever a user has none, and AddValue
' relies on it before every UPDATE.
Option Explicit On
Imports Com.SAP.B1.Syletor.Base
Imports System.Data.Odbc
Imports System.Data.SqlClient
Namespace sydalin

Public Class ConfigTable
  Inherits DBHandler
  ''' <summary>
  ''' Set by the constructor to "SmadSet_" plus the company database name. The ODBC paths upper-case
  ''' it in place, so after the first ODBC call it stays upper-case for the life of the object.
  ''' </summary>
  Private sTableName As String = ""
  ''' <summary>
  ''' Connection string for the settings table. Every database method uses it except GetUserID,
  ''' which uses SAPConnectionString.
  ''' </summary>
  Private ConnectionString As String = ""
  ''' <summary>
  ''' Connection string for the company database, read only by GetUserID for its OUSR lookup.
  ''' </summary>
  Private SAPConnectionString As String = ""
  ''' <summary>
  ''' Chooses the provider for every method. True means SqlClient with bracketed table names and
  ''' @-named parameters. False means ODBC with schema-qualified, upper-cased names and positional ?
  ''' placeholders.
  ''' </summary>
  Private m_bSQL As Boolean = True
  ''' <summary>
  ''' Schema name used only in ODBC statements, where it is upper-cased at each use.
  ''' </summary>
  Private m_sDBName As String = ""
  ''' <summary>
  ''' Cache keyed by user name. Each inner dictionary maps column names, as the reader reports them,
  ''' to string values, with DBNull stored as "". The "default" key holds the shared settings.
  ''' </summary>
  Private m_UsersLists As New Dictionary(Of String, Dictionary(Of String, String))
  Private m_DefaultDict As New Dictionary(Of String, String)
  ''' <summary>
  ''' Rebuilds m_UsersLists from a full SELECT of the table. Getters see database changes made
  ''' outside AddValue only after this runs again. It is called once by the constructor, after
  ''' CreateTable.
  ''' </summary>
  Public Sub BuildLocalArray()
    Dim query As String = ""
    Dim tempstring As String = ""
    If m_bSQL = True Then
      Dim oreader As SqlDataReader = Nothing
      Dim ocmd As SqlCommand = Nothing
      Dim oConn As SqlConnection = Nothing
      Try
        oConn = New SqlConnection(ConnectionString)
        oConn.Open()
        ' The brackets keep the generated name usable as one identifier even if the company
        ' database name holds characters a bare identifier would not accept.
        query = "SELECT * FROM [" & sTableName & "]"
        ' tempstring first holds the query and then each column name in turn, so an error log
        ' shows the last column read when a row fails.
        tempstring = query
        ocmd = New SqlCommand(query, oConn)
        oreader = ocmd.ExecuteReader()
        ' The cache is cleared only after the reader has opened. If the connection or the query
        ' fails, the previous cache contents remain in use.
        m_UsersLists.Clear()
        While oreader.Read()
          Dim dict As New Dictionary(Of String, String)
          Dim sUser As String = ""
          ' The UserName column becomes the cache key. A NULL UserName makes CStr throw, which the
          ' outer Catch logs; the cache then holds only the rows read before that one.
          sUser = CStr(oreader("UserName"))
          For i As Integer = 0 To oreader.FieldCount() - 1
            tempstring = oreader.GetName(i)
            ' NULL columns are stored as "", so SelectValue returns "" for them and the getters
            ' treat them exactly like a missing value, supplying their defaults.
            If oreader.GetValue(i) Is DBNull.Value Then
              dict.Add(oreader.GetName(i), "")
            Else
              ' The value is converted to String implicitly. For example, an int Timeout of 30000
              ' is cached as "30000" and a smallint Port of 0 as "0".
              dict.Add(oreader.GetName(i), oreader.GetValue(i))
            End If
          Next
          ' If two rows share a user name, Add throws. The inner Catch logs it, keeps the first
          ' row's values and carries on with the remaining rows.
          Try
            m_UsersLists.Add(sUser, dict)
          Catch ex As Exception
            Globals.LogInfo("Error in sub ConfigTable::BuildLocalArray: for " & sUser & ex.Message & " : " & tempstring)
          End Try
        End While
        oreader.Close()
        oConn.Close()
        'SQL server requires closing of conns
        SqlConnection.ClearPool(oConn)
      Catch ex As Exception
        Globals.LogInfo("Error in sub ConfigTable::BuildLocalArray: " & ex.Message & " : " & tempstring)
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    Else
      Dim oreader As Odbc.OdbcDataReader = Nothing
      Dim ocmd As OdbcCommand = Nothing
      Dim oConn As OdbcConnection = Nothing
      Try
        oConn = New OdbcConnection(ConnectionString)
        oConn.Open()
        ' SelectValue looks ODBC keys up by the upper-cased field name, so on this path the cache
        ' is expected to hold column names in upper case as the reader reports them.
        sTableName = sTableName.ToUpper
        ' Both parts are upper-cased here but not quoted, while DeleteTable and CreateTable quote
        ' them. The two spellings name the same table only where unquoted identifiers fold to
        ' upper case.
        query = "SELECT * FROM " & m_sDBName.ToUpper & "." & sTableName
        ocmd = New OdbcCommand(query, oConn)
        oreader = ocmd.ExecuteReader()
        m_UsersLists.Clear()
        While oreader.Read()
          Dim dict As New Dictionary(Of String, String)
          Dim sUser As String = ""
          sUser = CStr(oreader("UserName"))
          For i As Integer = 0 To oreader.FieldCount() - 1
            If oreader.GetValue(i) Is DBNull.Value Then
              dict.Add(oreader.GetName(i), "")
            Else
              dict.Add(oreader.GetName(i), oreader.GetValue(i))
            End If
          Next
          ' The ODBC branch has no per-row Try. A duplicate or NULL user name throws to the outer
          ' Catch, which ends the load after the rows already cached and shows the error on the
          ' status bar.
          m_UsersLists.Add(sUser, dict)
        End While
        oreader.Close()
        oConn.Close()
      Catch ex As Exception
        oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub ConfigTable::BuildLocalArray  : " & ex.Message & vbCrLf & "SQL Query : " & query)
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    End If
  End Sub
  ''' <summary>
  ''' Per-user setting stored in the TmpFldr column. As in most properties below, an empty
  ''' szUserName means the user name from oCompany, so passing "default" reads the shared row
  ''' instead. The getter turns an empty value into "C:\Temp" and stores it, so the row and the
  ''' cache both hold it afterwards.
  ''' </summary>
  Public Property TempFolder(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("TmpFldr", szUserName)
      ' SelectValue returns "" in three cases: the user is not cached, the column is not cached,
      ' or the column was NULL. All three lead here and get the default written.
      If sValue = "" Then
        sValue = "C:\Temp"
        AddValue("TmpFldr", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("TmpFldr", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Stored in an NVARCHAR(1) column in both table layouts, so only one-character values fit. An
  ''' unset value reads as "0" and is written back.
  ''' </summary>
  Public Property BaseEntry(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("BaseEntry", szUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("BaseEntry", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("BaseEntry", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Same per-user pattern as TempFolder; an unset value reads as "0" and is written back.
  ''' </summary>
  Public Property AutoArrange(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("AutoArrange", szUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("AutoArrange", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("AutoArrange", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Value in milliseconds as text; an unset value becomes "30000", the same number FixTableChanges
  ''' and AddConstData use.
  ''' </summary>
  Public Property Timeout(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sTimeout As String = SelectValue("Timeout", szUserName)
      If sTimeout = "" Then
        sTimeout = "30000"
      End If
      ' Unlike most getters, this writes the value back on every read, even when it was already
      ' set. Each get therefore costs a SELECT and an UPDATE on a fresh connection.
      AddValue("Timeout", szUserName, sTimeout)
      Return sTimeout
    End Get
    Set(ByVal sTimeout As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("Timeout", szUserName, sTimeout)
    End Set
  End Property
  ''' <summary>
  ''' Shared setting with no user parameter: it always reads and writes the "default" row. An unset
  ''' value reads as "0" and is written back.
  ''' </summary>
  Public Property AddDesc() As String
    Get
      Dim sValue As String = SelectValue("AddDesc", "default")
      If sValue = "" Then
        sValue = "0"
        AddValue("AddDesc", "default", sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      AddValue("AddDesc", "default", value)
    End Set
  End Property
  ''' <summary>
  ''' Shared like AddDesc: kept on the "default" row with "0" as the written-back default.
  ''' </summary>
  Public Property UseNum() As String
    Get
      Dim sValue As String = SelectValue("UseNum", "default")
      If sValue = "" Then
        sValue = "0"
        AddValue("UseNum", "default", sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      AddValue("UseNum", "default", value)
    End Set
  End Property
  ''' <summary>
  ''' Per-user flag with "0" as the written-back default.
  ''' </summary>
  Public Property AllowAutoScan(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("AllowAutoScan", szUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("AllowAutoScan", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("AllowAutoScan", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Per-user flag kept apart from the shared AddDesc value. It defaults to "0" and is written
  ''' back.
  ''' </summary>
  Public Property AllowAddDesc(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("AllowAddDesc", szUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("AllowAddDesc", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("AllowAddDesc", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Shared folder setting on the "default" row. The getter supplies no default: an unset value
  ''' comes back as "" and nothing is written.
  ''' </summary>
  Public Property ShareFolder() As String
    Get
      Dim sValue As String = SelectValue("ShrFldr", "default")
      Return sValue
    End Get
    Set(ByVal value As String)
      AddValue("ShrFldr", "default", value)
    End Set
  End Property
  ''' <summary>
  ''' The property name differs from its column, ToShare. An unset value reads as "0" and is written
  ''' back.
  ''' </summary>
  Public Property CopyToShareFolder(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("ToShare", szUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("ToShare", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("ToShare", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Backed by the AllowFileName column; the default "0" is written back when the value is unset.
  ''' </summary>
  Public Property AllowFileNameEdit(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("AllowFileName", szUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("AllowFileName", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("AllowFileName", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Backed by an NVARCHAR(50) column in both table layouts; an unset value reads as "0" and is
  ''' written back.
  ''' </summary>
  Public Property RepDocStatus(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("RepDocStatus", szUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("RepDocStatus", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("RepDocStatus", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Read from the Pass column of the "default" row. There is no default, so an unset value returns
  ''' "" without a write.
  ''' </summary>
  Public Property UserPass() As String
    Get
      Dim sValue As String = SelectValue("Pass", "default")
      Return sValue
    End Get
    Set(ByVal value As String)
      AddValue("Pass", "default", value)
    End Set
  End Property
  ''' <summary>
  ''' When bLocal is True this returns the current user's PathToSendXML, otherwise the "default"
  ''' row's. It goes through UserPathToSend, so an unset value comes back as "C:\temp\" and is
  ''' stored for that user. For example, GetSendXMLPath(False) on a default row with no path returns
  ''' "C:\temp\".
  ''' </summary>
  Public Function GetSendXMLPath(Optional ByVal bLocal As Boolean = True) As String
    Dim path As String
    Dim UserName As String
    ' IIf evaluates both arguments before choosing, so oCompany.UserName is read even when bLocal
    ' is False.
    UserName = IIf(bLocal = True, oCompany.UserName, "default")
    path = UserPathToSend(UserName)
    Return path
  End Function
  ''' <summary>
  ''' Same choice between the current user and "default" as GetSendXMLPath, but it reads PathToXML
  ''' through UserPath.
  ''' </summary>
  Public Function GetXMLPath(Optional ByVal bLocal As Boolean = True) As String
    Dim path As String
    Dim UserName As String
    UserName = IIf(bLocal = True, oCompany.UserName, "default")
    path = UserPath(UserName)
    Return path
  End Function
  ''' <summary>
  ''' No default is supplied, and the value is written back even when empty. The first read for a
  ''' user with no row therefore creates that row through AddValue and AddConstData, and returns "".
  ''' </summary>
  Public Property IP(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("IP", szUserName)
      AddValue("IP", szUserName, sValue)
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("IP", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' The database column is numeric: smallint in the SQL layout and INTEGER in the ODBC one. The
  ''' cache holds its text form, such as "0", and a setter value that is not a number makes
  ''' AddValue's UPDATE fail, which is only logged.
  ''' </summary>
  Public Property Port(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("Port", szUserName)
      AddValue("Port", szUserName, sValue)
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("Port", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Same read-and-write-back pattern as IP, with no default value.
  ''' </summary>
  Public Property Channel(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("Channel", szUserName)
      AddValue("Channel", szUserName, sValue)
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("Channel", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Same read-and-write-back pattern as IP; an unset path reads as "".
  ''' </summary>
  Public Property SignerPath(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("SignerPath", szUserName)
      AddValue("SignerPath", szUserName, sValue)
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("SignerPath", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Backed by PathToSendXML. The default "C:\temp\" ends in a backslash, unlike TempFolder's
  ''' "C:\Temp".
  ''' </summary>
  Public Property UserPathToSend(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("PathToSendXML", szUserName)
      If sValue = "" Then
        sValue = "C:\temp\"
        AddValue("PathToSendXML", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal sPath As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("PathToSendXML", szUserName, sPath)
    End Set
  End Property
  ''' <summary>
  ''' Backed by PathToXML, with the same "C:\temp\" default as UserPathToSend. GetXMLPath reads it
  ''' for either the current user or "default".
  ''' </summary>
  Public Property UserPath(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("PathToXML", szUserName)
      If sValue = "" Then
        sValue = "C:\temp\"
        AddValue("PathToXML", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal sPath As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("PathToXML", szUserName, sPath)
    End Set
  End Property
  ''' <summary>
  ''' Uses "Y" as its default rather than "0", so the row's flag reads as enabled until it is
  ''' changed.
  ''' </summary>
  Public Property AllowAddInfo(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("AllowAddInfo", szUserName)
      If sValue = "" Then
        sValue = "Y"
        AddValue("AllowAddInfo", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("AllowAddInfo", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Another flag that defaults to "Y", which is written back when unset.
  ''' </summary>
  Public Property AllowCheckTrans(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("AllowCheckTrans", szUserName)
      If sValue = "" Then
        sValue = "Y"
        AddValue("AllowCheckTrans", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("AllowCheckTrans", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Defaults to "Y" here, while FixTableChanges gives rows that predate the column '0'. The stored
  ''' value wins whenever it is not empty.
  ''' </summary>
  Public Property AllowCheckExist(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("AllowCheckExist", szUserName)
      If sValue = "" Then
        sValue = "Y"
        AddValue("AllowCheckExist", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("AllowCheckExist", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Text column of up to 254 characters. Like IP, it has no default and is written back on every
  ''' read.
  ''' </summary>
  Public Property FormsHideButtons(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("FormsHideButtons", szUserName)
      AddValue("FormsHideButtons", szUserName, sValue)
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("FormsHideButtons", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Per-user flag; an unset value reads as "0" and is written back.
  ''' </summary>
  Public Property ShowLinkedDocs(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("ShowLinkedDocs", szUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("ShowLinkedDocs", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("ShowLinkedDocs", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Defaults to "0" in this getter, while the SQL table definition and the insert statements use
  ''' 'Y'. The getter's default applies only when the cached value is empty.
  ''' </summary>
  Public Property ShowCopyLinkedDocs(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("ShowCopyLinkedDocs", szUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("ShowCopyLinkedDocs", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("ShowCopyLinkedDocs", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' The getter defaults to "0", while new rows get 'Y' from the insert statements. The getter's
  ''' default is used only for an empty value.
  ''' </summary>
  Public Property ShowScanMsg(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("ShowScanMsg", szUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("ShowScanMsg", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("ShowScanMsg", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Per-user flag; an unset value reads as "0" and is written back.
  ''' </summary>
  Public Property AllowDeleteFiles(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("AllowDeleteFiles", szUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("AllowDeleteFiles", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("AllowDeleteFiles", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Per-user flag with "0" as the written-back default, matching the column default.
  ''' </summary>
  Public Property HideMenu(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("HideMenu", szUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("HideMenu", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("HideMenu", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Per-user flag; an unset value reads as "0" and is written back.
  ''' </summary>
  Public Property AllowFolderLink(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("AllowFolderLink", szUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("AllowFolderLink", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("AllowFolderLink", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' One-character per-user flag, despite its name. An unset value reads as "0" and is written
  ''' back.
  ''' </summary>
  Public Property HiddenPath(Optional ByVal szUserName As String = "") As String
    Get
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      Dim sValue As String = SelectValue("HiddenPath", szUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("HiddenPath", szUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal value As String)
      If szUserName = "" Then
        szUserName = oCompany.UserName
      End If
      AddValue("HiddenPath", szUserName, value)
    End Set
  End Property
  ''' <summary>
  ''' Drops the whole settings table and returns False if that fails, after showing and logging the
  ''' error; otherwise it returns True. m_UsersLists is left as it is, so getters keep returning the
  ''' old values until BuildLocalArray runs again.
  ''' </summary>
  Public Function DeleteTable() As Boolean
    Dim query As String = ""
    If m_bSQL Then
      Dim oreader As SqlDataReader = Nothing
      Dim ocmd As SqlCommand = Nothing
      Dim oConn As SqlConnection = Nothing
      Try
        oConn = New SqlConnection(ConnectionString)
        oConn.Open()
        query = "DROP TABLE [" & sTableName & "]"
        ocmd = New SqlCommand(query, oConn)
        ' With CloseConnection, closing the reader also closes the connection, so no explicit
        ' Close is needed before ClearPool.
        oreader = ocmd.ExecuteReader(CommandBehavior.CloseConnection)
        oreader.Close()
        'SQL server requires closing of conns
        SqlConnection.ClearPool(oConn)
      Catch ex As Exception
        oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub ConfigTable::DeleteTable: " & ex.Message & vbCrLf & "SQL Query : " & query)
        Return False
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    Else
      Dim oreader As Odbc.OdbcDataReader = Nothing
      Dim ocmd As OdbcCommand = Nothing
      Dim oConn As OdbcConnection = Nothing
      Try
        oConn = New OdbcConnection(ConnectionString)
        oConn.Open()
        ' Schema and table are double-quoted and upper-cased, so the name matches the table
        ' CreateTable makes on the ODBC path.
        query = "DROP TABLE """ & m_sDBName.ToUpper & """.""" & sTableName.ToUpper & """"
        ocmd = New OdbcCommand(query, oConn)
        oreader = ocmd.ExecuteReader(CommandBehavior.CloseConnection)
        oreader.Close()
      Catch ex As Exception
        oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub ConfigTable::DeleteTable: " & ex.Message & vbCrLf & "SQL Query : " & query)
        Return False
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    End If
    Return True
  End Function
  ''' <summary>
  ''' SQL path: the table is created only if missing, and FixTableChanges then adds any missing
  ''' columns; its result is returned. ODBC path: a plain CREATE, then AddConstData makes sure the
  ''' "default" row exists. The constructor ignores the result, so a failure shows only on the
  ''' status bar and in the log.
  ''' </summary>
  Public Function CreateTable(ByVal bSQL As Boolean, ByVal sDBName As String) As Boolean
    Dim query As String = ""
    ' The branch is chosen by the bSQL argument here, while FixTableChanges and every other method
    ' use m_bSQL. The constructor sets both from the same value.
    If bSQL Then
      oAppSBO.SetStatusBarMessage("Syletor Interface: Create config table in SQL", SAPbouiCOM.BoMessageTime.bmt_Long, False)
    Else
      oAppSBO.SetStatusBarMessage("Syletor Interface: Create config table in HANA", SAPbouiCOM.BoMessageTime.bmt_Long, False)
    End If

    If bSQL Then
      Dim oreader As SqlDataReader = Nothing
      Dim ocmd As SqlCommand = Nothing
      Dim oConn As SqlConnection = Nothing
      Try
        oConn = New SqlConnection(ConnectionString)
        oConn.Open()
        ocmd = oConn.CreateCommand
        ' OBJECT_ID limited to type 'U' checks for a user table of this name. Running again leaves
        ' an existing table and its rows untouched.
        query = "IF  NOT EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[" & sTableName & "]') AND type in (N'U')) BEGIN "
        ' This column list is the table layout. AddConstData and AddImportedSetting name the same
        ' columns with values by position, and FixTableChanges adds columns to older tables. A new
        ' column needs an entry in all of them.
        query = query & "CREATE TABLE [" & sTableName & "] (Code int NOT NULL IDENTITY(1,1) PRIMARY KEY, UserName NVARCHAR(50), AllowFileName NVARCHAR(1), AllowFolderLink NVARCHAR(1), AllowDeleteFiles NVARCHAR(1), AllowCheckExist NVARCHAR(1), PathToXML NVARCHAR(254), PathToSendXML NVARCHAR(254), ByDate NVARCHAR(1), RepDateTo NVARCHAR(50), RepDateFrom NVARCHAR(50), ByNum NVARCHAR(1), RepNumTo NVARCHAR(50), RepNumFrom NVARCHAR(50), RepDocType NVARCHAR(50), ScanDocsFormPos NVARCHAR(50), Pass NVARCHAR(50), RepDocStatus NVARCHAR(50), ShrFldr NVARCHAR(254), ToShare NVARCHAR(1), FormsHideButtons NVARCHAR(254), AllowCheckTrans NVARCHAR(1), AllowAddInfo NVARCHAR(1), IP NVARCHAR(50), Port smallint, Channel NVARCHAR(50), SignerPath NVARCHAR(254), AllowAddDesc NVARCHAR(1), AddDesc NVARCHAR(1), Timeout int, AutoArrange NVARCHAR(1), AllowAutoScan NVARCHAR(1), BaseEntry NVARCHAR(1) NOT NULL DEFAULT ('Y'), UseNum NVARCHAR(1) NOT NULL DEFAULT ('0'), TmpFldr NVARCHAR(254) DEFAULT ('C:\Temp'), HiddenPath NVARCHAR(1) NOT NULL DEFAULT ('0'), HideMenu NVARCHAR(1) NOT NULL DEFAULT ('0'),ShowScanMsg NVARCHAR(1) NOT NULL DEFAULT ('Y'),ShowLinkedDocs NVARCHAR(1) NOT NULL DEFAULT ('0'),ShowCopyLinkedDocs NVARCHAR(1) NOT NULL DEFAULT ('Y')) "
        query = query & " END"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()
        oConn.Close()
        SqlConnection.ClearPool(oConn)
        ' This Return sits inside the Try, so Finally still runs Cleanup, and the AddConstData
        ' call after the If is not reached on this path. For SQL, the "default" row is inserted
        ' only when a later AddValue or AddSetting call runs AddConstData.
        Return FixTableChanges()

      Catch ex As Exception
        oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub ConfigTable::CreateTable: " & ex.Message & vbCrLf & "SQL Query : " & query)
        Return False
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    Else
      Dim oreader As Odbc.OdbcDataReader = Nothing
      Dim ocmd As OdbcCommand = Nothing
      Dim oConn As OdbcConnection = Nothing
      Try
        ' The ODBC layout mirrors the SQL one without column defaults or a primary key. Code is an
        ' identity "generated by default", and every NOT NULL column must be given a value by each
        ' INSERT; AddConstData supplies them all.
        query = "CREATE COLUMN TABLE """ & m_sDBName.ToUpper & """.""" & sTableName.ToUpper & """ (Code int generated by default as identity(start with 1 increment by 1) not null , UserName NVARCHAR(50), AllowFileName NVARCHAR(1), AllowFolderLink NVARCHAR(1), AllowDeleteFiles NVARCHAR(1), AllowCheckExist NVARCHAR(1), PathToXML NVARCHAR(254), PathToSendXML NVARCHAR(254), ByDate NVARCHAR(1), RepDateTo NVARCHAR(50), RepDateFrom NVARCHAR(50), ByNum NVARCHAR(1), RepNumTo NVARCHAR(50), RepNumFrom NVARCHAR(50), RepDocType NVARCHAR(50), ScanDocsFormPos NVARCHAR(50), Pass NVARCHAR(50), RepDocStatus NVARCHAR(50), ShrFldr NVARCHAR(254), ToShare NVARCHAR(1), FormsHideButtons NVARCHAR(254), AllowCheckTrans NVARCHAR(1), AllowAddInfo NVARCHAR(1), IP NVARCHAR(50), Port INTEGER, Channel NVARCHAR(50), SignerPath NVARCHAR(254), AllowAddDesc NVARCHAR(1), AddDesc NVARCHAR(1), Timeout INTEGER, AutoArrange NVARCHAR(1), AllowAutoScan NVARCHAR(1), BaseEntry NVARCHAR(1) NOT NULL , UseNum NVARCHAR(1) NOT NULL , TmpFldr NVARCHAR(254) , HiddenPath NVARCHAR(1) NOT NULL , HideMenu NVARCHAR(1) NOT NULL , ShowScanMsg NVARCHAR(1) NOT NULL , ShowLinkedDocs NVARCHAR(1) NOT NULL , ShowCopyLinkedDocs NVARCHAR(1) NOT NULL ) "
        Globals.LogInfo("ConfigTable::CreateTable Query: " & query)
        oConn = New OdbcConnection(ConnectionString)
        oConn.Open()
        ocmd = oConn.CreateCommand
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()
        oConn.Close()
      Catch ex As Exception
        If Err.Number = 5 Then 'Object still exists, table already created 
          Return FixTableChanges()
        Else
          oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
          Globals.LogInfo("Error in sub ConfigTable::CreateTable: " & ex.Message & vbCrLf & "SQL Query : " & query)
          Return False
        End If
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    End If
    ' Reached only after a successful ODBC create. With no argument, AddConstData checks for and
    ' inserts the "default" row.
    AddConstData()
    Return True
  End Function
  ''' <summary>
  ''' Runs only when m_bSQL is True. Each statement checks syscolumns and adds its column only when
  ''' it is missing, so the whole method can run on every start without changing tables that are
  ''' already current. Any failing statement aborts the rest and returns False. When m_bSQL is
  ''' False, the method just calls AddConstData.
  ''' </summary>
  Private Function FixTableChanges() As Boolean
    Dim query As String = ""
    If m_bSQL Then
      Dim oreader As SqlDataReader = Nothing
      Dim ocmd As SqlCommand = Nothing
      Dim oConn As SqlConnection = Nothing
      Try
        oConn = New SqlConnection(ConnectionString)
        oConn.Open()
        ocmd = oConn.CreateCommand

        ' Adding a NOT NULL column with a DEFAULT fills every existing row with that default.
        ' Older rows therefore get '0' here rather than NULL.
        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='AllowCheckExist') alter table [" & sTableName & "] add AllowCheckExist NVARCHAR(1) NOT NULL DEFAULT('0')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        ' The empty-string default is stored as "" and reads as unset in the cache.
        ' FormsHideButtons then returns "" and writes it back.
        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='FormsHideButtons') alter table [" & sTableName & "] add FormsHideButtons NVARCHAR(254) NOT NULL DEFAULT('')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='AllowCheckTrans') alter table [" & sTableName & "] add AllowCheckTrans NVARCHAR(1) NOT NULL DEFAULT('Y')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='AllowAddInfo') alter table [" & sTableName & "] add AllowAddInfo NVARCHAR(1) NOT NULL DEFAULT('0')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='AllowAutoScan') alter table [" & sTableName & "] add AllowAutoScan NVARCHAR(1) NOT NULL DEFAULT('0')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        ' An empty default, so existing rows read as "" through IP, which supplies no value of its
        ' own.
        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='IP') alter table [" & sTableName & "] add IP NVARCHAR(50) NOT NULL DEFAULT('')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        ' Numeric default 0 fills existing rows; the cache sees it as "0" after the next
        ' BuildLocalArray.
        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='Port') alter table [" & sTableName & "] add Port smallint NOT NULL DEFAULT(0)"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='Channel') alter table [" & sTableName & "] add Channel NVARCHAR(50) NOT NULL DEFAULT('')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='SignerPath') alter table [" & sTableName & "] add SignerPath NVARCHAR(254) NOT NULL DEFAULT('')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='AllowAddDesc') alter table [" & sTableName & "] add AllowAddDesc NVARCHAR(1) NOT NULL DEFAULT('0')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='AddDesc') alter table [" & sTableName & "] add AddDesc NVARCHAR(1) NOT NULL DEFAULT('0')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        ' Existing rows get 30000, the same value the Timeout getter uses when the column is
        ' empty.
        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='Timeout') alter table [" & sTableName & "] add Timeout int NOT NULL DEFAULT(30000)"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='AutoArrange') alter table [" & sTableName & "] add AutoArrange NVARCHAR(1) NOT NULL DEFAULT('0')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        ' Older rows get 'Y' in this one-character column.
        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='BaseEntry') alter table [" & sTableName & "] add BaseEntry NVARCHAR(1) NOT NULL DEFAULT('Y')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='UseNum') alter table [" & sTableName & "] add UseNum NVARCHAR(1) NOT NULL DEFAULT('0')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        ' This column is nullable, so existing rows get NULL rather than the default, which
        ' applies only to later inserts. BuildLocalArray caches NULL as "", and TempFolder then
        ' substitutes "C:\Temp".
        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='TmpFldr') alter table [" & sTableName & "] add TmpFldr NVARCHAR(254) DEFAULT('C:\Temp')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='HiddenPath') alter table [" & sTableName & "] add HiddenPath NVARCHAR(1) NOT NULL DEFAULT('0')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='HideMenu') alter table [" & sTableName & "] add HideMenu NVARCHAR(1) NOT NULL DEFAULT('0')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='ShowScanMsg') alter table [" & sTableName & "] add ShowScanMsg NVARCHAR(1) NOT NULL DEFAULT('Y')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='ShowLinkedDocs') alter table [" & sTableName & "] add ShowLinkedDocs NVARCHAR(1) NOT NULL DEFAULT('0')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='ShowCopyLinkedDocs') alter table [" & sTableName & "] add ShowCopyLinkedDocs NVARCHAR(1) NOT NULL DEFAULT('Y')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()

        ' PathToSendXML is added last, and the log line after it records the statement that ran.
        query = "if not exists (select * from syscolumns where id=object_id('[" & sTableName & "]') and name='PathToSendXML') alter table [" & sTableName & "] add PathToSendXML NVARCHAR(254) NOT NULL DEFAULT('')"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()
        Globals.LogInfo("ConfigTable::FixTableChanges: After add PathToSendXMLSQL Query : " & query)


        query = "UPDATE [" & sTableName & "] SET PathToSendXML = pathtoxml"
        ocmd.CommandText = query
        ocmd.ExecuteNonQuery()
        Globals.LogInfo("ConfigTable::FixTableChanges: After Update PathToSendXMLSQL Query : " & query)

        oConn.Close()
        SqlConnection.ClearPool(oConn)
        Return True
      Catch ex As Exception
        oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub ConfigTable::FixTableChanges: " & ex.Message & vbCrLf & "SQL Query : " & query)
        Return False
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    End If
    ' Reached only when m_bSQL is False; the SQL branch returns from inside its Try.
    AddConstData()
    Return True
  End Function
  Public Function RemoveSetting(ByVal sCode As String) As Boolean
    Return True
  End Function
  ''' <summary>
  ''' Calls AddConstData, which inserts a default row for sUserName if none matches. An empty user
  ''' name stops after that, with the connection closed. Errors are logged and shown but not
  ''' returned to the caller.
  ''' </summary>
  Public Sub AddImportedSetting(ByVal sUserName As String, ByVal sXMLPath As String, ByVal sXMPSendPath As String)
    Dim query As String = ""
    Dim bNewrecord As Boolean
    bNewrecord = True
    If m_bSQL Then
      Dim oreader As SqlDataReader = Nothing
      Dim ocmd As SqlCommand = Nothing
      Dim oConn As SqlConnection = Nothing
      Try
        oConn = New SqlConnection(ConnectionString)
        oConn.Open()
        ' bNewrecord is True at this point, so this existence check does not run on this path.
        If bNewrecord = False Then
          query = "SELECT * FROM [" & sTableName & "] WHERE UserName LIKE @UserName"
          ocmd = New SqlCommand(query, oConn)
          ocmd.Parameters.AddWithValue("@UserName", sUserName)
          oreader = ocmd.ExecuteReader()
          If oreader.Read = True Then
            oreader.Close()
            SqlConnection.ClearPool(oConn)
            Return
          Else
            oreader.Close()
          End If
        End If

        ' Passing "" explicitly does not fall back to AddConstData's "default" argument, so an
        ' empty name looks up, and may insert, a row whose UserName is empty.
        AddConstData(sUserName)
        If sUserName = "" Then
          oConn.Close()
          SqlConnection.ClearPool(oConn)
          Return
        End If
        query = "INSERT INTO [" & sTableName & "] (UserName,AllowFileName,AllowFolderLink,AllowDeleteFiles,AllowCheckExist,PathToXML,PathToSendXML,ByDate,RepDateFrom,RepDateTo,ByNum,RepNumFrom,RepNumTo,RepDocType,ScanDocsFormPos,RepDocStatus,ToShare,FormsHideButtons,AllowCheckTrans,AllowAddInfo,IP,Port,Channel,SignerPath,AllowAddDesc,AddDesc,Timeout,AutoArrange,AllowAutoScan,BaseEntry,UseNum,TmpFldr,HiddenPath,HideMenu,ShowScanMsg,ShowLinkedDocs,ShowCopyLinkedDocs) VALUES ( @UserName,N'0',N'0',N'0',N'0',N'c:\temp',N'c:\temp',N'0',@RepDateFrom,@RepDateTo,N'0',N'0',N'0',N'תעודות משלוח',N'-1,-1,-1,-1',N'0',N'0',N'',N'Y',N'0',N'',N'0',N'',N'',N'0',N'0',30000,N'0',N'0',N'Y',N'0',N'C:/Temp',N'0',N'0',N'Y',N'0',N'Y')"

        ocmd = New SqlCommand(query, oConn)
        ocmd.Parameters.AddWithValue("@UserName", sUserName)
        ' Both dates are today's date as text in the current culture's short format, stored in
        ' NVARCHAR(50) columns without parsing.
        ocmd.Parameters.AddWithValue("@RepDateFrom", DateTime.Now.ToShortDateString)
        ocmd.Parameters.AddWithValue("@RepDateTo", DateTime.Now.ToShortDateString)
        oreader = ocmd.ExecuteReader(CommandBehavior.CloseConnection)
        oreader.Close()
        SqlConnection.ClearPool(oConn)
      Catch ex As Exception
        oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub ConfigTable::AddSetting: " & ex.Message & vbCrLf & "SQL Query : " & query)
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    Else
      Dim oreader As Odbc.OdbcDataReader = Nothing
      Dim ocmd As OdbcCommand = Nothing
      Dim oConn As OdbcConnection = Nothing
      Try
        oConn = New OdbcConnection(ConnectionString)
        oConn.Open()
        sTableName = sTableName.ToUpper
        If bNewrecord = False Then
          query = "SELECT * FROM """ & m_sDBName.ToUpper & """.""" & sTableName & """ WHERE """ & sTableName & """.""UserName"" Like ?"
          ocmd = New OdbcCommand(query, oConn)
          ocmd.Parameters.AddWithValue("@UserName", sUserName)
          oreader = ocmd.ExecuteReader()
          If oreader.Read = True Then
            oreader.Close()
            Return
          Else
            oreader.Close()
          End If
        End If
        AddConstData(sUserName)
        If sUserName = "" Then
          oConn.Close()
          Return
        End If
        query = "INSERT INTO """ & m_sDBName.ToUpper & """.""" & sTableName & """ VALUES(1, ?,N'0',N'0',N'0',N'0',N'c:\temp',N'c:\temp',N'0',?,?,N'0',N'0',N'0',N'תעודות משלוח',N'-1,-1,-1,-1',N'0',N'0',N'',N'Y',N'0',N'',N'0',N'',0,N'0',N'0',N'0',N'0',30000,N'0',N'0',N'Y',N'0',N'C:/Temp',N'0',N'0')"

        ocmd = New OdbcCommand(query, oConn)
        ' ODBC binds ? placeholders by position, not by name. The names given here are ignored:
        ' the first value fills the user slot and the next two fill the date slots, in order.
        ocmd.Parameters.AddWithValue("@UserName", sUserName)
        ocmd.Parameters.AddWithValue("@RepDateTo", DateTime.Now.ToShortDateString)
        ocmd.Parameters.AddWithValue("@RepDateFrom", DateTime.Now.ToShortDateString)
        oreader = ocmd.ExecuteReader(CommandBehavior.CloseConnection)
        oreader.Close()
      Catch ex As Exception
        oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub ConfigTable::AddSetting: " & ex.Message & vbCrLf & "SQL Query : " & query)
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    End If
  End Sub
  ''' <summary>
  ''' When bNewRecord is False and a row already matches sUserName, the call returns at once.
  ''' Otherwise AddConstData inserts the default row for that user, and the method returns. Errors
  ''' are logged and shown on the status bar only.
  ''' </summary>
  Public Sub AddSetting(Optional ByVal sName As String = "", Optional ByVal sValue As String = "", Optional ByVal sUserName As String = "", Optional ByVal bNewRecord As Boolean = False)
    Dim query As String = ""
    If m_bSQL Then
      Dim oreader As SqlDataReader = Nothing
      Dim ocmd As SqlCommand = Nothing
      Dim oConn As SqlConnection = Nothing
      Try
        oConn = New SqlConnection(ConnectionString)
        oConn.Open()
        If bNewRecord = False Then
          ' The user name is bound as a LIKE pattern, so % and _ in a name act as wildcards. For
          ' example, "a_b" also matches a row for "axb".
          query = "SELECT * FROM [" & sTableName & "] WHERE UserName LIKE @UserName"
          ocmd = New SqlCommand(query, oConn)
          ocmd.Parameters.AddWithValue("@UserName", sUserName)
          oreader = ocmd.ExecuteReader()
          If oreader.Read = True Then
            oreader.Close()
            SqlConnection.ClearPool(oConn)
            Return
          Else
            oreader.Close()
          End If
        End If

        ' Given an empty sUserName, this inserts or finds a row with an empty UserName rather than
        ' the "default" row.
        AddConstData(sUserName)
        If sUserName = "" Then
          oConn.Close()
          SqlConnection.ClearPool(oConn)
          Return
        End If
        Return


      Catch ex As Exception
        oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub ConfigTable::AddSetting: " & ex.Message & vbCrLf & "SQL Query : " & query)
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    Else
      Dim oreader As Odbc.OdbcDataReader = Nothing
      Dim ocmd As OdbcCommand = Nothing
      Dim oConn As OdbcConnection = Nothing
      Try
        oConn = New OdbcConnection(ConnectionString)
        oConn.Open()
        ' Upper-casing changes the field itself, so later SQL-free code that reads sTableName also
        ' sees the upper-case form.
        sTableName = sTableName.ToUpper
        If bNewRecord = False Then
          query = "SELECT * FROM """ & m_sDBName.ToUpper & """.""" & sTableName & """ WHERE """ & sTableName & """.""UserName"" Like ?"
          ocmd = New OdbcCommand(query, oConn)
          ocmd.Parameters.AddWithValue("@UserName", sUserName)
          oreader = ocmd.ExecuteReader()
          ' A match returns from inside the Try, so Finally still runs Cleanup on the open command
          ' and connection.
          If oreader.Read = True Then
            oreader.Close()
            Return
          Else
            oreader.Close()
          End If
        End If
        AddConstData(sUserName)
        If sUserName = "" Then
          oConn.Close()
          Return
        End If
        Return
        query = "INSERT INTO """ & m_sDBName.ToUpper & """.""" & sTableName & """ VALUES(1, ?,N'0',N'0',N'0',N'0',N'c:\temp',N'c:\temp',N'0',?,?,N'0',N'0',N'0',N'תעודות משלוח',N'-1,-1,-1,-1',N'0',N'0',N'',N'Y',N'0',N'',N'0',N'',0,N'0',N'0',N'0',N'0',30000,N'0',N'0',N'Y',N'0',N'C:/Temp',N'0',N'0')"

        ocmd = New OdbcCommand(query, oConn)
        ocmd.Parameters.AddWithValue("@UserName", sUserName)
        ocmd.Parameters.AddWithValue("@RepDateTo", DateTime.Now.ToShortDateString)
        ocmd.Parameters.AddWithValue("@RepDateFrom", DateTime.Now.ToShortDateString)
        oreader = ocmd.ExecuteReader(CommandBehavior.CloseConnection)
        oreader.Close()
      Catch ex As Exception
        oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub ConfigTable::AddSetting: " & ex.Message & vbCrLf & "SQL Query : " & query)
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    End If
  End Sub
  ''' <summary>
  ''' Boolean view of the current user's ByDate column. Only "0" reads as False: "1", "Y" or any
  ''' other non-empty text reads as True. The setter stores "1" or "0".
  ''' </summary>
  Public Property RepByDate() As Boolean
    Get
      Dim bool As Boolean
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String
      sValue = SelectValue("ByDate", sUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("ByDate", sUserName, sValue)
      End If
      ' IIf returns Object, which is converted to Boolean on assignment.
      bool = IIf(sValue = "0", False, True)
      Return bool
    End Get
    Set(ByVal bNewValue As Boolean)
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String = "0"
      sValue = IIf(bNewValue = True, "1", "0")
      AddValue("ByDate", sUserName, sValue)
    End Set
  End Property
  ''' <summary>
  ''' Same "0"-means-False mapping as RepByDate, over the ByNum column, always for the current user.
  ''' </summary>
  Public Property RepByNum() As Boolean
    Get
      Dim bool As Boolean
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String
      sValue = SelectValue("ByNum", sUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("ByNum", sUserName, sValue)
      End If
      bool = IIf(sValue = "0", False, True)
      Return bool
    End Get
    Set(ByVal bNewValue As Boolean)
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String = "0"
      sValue = IIf(bNewValue = True, "1", "0")
      AddValue("ByNum", sUserName, sValue)
    End Set
  End Property
  ''' <summary>
  ''' Text date for the current user. An unset value becomes today's short date in the current
  ''' culture and is stored, and no parsing happens here.
  ''' </summary>
  Public Property RepDateFrom() As String
    Get
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String
      sValue = SelectValue("RepDateFrom", sUserName)
      If sValue = "" Then
        sValue = DateTime.Now.ToShortDateString
        AddValue("RepDateFrom", sUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal sNewValue As String)
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String
      sValue = CStr(sNewValue)
      AddValue("RepDateFrom", sUserName, sValue)
    End Set
  End Property
  ''' <summary>
  ''' Same as RepDateFrom for the RepDateTo column; an unset value becomes today's short date and is
  ''' written back.
  ''' </summary>
  Public Property RepDateTo() As String
    Get
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String
      sValue = SelectValue("RepDateTo", sUserName)
      If sValue = "" Then
        sValue = DateTime.Now.ToShortDateString
        AddValue("RepDateTo", sUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal sNewValue As String)
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String
      sValue = CStr(sNewValue)
      AddValue("RepDateTo", sUserName, sValue)
    End Set
  End Property
  ''' <summary>
  ''' Kept as text in an NVARCHAR(50) column; an unset value reads as "0" and is written back.
  ''' </summary>
  Public Property RepNumFrom() As String
    Get
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String
      sValue = SelectValue("RepNumFrom", sUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("RepNumFrom", sUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal sNewValue As String)
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String
      sValue = CStr(sNewValue)
      AddValue("RepNumFrom", sUserName, sValue)
    End Set
  End Property
  ''' <summary>
  ''' Text bound for the current user, defaulting to "0" when unset.
  ''' </summary>
  Public Property RepNumTo() As String
    Get
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String
      sValue = SelectValue("RepNumTo", sUserName)
      If sValue = "" Then
        sValue = "0"
        AddValue("RepNumTo", sUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal sNewValue As String)
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String
      sValue = CStr(sNewValue)
      AddValue("RepNumTo", sUserName, sValue)
    End Set
  End Property
  ''' <summary>
  ''' The default text is the same literal the insert statements put into new rows, so an unset
  ''' getter and a fresh row agree.
  ''' </summary>
  Public Property RepDocType() As String
    Get
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String
      sValue = SelectValue("RepDocType", sUserName)
      If sValue = "" Then
        sValue = "תעודות משלוח"
        AddValue("RepDocType", sUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal sNewValue As String)
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String
      sValue = CStr(sNewValue)
      AddValue("RepDocType", sUserName, sValue)
    End Set
  End Property
  ''' <summary>
  ''' Needs a ClientRepDocType column in the table. Neither CreateTable nor FixTableChanges adds
  ''' one. Without it, SelectValue logs and returns "", and AddValue's statements fail and are only
  ''' logged.
  ''' </summary>
  Public Property ClientRepDocType() As String
    Get
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String
      sValue = SelectValue("ClientRepDocType", sUserName)
      If sValue = "" Then
        sValue = "תעודות משלוח"
        AddValue("ClientRepDocType", sUserName, sValue)
      End If
      Return sValue
    End Get
    Set(ByVal sNewValue As String)
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String
      sValue = CStr(sNewValue)
      AddValue("ClientRepDocType", sUserName, sValue)
    End Set
  End Property
  ''' <summary>
  ''' Stored as "left,top,right,bottom". The default "-1,-1,-1,-1" becomes a rectangle at (-1,-1)
  ''' with width 0 and height 0. Text with fewer than four parts, or a part that is not an integer,
  ''' throws from Split indexing or Int32.Parse, and nothing here catches it.
  ''' </summary>
  Public Property ScanDocsFormPos() As Drawing.Rectangle
    Get
      ' The getter takes the user name from oAppSBO.Company, while the setter takes it from
      ' oCompany.
      Dim sUserName As String = oAppSBO.Company.UserName
      Dim sValue As String
      sValue = SelectValue("ScanDocsFormPos", sUserName)
      If sValue = "" Then
        sValue = "-1,-1,-1,-1"
        AddValue("ScanDocsFormPos", sUserName, sValue)
      End If
      Dim strarray As String()
      strarray = Split(sValue, ",")
      Dim RtnValue As System.Drawing.Rectangle = _
      Drawing.Rectangle.FromLTRB(Int32.Parse(strarray(0)), Int32.Parse(strarray(1)), Int32.Parse(strarray(2)), Int32.Parse(strarray(3)))
      Return RtnValue
    End Get
    Set(ByVal sNewValue As Drawing.Rectangle)
      Dim sUserName As String = oCompany.UserName
      Dim sValue As String
      ' Right and Bottom are stored, not Width and Height. For example, a rectangle at (10,20) of
      ' size 300×400 is saved as "10,20,310,420", which FromLTRB reads back as the same rectangle.
      sValue = CStr(sNewValue.Left) & "," & CStr(sNewValue.Top) & "," & CStr(sNewValue.Right) & "," & CStr(sNewValue.Bottom)
      AddValue("ScanDocsFormPos", sUserName, sValue)
    End Set
  End Property
  ''' <summary>
  ''' Makes sure the user has a row, then writes one column straight to the database and sets the
  ''' same value in m_UsersLists, so SelectValue returns what was written. A failed
  ''' write is only logged and shown on the status bar, and the caller gets no signal.
  ''' </summary>
  Private Sub AddValue(ByVal sField As String, ByVal sUserName As String, ByVal sValue As String)
    Dim query As String = ""
    If m_bSQL Then
      Dim oreader As SqlDataReader = Nothing
      Dim ocmd As SqlCommand = Nothing
      Dim oConn As SqlConnection = Nothing
      Try
        oConn = New SqlConnection(ConnectionString)
        oConn.Open()
        ' sField is placed in the SQL text as a column name, so it must exactly match a column of
        ' the table. Only the user name is a bound parameter.
        query = "SELECT " & sField & " FROM [" & sTableName & "] WHERE UserName LIKE @UserName"
        ocmd = New SqlCommand(query, oConn)
        ocmd.Parameters.AddWithValue("@UserName", sUserName)
        oreader = ocmd.ExecuteReader()
        ' AddConstData runs on its own connection while this reader is still open on this one. The
        ' UPDATE below then finds the new row.
        If oreader.Read() = False Then
          AddConstData(sUserName)
        End If
        oreader.Close()
        ' Every row whose UserName matches the LIKE pattern is updated, which can be more than one
        ' row when the name contains % or _.
        query = "UPDATE [" & sTableName & "] SET " & sField & "= @Value WHERE UserName LIKE @UserName"
        ocmd = New SqlCommand(query, oConn)
        ' If(sValue, "") turns a Nothing value into "", so the parameter is never given a null.
        ocmd.Parameters.AddWithValue("@Value", If(sValue, ""))
        ocmd.Parameters.AddWithValue("@UserName", sUserName)
        oreader = ocmd.ExecuteReader(CommandBehavior.CloseConnection)
        oreader.Close()
        SqlConnection.ClearPool(oConn)
        ' The cache changes only after the UPDATE succeeds. If any statement throws, the Catch
        ' leaves m_UsersLists as it was.
        If Not m_UsersLists.ContainsKey(sUserName) Then m_UsersLists.Add(sUserName, New Dictionary(Of String, String))
        ' The SQL branch keys the cache by sField as written, and the ODBC branch below uses
        ' sField.ToUpper. Each matches how SelectValue looks keys up on that branch.
        m_UsersLists(sUserName)(sField) = If(sValue, "")
      Catch ex As Exception
        oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub ConfigTable::AddValue in field " & sField & " : " & ex.Message & vbCrLf & "SQL Query : " & query)
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    Else
      Dim oreader As Odbc.OdbcDataReader = Nothing
      Dim ocmd As OdbcCommand = Nothing
      Dim oConn As OdbcConnection = Nothing
      Try
        oConn = New OdbcConnection(ConnectionString)
        oConn.Open()
        sTableName = sTableName.ToUpper
        ' Both ? placeholders on this branch bind by position: the value first, then the user name
        ' in the UPDATE.
        query = "SELECT " & sField & " FROM " & m_sDBName.ToUpper & "." & sTableName & " WHERE UserName Like ?"
        ocmd = New OdbcCommand(query, oConn)
        ocmd.Parameters.AddWithValue("@UserName", sUserName)
        oreader = ocmd.ExecuteReader()
        If oreader.Read() = False Then
          AddConstData(sUserName)
        End If
        oreader.Close()
        query = "UPDATE " & m_sDBName.ToUpper & "." & sTableName & " SET " & sField & " = ? WHERE UserName LIKE ?"
        ocmd = New OdbcCommand(query, oConn)
        ocmd.Parameters.AddWithValue("@Value", If(sValue, ""))
        ocmd.Parameters.AddWithValue("@UserName", sUserName)
        oreader = ocmd.ExecuteReader(CommandBehavior.CloseConnection)
        oreader.Close()
        If Not m_UsersLists.ContainsKey(sUserName) Then m_UsersLists.Add(sUserName, New Dictionary(Of String, String))
        m_UsersLists(sUserName)(sField.ToUpper) = If(sValue, "")
      Catch ex As Exception
        oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub ConfigTable::AddValue in field " & sField & " : " & ex.Message & vbCrLf & "SQL Query : " & query)
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    End If
  End Sub
  ''' <summary>
  ''' Reads only m_UsersLists and never the database. A missing user or field key throws
  ''' KeyNotFoundException, which is logged and turned into "". Keys compare case-sensitively, so on
  ''' the SQL branch sField must match the column's spelling as the reader reported it.
  ''' </summary>
  Private Function SelectValue(ByVal sField As String, ByVal sUserName As String) As String
    Dim retvalue As String
    Try
      Dim dict As New Dictionary(Of String, String)
      dict = m_UsersLists(sUserName)
      If m_bSQL Then
        retvalue = dict(sField)
      Else
        retvalue = dict(sField.ToUpper)
      End If
    Catch ex As Exception
      Globals.LogInfo("Error in sub ConfigTable::SelectValue in " & sField & "For User : " & sUserName & " : " & ex.Message)
      retvalue = ""
    End Try
    Return retvalue
  End Function
  Sub AddNew()

  End Sub
  ''' <summary>
  ''' Inserts one row of fixed values for sUserName unless a row already matches it; with no
  ''' argument it targets the "default" row. It does not touch m_UsersLists, so until
  ''' BuildLocalArray runs again, SelectValue returns "" for that user's columns and getters write
  ''' their own defaults.
  ''' </summary>
  Private Sub AddConstData(Optional ByVal sUserName As String = "default")
    Dim query As String = ""
    If m_bSQL Then
      Dim oreader As SqlDataReader = Nothing
      Dim ocmd As SqlCommand = Nothing
      Dim oConn As SqlConnection = Nothing
      Try
        oConn = New SqlConnection(ConnectionString)
        oConn.Open()
        query = "SELECT * FROM [" & sTableName & "] WHERE UserName LIKE @UserName"
        ocmd = New SqlCommand(query, oConn)
        ocmd.Parameters.AddWithValue("@UserName", sUserName)
        oreader = ocmd.ExecuteReader()
        If oreader.Read = True Then
          oreader.Close()
          ' Returning inside the Try still runs Finally, so Cleanup gets the reader, command and
          ' connection.
          Return
        End If
        oreader.Close()
        ' Values line up with the column list by position. Adding a column means adding a value at
        ' the same position here, in the ODBC statement below and in AddImportedSetting.
        query = "INSERT INTO [" & sTableName & "] (UserName,AllowFileName,AllowFolderLink,AllowDeleteFiles,AllowCheckExist,PathToXML,PathToSendXML,ByDate,RepDateFrom,RepDateTo,ByNum,RepNumFrom,RepNumTo,RepDocType,ScanDocsFormPos,RepDocStatus,ToShare,FormsHideButtons,AllowCheckTrans,AllowAddInfo,IP,Port,Channel,SignerPath,AllowAddDesc,AddDesc,Timeout,AutoArrange,AllowAutoScan,BaseEntry,UseNum,TmpFldr,HiddenPath,HideMenu,ShowScanMsg,ShowLinkedDocs,ShowCopyLinkedDocs) VALUES ( @UserName,N'0',N'0',N'0',N'0',N'c:\temp',N'c:\temp',N'0',@RepDateFrom,@RepDateTo,N'0',N'0',N'0',N'תעודות משלוח',N'-1,-1,-1,-1',N'0',N'0',N'',N'Y',N'0',N'',N'0',N'',N'',N'0',N'0',30000,N'0',N'0', N'Y', N'0', N'C:\Temp', N'0', N'0',N'Y',N'0',N'Y')"
        ocmd = New SqlCommand(query, oConn)
        ocmd.Parameters.AddWithValue("@UserName", sUserName)
        ' Dates are today's short date string in the current culture, stored as text.
        ocmd.Parameters.AddWithValue("@RepDateFrom", DateTime.Now.ToShortDateString)
        ocmd.Parameters.AddWithValue("@RepDateTo", DateTime.Now.ToShortDateString)
        oreader = ocmd.ExecuteReader(CommandBehavior.CloseConnection)
        oreader.Close()
        SqlConnection.ClearPool(oConn)
      Catch ex As Exception
        oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub ConfigTable::AddConstData: " & ex.Message & vbCrLf & "SQL Query : " & query)
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    Else
      Dim oreader As Odbc.OdbcDataReader = Nothing
      Dim ocmd As OdbcCommand = Nothing
      Dim oConn As OdbcConnection = Nothing
      Try
        oConn = New OdbcConnection(ConnectionString)
        oConn.Open()
        sTableName = sTableName.ToUpper
        query = "SELECT * FROM " & m_sDBName.ToUpper & "." & sTableName & " WHERE UserName Like ?"
        ocmd = New OdbcCommand(query, oConn)
        ocmd.Parameters.AddWithValue("@UserName", sUserName)
        oreader = ocmd.ExecuteReader()
        If oreader.Read = True Then
          oreader.Close()
          Return
        End If
        oreader.Close()
        ' The same column list as the SQL statement, with positional ? placeholders bound in
        ' order: the user name, then RepDateFrom, then RepDateTo.
        query = "INSERT INTO " & m_sDBName.ToUpper & "." & sTableName & " (UserName,AllowFileName,AllowFolderLink,AllowDeleteFiles,AllowCheckExist,PathToXML,PathToSendXML,ByDate,RepDateFrom,RepDateTo,ByNum,RepNumFrom,RepNumTo,RepDocType,ScanDocsFormPos,RepDocStatus,ToShare,FormsHideButtons,AllowCheckTrans,AllowAddInfo,IP,Port,Channel,SignerPath,AllowAddDesc,AddDesc,Timeout,AutoArrange,AllowAutoScan,BaseEntry,UseNum,TmpFldr,HiddenPath,HideMenu,ShowScanMsg,ShowLinkedDocs,ShowCopyLinkedDocs) VALUES ( ?,N'0',N'0',N'0',N'0',N'c:\temp',N'c:\temp',N'0',?,?,N'0',N'0',N'0',N'תעודות משלוח',N'-1,-1,-1,-1',N'0',N'0',N'',N'Y',N'0',N'',N'0',N'',N'',N'0',N'0',30000,N'0',N'0', N'Y', N'0', N'C:\Temp', N'0', N'0', N'Y',N'0', N'Y')"
        Globals.LogInfo("ConfigTable::AddConstData SQL Query : " & query)
        ocmd = New OdbcCommand(query, oConn)
        ocmd.Parameters.AddWithValue("@UserName", sUserName)
        ocmd.Parameters.AddWithValue("@RepDateFrom", DateTime.Now.ToShortDateString)
        ocmd.Parameters.AddWithValue("@RepDateTo", DateTime.Now.ToShortDateString)
        oreader = ocmd.ExecuteReader(CommandBehavior.CloseConnection)
        oreader.Close()
      Catch ex As Exception
        oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub ConfigTable::AddConstData: " & ex.Message & vbCrLf & "SQL Query : " & query)
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    End If
  End Sub
  ''' <summary>
  ''' Order matters here. The connection strings and table name must be set before CreateTable,
  ''' which uses them. CreateTable must then finish before BuildLocalArray, so that SELECT * reads a
  ''' table that exists. If CreateTable fails, the cache stays empty and getters fall back to their
  ''' defaults.
  ''' </summary>
  Public Sub New(ByRef oApp As SAPbouiCOM.Application, ByVal sDBName As String, ByVal sConStr As String, ByVal sSAPConStr As String, ByVal bSQL As Boolean)
    MyBase.New(oApp)
    ConnectionString = sConStr
    SAPConnectionString = sSAPConStr
    ' For example, a company database named DEMO1 gives the table SmadSet_DEMO1, so each company
    ' database keeps its own settings table.
    sTableName = "SmadSet_" & oApp.Company.DatabaseName
    m_bSQL = bSQL
    m_sDBName = sDBName
    CreateTable(bSQL, sDBName)
    BuildLocalArray()
  End Sub
  ''' <summary>
  ''' Looks up USER_CODE in the company database's OUSR table through SAPConnectionString and
  ''' returns the first row's USERID as text. If no row matches or an error occurs, userid is never
  ''' assigned and the function returns Nothing.
  ''' </summary>
  Public Function GetUserID(ByVal sUserCode As String) As String
    Dim userid As String
    Dim query As String = ""
    If m_bSQL Then
      Dim oreader As SqlDataReader = Nothing
      Dim ocmd As SqlCommand = Nothing
      Dim oConn As SqlConnection = Nothing
      Try
        oConn = New SqlConnection(SAPConnectionString)
        oConn.Open()
        query = "SELECT USERID FROM OUSR WHERE USER_CODE = @UserCode"
        ocmd = New SqlCommand(query, oConn)
        ' If(sUserCode, "") binds "" instead of a null when the argument is Nothing.
        ocmd.Parameters.AddWithValue("@UserCode", If(sUserCode, ""))
        oreader = Nothing
        oreader = ocmd.ExecuteReader(CommandBehavior.CloseConnection)
        While oreader.Read
          ' A row whose USERID cannot be converted is skipped by the inner Catch, and the loop
          ' moves on to the next row. Returning from inside the loop still runs Finally's Cleanup.
          Try
            userid = CStr(oreader("USERID"))
            Return userid
          Catch ex As Exception

          End Try
        End While
        oreader.Close()
        SqlConnection.ClearPool(oConn)
      Catch ex As Exception
        oAppSBO.SetStatusBarMessage("Error in sub GetUserID:  :" & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub ConfigTable::GetUserID:  " & ex.Message & vbCrLf & "SQL Query : " & query)
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    Else
      Dim oreader As Odbc.OdbcDataReader = Nothing
      Dim ocmd As OdbcCommand = Nothing
      Dim oConn As OdbcConnection = Nothing
      Try
        oConn = New OdbcConnection(SAPConnectionString)
        oConn.Open()
        ' The company database name, upper-cased and unquoted, serves as the schema for OUSR on
        ' the ODBC path.
        query = "SELECT USERID FROM " & oAppSBO.Company.DatabaseName.ToUpper & ".OUSR WHERE USER_CODE = ?"
        ocmd = New OdbcCommand(query, oConn)
        ocmd.Parameters.AddWithValue("@UserCode", If(sUserCode, ""))
        oreader = ocmd.ExecuteReader(CommandBehavior.CloseConnection)
        While oreader.Read
          Try
            ' The reader's Object is converted to String implicitly. A DBNull here throws into the
            ' inner Catch, and the loop continues.
            userid = oreader("USERID")
            Return userid
          Catch ex As Exception

          End Try
        End While
        oreader.Close()
      Catch ex As Exception
        oAppSBO.SetStatusBarMessage("Error in sub GetUserID:  :" & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Globals.LogInfo("Error in sub ConfigTable::GetUserID:  " & ex.Message & vbCrLf & "SQL Query : " & query)
      Finally
        Call Cleanup(oreader, ocmd, oConn)
      End Try
    End If
    Return userid
  End Function
End Class
End Namespace
