' Creates, updates and drops a per-company ScanDocs table, either on SQL Server through SqlClient
' or through ODBC against a catalog with SYS.TABLES and column tables. DBHandler holds the client
' Application and puts its Company in a shared field on each construction. The ScanDocsTable
' constructor stores the connection string, schema name and backend flag, names the table
' 'ScanDocs_' plus the company database name, and then calls CreateTable. CreateTable creates the
' table if it is absent and then calls FixTableChanges to add the Signs column to older tables.
' Each method opens its own connection and returns False after logging and a status bar message
' when it fails.
Option Explicit On 

Imports System.Data.Odbc
Imports System.Data.SqlClient

Namespace sydalin
Public Class DBHandler

    ''' <summary>
    ''' Shared by all instances, so every handler sees the company of the most recently constructed
    ''' one.
    ''' </summary>
    Public Shared oCompany As SAPbouiCOM.Company = Nothing 'SAP general.
    Public WithEvents oAppSBO As SAPbouiCOM.Application

    'Constructor
    Protected Sub New(ByRef oApp As SAPbouiCOM.Application)
        oAppSBO = Nothing

        oAppSBO = oApp
        oCompany = oAppSBO.Company

    End Sub

End Class

Public Class ScanDocsTable
    Inherits DBHandler

    'DataBase's variables
    Dim ConnectionString As String = ""

    Dim SAPConnectionString As String = ""
    ''' <summary>
    ''' Set to 'ScanDocs_' plus the company database name, for example 'ScanDocs_ABC' for database
    ''' ABC, and concatenated into the SQL text of every method.
    ''' </summary>
    Dim sTableName As String = ""
    Dim sDBName As String = ""
    ''' <summary>
    ''' Picks the SqlClient branch when True and the ODBC branch otherwise, in every method; set
    ''' from the constructor.
    ''' </summary>
    Dim m_bSQL As Boolean = True


    ''' <summary>
    ''' Returns True after the drop. It returns False when opening the connection or running the
    ''' statement throws, for example when the table is already gone, because VB turns Nothing into
    ''' False for a Boolean.
    ''' </summary>
    Public Function DeleteTable() As Boolean
        Dim sQuery As String = ""

        If m_bSQL Then

            Dim conn As SqlConnection = Nothing
            Dim cmd As SqlCommand = Nothing
            Dim reader As SqlDataReader = Nothing

            Try
                conn = New SqlClient.SqlConnection(ConnectionString)
                conn.Open()

                ' On SQL Server the table is named in the dbo schema of whichever database the
                ' connection string opens.
                sQuery = "DROP TABLE dbo." & sTableName

                cmd = New SqlCommand(sQuery, conn)
                ' CloseConnection makes closing the reader also close the connection, and
                ' ClearPool then empties the pool kept for this connection string.
                reader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                reader.Close()
                SqlConnection.ClearPool(conn)

            Catch ex As Exception

                LogInfo("Error in sub ScanDocsTable::DeleteTable: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Return Nothing
            Finally
                Cleanup(reader, cmd, conn)
            End Try

        Else 'not SQL server

            Dim conn As OdbcConnection = Nothing
            Dim cmd As OdbcCommand = Nothing
            Dim reader As OdbcDataReader = Nothing

            Try
                conn = New OdbcConnection(ConnectionString)
                conn.Open()

                ' On ODBC both names are upper-cased and quoted, the same form in which
                ' CreateTable looks them up and creates them.
                sQuery = "DROP TABLE """ & sDBName.ToUpper & """.""" & sTableName.ToUpper & """"
                cmd = New OdbcCommand(sQuery, conn)
                reader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                reader.Close()

            Catch ex As Exception

                LogInfo("Error in sub ScanDocsTable::DeleteTable: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Return Nothing
            Finally
                Cleanup(reader, cmd, conn)
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' The branch is chosen by m_bSQL. Here sDBName is the parameter, to which the constructor
    ''' passes the same value it stores in the field.
    ''' </summary>
    Public Function CreateTable(ByVal bSQL As Boolean, ByVal sDBName As String) As Boolean

        Dim sQuery As String = ""
        Dim sValue As String = ""

        oAppSBO.SetStatusBarMessage("Syletor Interface: create ScanDocs table...", SAPbouiCOM.BoMessageTime.bmt_Long, False)

        If m_bSQL Then

            Dim conn As SqlConnection = Nothing
            Dim cmd As SqlCommand = Nothing
            Dim reader As SqlDataReader = Nothing

            Try
                conn = New SqlClient.SqlConnection(ConnectionString)
                conn.Open()

                cmd = conn.CreateCommand

                ' The IF NOT EXISTS guard lets this run on each construction without failing on an
                ' existing table. Code is an identity key starting at 1.
                sQuery = "IF  NOT EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[" & sTableName & "]') AND type in (N'U')) BEGIN "
                sQuery = sQuery & "CREATE TABLE [" & sTableName & "] (Code int NOT NULL IDENTITY(1,1) PRIMARY KEY, DocNumber NVARCHAR(20), DocTable NVARCHAR(20), Remarks NVARCHAR(254), Description NVARCHAR(254), Path NVARCHAR(254), Date datetime, Time smallint, UserName NVARCHAR(50), Type NVARCHAR(20), Manual NVARCHAR(1), Signs smallint NOT NULL) "
                sQuery = sQuery & " END"

                cmd.CommandText = sQuery
                cmd.ExecuteNonQuery()

                conn.Close()
                SqlConnection.ClearPool(conn)
                ' FixTableChanges runs whether or not the table was just created, and its result
                ' becomes the result of this method.
                Return FixTableChanges()

            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub ScanDocsTable::CreateTable: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
                Return Nothing
            Finally
                Cleanup(reader, cmd, conn)
            End Try

        Else 'not SQL server

            Dim conn As OdbcConnection = Nothing
            Dim cmd As OdbcCommand = Nothing
            Dim reader As OdbcDataReader = Nothing

            Try
                conn = New OdbcConnection(ConnectionString)
                conn.Open()

                cmd = conn.CreateCommand
                ' An existing table is only brought up to date by FixTableChanges, which is True
                ' when not on SQL Server.
                sQuery = "SELECT COUNT(*) FROM ""SYS"".""TABLES"" WHERE ""SCHEMA_NAME"" = ? AND ""TABLE_NAME"" = ?"
                cmd.CommandText = sQuery
                ' ODBC parameters bind by position, so schema then table must match the order of
                ' the two '?' marks; the names given are not used for binding.
                cmd.Parameters.AddWithValue("@schema", sDBName.ToUpper)
                cmd.Parameters.AddWithValue("@table", sTableName.ToUpper)
                If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then
                    Return FixTableChanges()
                End If
                ' Cleared so that the CREATE statement, which has no markers, is not sent with the
                ' two leftover values.
                cmd.Parameters.Clear()
                ' Code is generated as identity by default, so inserts may leave it out. Signs is
                ' NOT NULL without a default, so each insert must supply it.
                sQuery = "CREATE COLUMN TABLE """ & sDBName.ToUpper & """.""" & sTableName.ToUpper & """ " & _
                                "(Code int generated by default as identity(start with 1 increment by 1) not null , " & _
                                "DocNumber NVARCHAR(20), DocTable NVARCHAR(20), Remarks NVARCHAR(254), Description NVARCHAR(254), Path NVARCHAR(254), Date datetime, Time INTEGER, UserName NVARCHAR(50), Type NVARCHAR(20), Manual NVARCHAR(1), Signs INTEGER NOT NULL) "

                cmd.CommandText = sQuery
                cmd.ExecuteNonQuery()

                conn.Close()
            Catch ex As Exception

                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub ScanDocsTable::CreateTable: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
                Return Nothing

            Finally
                Cleanup(reader, cmd, conn)
            End Try
        End If


        Return True
    End Function

    ''' <summary>
    ''' On SQL Server, adds the Signs column to a table that lacks it, as NOT NULL DEFAULT(0), so
    ''' existing rows get 0. On ODBC nothing is run and True is returned.
    ''' </summary>
    Private Function FixTableChanges() As Boolean
        Dim sQuery As String = ""
        If m_bSQL Then

            Dim conn As SqlConnection = Nothing
            Dim cmd As SqlCommand = Nothing
            Dim reader As SqlDataReader = Nothing

            Try
                conn = New SqlClient.SqlConnection(ConnectionString)
                conn.Open()

                cmd = conn.CreateCommand

                ' LIKE 'Signs' has no wildcards, so it acts as an exact name test; with the column
                ' present the statement does nothing.
                sQuery = "if not exists (select * from syscolumns where id = object_id('[" & sTableName & "]') and name LIKE 'Signs' ) alter table [" & sDBName & "].dbo.[" & sTableName & "] add Signs smallint NOT NULL DEFAULT(0)"
                cmd.CommandText = sQuery
                Dim iNEW As Integer = cmd.ExecuteNonQuery()

                conn.Close()
                SqlConnection.ClearPool(conn)

            Catch ex As Exception
                LogInfo("Error in sub ScanDocsTable::FixTableChanges: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Return Nothing
            Finally
                Cleanup(reader, cmd, conn)

            End Try

        End If
        Return True
    End Function

    'Constructor
    Public Sub New(ByRef oApp As SAPbouiCOM.Application, ByVal sConStr As String, ByVal sSAPConStr As String, ByVal sDataBaseName As String, ByVal bSQL As Boolean)

        ' Must come first: it sets oAppSBO, which CreateTable uses for its status messages.
        MyBase.New(oApp)

        ConnectionString = sConStr
        SAPConnectionString = sSAPConStr
        sDBName = sDataBaseName
        m_bSQL = bSQL

        ' CreateTable runs only after the connection string, schema, flag and table name are set,
        ' because it reads all of them. Its result is not checked, so a failure shows only in the
        ' log and the status bar.
        sTableName = "ScanDocs_" & oApp.Company.DatabaseName

        CreateTable(bSQL, sDataBaseName)

    End Sub

End Class
End Namespace
