' Holds the add-on's UI labels for a Hebrew SAP Business One client in a case-insensitive
' dictionary keyed by text ID, and can also reach a TransLang table on SQL Server through
' SqlClient or on HANA through ODBC. The constructor stores the connection settings and then fills
' the dictionary through LoadData, so the default indexer can serve labels right after
' construction. A label missing from the dictionary is filled from the caller's default, and
' GetWord maps a label back to its ID, first from memory and then from the table. CreateTable and
' DeleteTable manage the table itself, and every database method opens its own connection and
' hands it to Cleanup on the way out.
Imports SAPbouiCOM
Imports System.Data.SqlClient

Namespace sydalin
''' <summary>
''' Shared state is the dictionary plus the three fields below; all methods read them, and only the
''' constructor sets the fields.
''' </summary>
Public Class TransTable
    Inherits DBHandler

    ''' <summary>
    ''' Used only on the ODBC path as the schema that holds "TRANSLANG", quoted as an identifier.
    ''' </summary>
    Private m_sDBName As String = ""
    ''' <summary>
    ''' True sends BuildLocalArray, DeleteTable and GetWord through SqlClient, False through ODBC;
    ''' CreateTable picks by its own argument instead.
    ''' </summary>
    Private m_bSQL As Boolean = True
    ''' <summary>
    ''' One string serves both providers, so it must suit whichever provider m_bSQL selects.
    ''' </summary>
    Private ConnectionString As String = ""

    ''' <summary>
    ''' The fields are set before LoadData runs, and the dictionary field initializer has already
    ''' run, so the indexer works as soon as construction returns.
    ''' </summary>
    Public Sub New(ByRef oApp As SAPbouiCOM.Application, ByVal sDBName As String, ByVal sConStr As String, ByVal bAllowCheckTrans As Boolean, ByVal bSQL As Boolean)
        MyBase.New(oApp)
        ConnectionString = sConStr
        m_sDBName = sDBName
        m_bSQL = bSQL
        oAppSBO.SetStatusBarMessage("Start LoadData", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
        ' On a client whose language is not Hebrew, LoadData adds nothing and the dictionary
        ' starts empty.
        LoadData(bAllowCheckTrans)

    End Sub

    Private ReadOnly Property LanguageName() As String
        Get
            ' The name of the SAPbouiCOM language enum member, used both for the Hebrew test in
            ' LoadData and as the U_Lang filter in the queries.
            Return oAppSBO.Language.ToString
        End Get
    End Property

    ''' <summary>
    ''' Copies every TransLang row for the current UI language into the dictionary, keyed by the
    ''' lower-cased U_WordID.
    ''' </summary>
    Private Sub BuildLocalArray()

        Dim B1Lang As String = LanguageName
        Dim strSQL As String = ""
        Dim str As String = ""
        ' Open connection.
        If m_bSQL Then
            Dim connection As SqlClient.SqlConnection = Nothing
            Dim command As SqlClient.SqlCommand = Nothing
            Dim reader As SqlClient.SqlDataReader = Nothing

            Try
                connection = New SqlClient.SqlConnection(ConnectionString)
                connection.Open()

                ' Execute query.
                strSQL = "SELECT * FROM dbo.TransLang WHERE U_Lang LIKE N'" & B1Lang & "'"

                ' The language name is put into the literal as it is, and with no % in it the LIKE
                ' compares against the whole U_Lang value.
                command = New SqlClient.SqlCommand(strSQL, connection)
                reader = command.ExecuteReader()
                ' Read values.
                While reader.Read()
                    ' Keeps the last label read, so the error log below shows the row being read
                    ' when a failure struck.
                    str = reader("U_Word")
                    ' A duplicate ID, or one that LoadData already added, makes Add throw and ends
                    ' the loop in the Catch; rows added before that stay in the dictionary.
                    dictionary.Add(LCase(reader("U_WordID")), reader("U_Word"))
                End While
                ' Close reader and connection.
                reader.Close()
                connection.Close()
                ' clear sql connection pool
                SqlConnection.ClearPool(connection)
                ' Returning inside Try still runs the Finally, so Cleanup sees the closed reader
                ' and connection.
                Return
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub TransTable::BuildLocalArray: " & ex.Message & " : " & str)
            Finally
                Cleanup(reader, command, connection)
            End Try
        Else
            Dim connection As Odbc.OdbcConnection = Nothing
            Dim command As Odbc.OdbcCommand = Nothing
            Dim reader As Odbc.OdbcDataReader = Nothing

            Try
                connection = New Odbc.OdbcConnection(ConnectionString)
                connection.Open()

                ' Execute query.
                strSQL = "SELECT * FROM """ & Replace(m_sDBName, """", """""") & """.""TRANSLANG"" WHERE ""TRANSLANG"".""U_Lang"" LIKE N'" & B1Lang & "'"

                ' The schema name has its double quotes doubled, so a name such as a"b becomes
                ' "a""b" and stays one identifier; quoted identifiers keep their case in HANA, so
                ' "TRANSLANG" must match the name CreateTable uses.
                command = New Odbc.OdbcCommand(strSQL, connection)
                reader = command.ExecuteReader()
                ' Read values.
                While reader.Read()
                    ' Same keying as the SqlClient branch, with the same exception on a key
                    ' already present.
                    dictionary.Add(LCase(reader("U_WordID")), reader("U_Word"))
                End While
                ' Close reader and connection.
                reader.Close()
                connection.Close()
                Return
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub TransTable::BuildLocalArray: " & ex.Message & vbNewLine & "SQL Query : " & strSQL)
            Finally
                Cleanup(reader, command, connection)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The backend is picked by the bSQL argument, while the connection string comes from the
    ''' constructor, so both must point at the same kind of server. Returns True after creation, or
    ''' when the table already exists, and False after a logged error.
    ''' </summary>
    Public Function CreateTable(ByVal bSQL As Boolean, sDBName As String) As Boolean
        ' bSQL here only chooses the status text and the branch; the connection string still comes
        ' from the constructor.
        If bSQL Then
            oAppSBO.SetStatusBarMessage("Syletor Interface: Create trans table in SQL", SAPbouiCOM.BoMessageTime.bmt_Long)
        Else
            oAppSBO.SetStatusBarMessage("Syletor Interface: Create trans table in HANA", SAPbouiCOM.BoMessageTime.bmt_Long)
        End If
        Dim sSQL As String = ""
        If bSQL = True Then
            Dim connection As SqlClient.SqlConnection = Nothing
            Dim command As SqlClient.SqlCommand = Nothing
            Dim reader As SqlClient.SqlDataReader = Nothing
            Try

                connection = New SqlClient.SqlConnection(ConnectionString)
                connection.Open()
                command = connection.CreateCommand
                ' The existence check makes repeated calls succeed on SQL Server. The HANA
                ' branch makes the same check before its statement.
                sSQL = "IF  NOT EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[TransLang]') AND type in (N'U')) BEGIN "
                ' Code is an auto-numbered primary key, so inserted rows need only the language,
                ' ID and label columns.
                sSQL += "CREATE TABLE TransLang (Code int NOT NULL IDENTITY(1,1) PRIMARY KEY, U_Lang NVARCHAR(254), U_WordID NVARCHAR(254), U_Word NVARCHAR(254)) "
                sSQL += " END"
                command.CommandText = sSQL
                LogInfo("TransTable::CreateTable: SQL Query : " & sSQL)
                oAppSBO.SetStatusBarMessage("Syletor Interface: Start Create trans table in SQL : " & sSQL, SAPbouiCOM.BoMessageTime.bmt_Long)
                command.ExecuteNonQuery()
                oAppSBO.SetStatusBarMessage("Syletor Interface: Finish Create trans table in SQL", SAPbouiCOM.BoMessageTime.bmt_Long)
                ' Close connection.
                connection.Close()
                ' clear sql connection pool
                SqlConnection.ClearPool(connection)
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub TransTable::CreateTable: " & ex.Message & vbNewLine & "SQL Query : " & sSQL)
                Return False
            Finally
                Cleanup(reader, command, connection)
            End Try
        Else
            Dim connection As Odbc.OdbcConnection = Nothing
            Dim command As Odbc.OdbcCommand = Nothing
            Dim reader As Odbc.OdbcDataReader = Nothing
            Try

                connection = New Odbc.OdbcConnection(ConnectionString)
                connection.Open()
                command = connection.CreateCommand
                Dim sTable As String = "TRANSLANG"
                ' SYS.TABLES is HANA's catalog view; the two ? markers receive the schema and
                ' table names.
                sSQL = "SELECT COUNT(*) FROM ""SYS"".""TABLES"" WHERE ""SCHEMA_NAME"" = ? AND ""TABLE_NAME"" = ?"
                command.CommandText = sSQL
                ' The ODBC provider binds parameters by position and ignores their names, so the
                ' schema has to be added before the table.
                command.Parameters.AddWithValue("@schema", m_sDBName)
                command.Parameters.AddWithValue("@table", sTable)
                ' An existing table returns True at once, skipping the CREATE and the success log;
                ' the Finally still runs Cleanup.
                If Convert.ToInt32(command.ExecuteScalar()) > 0 Then
                    Return True
                End If
                ' The CREATE has no markers, so the two parameters from the count query are
                ' removed before it runs.
                command.Parameters.Clear()
                ' Builds the same four-column layout as the SQL Server table, with Code as an
                ' identity starting at 1.
                sSQL = "CREATE COLUMN TABLE """ & Replace(m_sDBName, """", """""") & """.""" & sTable & """ (""Code"" int generated by default as identity(start with 1 increment by 1) not null, ""U_Lang"" NVARCHAR(254) , ""U_WordID"" NVARCHAR(254), ""U_Word"" NVARCHAR(254))"
                command.CommandText = sSQL
                LogInfo("TransTable::CreateTable: SQL Query : " & sSQL)
                command.ExecuteNonQuery()
                ' Close connection.
                connection.Close()
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub TransTable::CreateTable: " & ex.Message & vbNewLine & "SQL Query : " & sSQL)
                Return False
            Finally
                Cleanup(reader, command, connection)
            End Try
        End If
        ' Reached only after a branch finished without an exception and without the early return.
        LogInfo("Syletor Interface: trans table Created successfully")
        Return True
    End Function

    Public Sub LoadData(ByVal bAllowCheckTrans As Boolean)
        If InStr(LanguageName, "Hebrew") = 0 Then 'Otherwise nevermind the language
            Exit Sub
        End If

#Region "List all the texts here"
        AddWord("אישור", "1")
        AddWord("ביטול", "2")
        AddWord("הוסף", "add")
        AddWord("אישור", "adddesc")
        AddWord("תאריך", "date")
        AddWord("מחיקה", "delete")
        AddWord("מחק טבלה", "deltab")
        AddWord("תיאור", "description")
        AddWord("מסמכים...", "docs_btn")
        AddWord("הקלד תיאור", "inputbox")
        AddWord("תיאור:", "desc_lbl")
        AddWord("מספר מסמך:", "num_lbl")
        AddWord("הקלד תיאור", "desc_ttl")
        AddWord("הקלד מספר מסמך", "num_ttl")
        AddWord("הערות:", "rems_lbl")
        AddWord("נתיב", "path")
        AddWord("הערות", "remarks")
        AddWord("סריקה...", "scan_btn")
        AddWord("מסמכים מצורפים", "ScanDocs")
        AddWord("סמדר", "Syletor")
        AddWord("שעה", "time")
        AddWord("סוג", "type")
        AddWord("משתמש", "username")
        AddWord("תצוגה", "view")
        AddWord("הוסף מסמך", "add_doc")
        AddWord("בטל", "cancel")
        AddWord("האם אתה בטוח שברצונך למחוק לצמיתות את המסמכים הבאים?", "del_doc")
        AddWord("רק שורות קישור", "rows")
        AddWord("גם קבצים", "rows_fls")
        AddWord("אשר", "ok")
        AddWord("עדכן", "update")
        AddWord("הגדרות סמדר", "smadset")
        AddWord("הוסף תיקיה", "folder")
        AddWord("הוסף קובץ", "addFile")
        AddWord("ברירת מחדל לנתיב קובץ XML", "def_path")
        AddWord("נתיב משתמש לקובץ XML", "us_path")
        AddWord("דוח תעודות חסרות", "docsrep")
        AddWord("דוח תעודות לפי לקוחות", "ClientRep")
        AddWord("עד תאריך", "dateTo")
        AddWord("מתאריך", "datefrom")
        AddWord("סוג מסמך", "doctype")
        AddWord("בצע", "perform")
        AddWord("מספר", "docnum")
        AddWord("שם", "Name")
        AddWord("הערה ליומן", "jrnlmemo")
        AddWord("הערות", "comments")
        AddWord("כתובת", "address")
        AddWord("מס קריאה", "callid")
        AddWord("נושא", "subject")
        AddWord("נפתחה בתאריך", "createdate")
        AddWord("הערות ליומן", "memo")
        AddWord("התחבר", "login")
        AddWord("החלף סיסמה", "ch_pass")
        AddWord("סיסמה", "password")
        AddWord("אשר עריכת שם הקובץ", "fname")
        AddWord("אשר קישור לתיקיה", "flink")
        AddWord("אשר מחיקת הקובץ", "fdelete")
        AddWord("נתיב לקובץ XML", "xmlpath")
        AddWord("טבלאות חדשות", "newtab")
        AddWord("נמצאו", "found")
        AddWord("מסמכים", "docs")
        AddWord("נסגר", "closed")
        AddWord("פתוח", "open")
        AddWord("הכל", "all")
        AddWord("שם המשפחה", "lname")
        AddWord("שם פרטי", "firstn")
        AddWord("טלפון נייד", "mobile")
        AddWord("אמת סיסמה חדשה", "new2_lbl")
        AddWord("סיסמה חדשה", "new1_lbl")
        AddWord("סיסמה ישנה", "old_lbl")
        AddWord("הגדרות סמדר", "conftab")
        AddWord("שם כרטיס", "cardname")
        AddWord("קוד כרטיס", "cardcode")
        AddWord("מס טלפון", "phone")
        AddWord("שם ספק", "suppname")
        AddWord("מספר עובד", "empid")
        AddWord("תחילת העסקה", "start")
        AddWord("תאור תפקיד", "jobtitle")
        AddWord("מחק טבלאות", "remtab")
        AddWord("העתק נספחים", "lnks_btn")
        AddWord("העתק נספחים מטיוטה", "drft_btn")
        AddWord("תיקיית מסמכים משותפת", "share")
        AddWord("מחק טבלאות", "remtab")
        AddWord("ממספר מסמך", "numFrom")
        AddWord("עד מספר מסמך", "numTo")
        AddWord("סטטוס מסמך", "docStat")
        AddWord("העתק לתיקייה משותפת", "toShare")
        AddWord("קובץ קיים בתיקיית היעד, אנא בחר הפעולה", "msgexf")
        AddWord("החלפת הקובץ", "repfile")
        AddWord("גרסה חדשה", "newver")
        AddWord("קובץ לא קיים", "misfile")
        AddWord("התיקייה המשותפת אינה קיימת", "misfold")
        AddWord(": העתקת קובץ לתיקייה משותפת נכשלה. שגיאה", "errcopy")
        AddWord("מסמכים הועתקו ", "msgcopy")
        AddWord("אופן האספקה", "shiptype")
        AddWord("שם", "custmrName")
        AddWord("הדפס", "print")
        AddWord("תיאור", "descrption")
        AddWord("תיאור", "descr")
        AddWord("תאריך אסמכתא", "docdate")
        AddWord("אופן האספקה", "trnspname")
        AddWord("תיאור", "description")
        AddWord("תאריך הפקדה", "deposdate")
        AddWord("מס הפקדה", "deposnum")
        AddWord("מס תנועה", "transid")
        AddWord("טלפון 1", "phone1")
        AddWord("מספר", "number")
        AddWord("תאריך אסמכתא", "refdate")
        AddWord("משתמש", "username")
        AddWord("תחילת העסקה", "startdate")
        AddWord("שם משפחה", "lastname")
        AddWord("שם פרטי", "firstname")
        AddWord("ממחסן", "filler")
        AddWord("הערות", "comments")
        AddWord("בטל סריקה", "stop_btn")
        AddWord("אשר תצוגת איתור", "checkex")
        AddWord("איש מכירות", "SlpName")
        AddWord("שם תעודה", "formname")
        AddWord("הצגת כפתורי סמדר", "btnshow")
        AddWord("הסתרת כפתורי סמדר במסכים לפי משתמש", "btnhide")
        AddWord("אשר בדיקת תרגום", "checktr")
        AddWord("ניתן כעת לסרוק את המסמך", "ycsd")
        AddWord("מודול סמדר נטען בהצלחה!", "smsl")
        AddWord("קיים קובץ נוסף הממתין לסריקה. האם להמשיך סריקה?", "wc")
        AddWord("קישור לסריקה נמחק", "lsd")
        AddWord("כן", "yes")
        AddWord("לא", "no")
        AddWord("קוד חשבון", "acctcode")
        AddWord("רצף", "sequence")
        AddWord("שם חשבון", "acctname")
        AddWord("תאריך", "duedate")
        AddWord("קוד פריט", "itemcode")
        AddWord("תיאור פריט", "itemname")
        AddWord("תאריך", "updatedate")
        AddWord("מספר", "clgCode")
        AddWord("פרטים", "notes")
        AddWord("בדיקת קבצים", "verify")
        AddWord("לקוח", "client")
        AddWord("שם לקוח", "clname")
        AddWord("מידע נוסף לקריאת שירות", "chadd")
        AddWord("כל הלקוחות", "allCln")
        AddWord("בדוק רצף בתיאור", "chkseq")
        AddWord("ממספר", "seqfrom")
        AddWord("עד מספר", "seqto")
        AddWord("מסמך", "doc")
        AddWord("כולל מסמכים חסרים", "misinc")
        AddWord("בחשבוניות בדיקת נספחים גם בתעודות המשלוח המתאימות", "reldel")
        AddWord("לבדוק קבלות רק מסוג אשראי", "visa")
        AddWord("דואר אלקטרוני", "email")
        AddWord("מחיקת כפילויות", "deldupl")
        AddWord("שם לקוח", "CstmrName")
        AddWord("מספר לקוח", "CstmrCode")
        AddWord("מספר חוזה", "ContractID")
        AddWord("הדפסת תעודות עם נספחים", "PrintDoc")
        AddWord("כולל נספחים של תעודות", "Include")
        AddWord("יצוא", "Export")
        AddWord("כמות חתימות", "signs")
        AddWord("דוח חתימות דיגיטליות", "SignsRep")
        AddWord("לפי ספק", "byvendor")
        AddWord("לפי מספר החתימות", "bysigns")
        AddWord("מס אצל ספק", "ncard")
        AddWord("סהכ", "total")
        AddWord("חתום", "sign")
        AddWord("בחר הכול", "Sel")
        AddWord("בטל בחירה", "Unsel")
        AddWord("קוד תנועה", "trcode")
        AddWord("אסמכתא 1", "ref1")
        AddWord("אסמכתא 2", "ref2")
        AddWord("פרטים", "rem")
        AddWord("מס הזדמנות", "OpprId")
        AddWord("תאריך פתיחה", "OpenDate")
        AddWord("הוספת תיאור לפני הסריקה", "desc")
        AddWord("אשר תיאור", "alldesc")
        AddWord("עדכן כרטיסים", "upid")
        AddWord("הגדרות DB", "db")
        AddWord("נתיב לחתימה דיגיטלית", "SigPath")
        AddWord("סידור אוטומטי", "Arrange")
        AddWord("סריקה אוטומטית", "ascan")
        AddWord("רק מסמכים שהופקו על ידי", "chUsr")
        AddWord("הצג רק מסמכים המתחילים במספר", "fltShow")
        AddWord("אל תציג מסמכים המתחילים במספר", "fltHide")
        AddWord("סינון לפי מספר מסמך", "Fltr")
        AddWord("להשתמש בשדה Number בטבלה OJDT", "usenum")
        AddWord("הצג PDF מאוחד", "Specpdf")
        AddWord("נתיב לתיקיה זמנית", "TmpFldr")
        AddWord("נתיב חסוי", "Hidden")
        AddWord("הצג רק מסמכים עם סיומת:", "ChExt")
        AddWord("נתיב לקובץ StoredProcedure", "lblSP")
        AddWord("נתיב לקובץ RollBack", "lblRB")
        AddWord("נתיב לקובץ StoredProcedureAll", "lblSPAll")
        AddWord("נתיב לקובץ RollBackAll", "lblRBAll")
        AddWord("ריכוז מסמכים ללקוח", "DocCol")
        AddWord("יצירת SP", "SP")
        AddWord("סגור", "Close")
        AddWord("יצירת DB", "CrDB")
        AddWord("הצג מסמכים מקושרים", "Show")
        AddWord("הסתר תפריט", "HidMenu")
        AddWord("הצג הודעת סריקה", "ShowSMsg")
        AddWord("בדיקת שאילתות", "TestQuery")
        AddWord("הצג מסמכים מקושרים", "ShowLnks")
        AddWord("הצג כפתור מסמכים מקושרים", "ShowCopy")
        AddWord("תפקיד", "Position")
        AddWord("אש קשר", "Person")
        AddWord("הכרח סגירת חיבורים באופן מיידי", "Kill")
        AddWord("סוג מסמך", "DocTable")
        AddWord("המסמך שבחרת משוייך למסמך אחר , האם את\ה בטוח\ה שמעוניין\נת למחוק אותו?", "del_doc2")
        AddWord("ערכת SP", "EditSP")
        AddWord("דוח תעודות לפי פרויקט", "ProjectRep")
        AddWord("מס לקוח בפרויקט", "PrjNum")
        AddWord("ממס תיק בפרויקט", "FromCase")
        AddWord("למס תיק בפרויקט", "ToCase")
        AddWord("מס פרויקט", "project")
        AddWord("תנועות יומן", "ChJDT")
        AddWord("זיכוי רכש", "ChRPC")
        AddWord("תעודת רכש", "ChPCH")
        AddWord("שיוך...", "send_btn")
        AddWord("נתיב לSendToERP", "SendPath")
        AddWord("Code", "code")
        AddWord("יבוא", "Import")
        AddWord(" האם ברצונך לחתום ", "msgsign1")
        AddWord(" מסמכים ", "msgsign2")
#End Region

    End Sub

    ' Deletes possible old table
    Public Function DeleteTable() As Boolean
        Dim sSQL As String = ""
        ' Uses the constructor's m_bSQL, unlike CreateTable, which takes the backend as an
        ' argument.
        If m_bSQL Then
            Dim connection As SqlClient.SqlConnection = Nothing
            Dim command As SqlClient.SqlCommand = Nothing
            Dim reader As SqlClient.SqlDataReader = Nothing
            Try
                connection = New SqlClient.SqlConnection(ConnectionString)
                connection.Open()

                sSQL = "DROP TABLE dbo.TransLang " ' drop the  table
                command = New SqlClient.SqlCommand(sSQL, connection)
                ' With CloseConnection, closing the reader also closes the connection, so no
                ' separate Close call follows.
                reader = command.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                reader.Close()
                ' clear sql connection pool
                SqlConnection.ClearPool(connection)
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub TransTable::DeleteTable: " & ex.Message & vbNewLine & "SQL Query : " & sSQL)
                ' A failed drop, for instance when the table does not exist, shows the error and
                ' returns False.
                Return False
            Finally
                Cleanup(reader, command, connection)
            End Try
        Else
            Dim connection As Odbc.OdbcConnection = Nothing
            Dim command As Odbc.OdbcCommand = Nothing
            Dim reader As Odbc.OdbcDataReader = Nothing
            Try
                connection = New Odbc.OdbcConnection(ConnectionString)
                connection.Open()

                ' Same identifier quoting as BuildLocalArray, so it drops the table CreateTable
                ' made in that schema.
                sSQL = "DROP TABLE """ & Replace(m_sDBName, """", """""") & """.""TRANSLANG"""
                command = New Odbc.OdbcCommand(sSQL, connection)
                reader = command.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                reader.Close()
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub TransTable::DeleteTable: " & ex.Message & vbNewLine & "SQL Query : " & sSQL)
                Return False
            Finally
                Cleanup(reader, command, connection)
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reverse lookup from a label in the current UI language to its key: first in the in-memory
    ''' list, where every label given so far is kept, then in the table.
    ''' </summary>
    Public Function GetWord(ByVal sWord As String) As String
        Dim B1Lang As String = LanguageName
        Dim strSQL As String = ""
        Dim str As String = ""
        ' Several IDs share one label, e.g. "description", "descr" and "descrption", so the key
        ' returned is whichever one the enumeration reaches first.
        For Each oPair As KeyValuePair(Of String, String) In dictionary
            If oPair.Value = sWord Then Return oPair.Key
        Next
        ' Open connection.
        If m_bSQL Then
            Dim connection As SqlClient.SqlConnection = Nothing
            Dim command As SqlClient.SqlCommand = Nothing
            Dim reader As SqlClient.SqlDataReader = Nothing

            Try
                connection = New SqlClient.SqlConnection(ConnectionString)
                connection.Open()

                ' Execute query.
                strSQL = "SELECT * FROM dbo.TransLang WHERE U_Lang LIKE N'" & B1Lang & "' AND U_Word LIKE @word"

                ' sWord is bound as a parameter, but because it sits on the right of LIKE, any %
                ' or _ in it still acts as a wildcard.
                command = New SqlClient.SqlCommand(strSQL, connection)
                ' A Nothing argument becomes an empty string so the parameter always has a value.
                command.Parameters.AddWithValue("@word", If(sWord, ""))
                reader = command.ExecuteReader()
                ' Read values.
                If reader.Read() Then
                    str = reader("U_WordID")
                    ' Close connection and reader.
                    connection.Close()
                    ' clear sql connection pool
                    SqlConnection.ClearPool(connection)
                    reader.Close()
                    Return str
                End If
                ' Close reader and connection.
                reader.Close()

                connection.Close()
                ' clear sql connection pool
                SqlConnection.ClearPool(connection)
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub TransTable::GetWord: " & ex.Message & vbNewLine & "SQL Query : " & strSQL)
                ' An error returns an empty string, while a plain miss falls through and returns
                ' sWord.
                Return ""
            Finally
                Cleanup(reader, command, connection)
            End Try
        Else
            Dim connection As Odbc.OdbcConnection = Nothing
            Dim command As Odbc.OdbcCommand = Nothing
            Dim reader As Odbc.OdbcDataReader = Nothing

            Try
                connection = New Odbc.OdbcConnection(ConnectionString)
                connection.Open()

                ' Execute query.
                strSQL = "SELECT * FROM """ & Replace(m_sDBName, """", """""") & """.""TRANSLANG"" WHERE ""TRANSLANG"".""U_Lang"" LIKE N'" & B1Lang & "' AND ""TRANSLANG"".""U_Word"" LIKE ?"

                command = New Odbc.OdbcCommand(strSQL, connection)
                ' The positional ? in the query takes this value; the name "@word" has no effect
                ' under ODBC.
                command.Parameters.AddWithValue("@word", If(sWord, ""))
                reader = command.ExecuteReader()
                ' Read values.
                If reader.Read() Then
                    str = reader("U_WordID")

                    ' Close connection and reader.
                    connection.Close()
                    reader.Close()
                    Return str
                End If
                ' Close reader and connection.
                reader.Close()
                connection.Close()
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                LogInfo("Error in sub TransTable::GetWord: " & ex.Message & vbNewLine & "SQL Query : " & strSQL)
                Return ""
            Finally
                Cleanup(reader, command, connection)
            End Try
        End If

        ' No match in memory or in the table, so the input comes back unchanged.
        Return sWord
    End Function

    ''' <summary>
    ''' Writes only to the dictionary; nothing here touches the database table.
    ''' </summary>
    Public Sub AddWord(ByVal sWord As String, ByVal sWordId As String, Optional ByVal sLang As String = "")

        Try
            ' Keys are compared without case and kept as first given, for GetWord. Adding a key
            ' that already exists throws and is swallowed, so the first text stored for a key is
            ' kept and later ones are dropped.
            dictionary.Add(sWordId, sWord)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Maps the text ID, in any case, to its label. Field initializers run before the constructor
    ''' body, so this is ready when LoadData runs.
    ''' </summary>
    Private dictionary As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Returns the label for an ID, or an empty string when the ID is missing; the
    ''' KeyNotFoundException is logged and swallowed.
    ''' </summary>
    Private Function SelectValue(ByVal sWordId As String) As String
        Try
            ' The dictionary comparer already ignores case, so LCase does not change which entry
            ' matches.
            Return dictionary.Item(LCase(sWordId))
        Catch ex As Exception
            LogInfo("Error in sub TransTable::SelectValue in " & sWordId & " : " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reads a label with a fallback: on a Hebrew client, Item("add", "Add") returns the Hebrew
    ''' label from LoadData; on another client the first call returns "Add" and stores it, so later
    ''' calls and GetWord("Add") find it in memory.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal UniqueID As String, ByVal DefVal As String) As String
        Get
            Try
                Dim text As String = SelectValue(LCase(UniqueID))
                ' An empty result means either the ID is missing or its stored label is empty;
                ' both cases take this branch.
                If text = "" Then 'Cannot find the word in function SelectValue so need to be defined now
                    ' AddWord stores DefVal under UniqueID when the key is new, so the Add on the
                    ' next line then meets an existing key and throws into the Catch below.
                    AddWord(DefVal, UniqueID, LanguageName)
                    dictionary.Add(LCase(UniqueID), DefVal) 'Add to local dictionary
                    Return DefVal
                End If

                ' Only labels that are present and non-empty get here.
                Return text
            Catch ex As Exception
                ' The caller gets DefVal on any failure, so the indexer never returns Nothing for
                ' a non-Nothing default.
                Return DefVal
            End Try

        End Get

    End Property

End Class
End Namespace
