' Holds a fixed in-memory table of form definitions and answers lookups over it, next to constant
' button keys, file paths and XML templates. The constructor defines eleven string columns and
' adds one row per form. Each lookup runs DataTable.Select on one column (FormType, Name or
' TableName) and returns one column of the first matching row, or "" when no row matches. Several
' rows share a FormType, Name or TableName, so a lookup on a shared key answers from the first
' matching row. SetItemNameByTableName and the table returned by ConfigDataTable change that same
' table, and later lookups see those changes.
Namespace sydalin
Public Class SyletorInterfaceConfig


    ''' <summary>
    ''' Each button key is a fixed string returned on every call; nothing in this class reads the
    ''' keys.
    ''' </summary>
    Public ReadOnly Property ScanButtonKey() As String
        Get
            Return "scan_btn"
        End Get

    End Property
    Public ReadOnly Property StopScanButtonKey() As String
        Get
            Return "stop_btn"
        End Get

    End Property
    Public ReadOnly Property DraftButtonKey() As String
        Get
            Return "drft_btn"
        End Get

    End Property
    Public ReadOnly Property LinksButtonKey() As String
        Get
            Return "lnks_btn"
        End Get

    End Property
    Public ReadOnly Property DocsButtonKey() As String
        Get
            Return "docs_btn"
        End Get

    End Property
    Public ReadOnly Property SendButtonKey() As String
        Get
            Return "send_btn"
        End Get

    End Property
    Public ReadOnly Property XmlFileName() As String
        Get
            Return "c:\temp\syletor.xml" 'Customer Specific 
        End Get
    End Property
   
    Public ReadOnly Property XmlSendFileName() As String
        Get
            Return "c:\temp\send2erp.xml" 'Customer Specific 
        End Get
    End Property
    Public ReadOnly Property IniFileName() As String
        Get
            Return "c:\temp\syletor.ini" 'Customer Specific 
        End Get
    End Property

    ''' <summary>
    ''' Contains composite-format placeholders: {0} goes into the Barcode value attribute and {1}
    ''' into the Document name attribute, so formatting it needs two arguments. The lines are joined
    ''' with vbNewLine.
    ''' </summary>
    Public ReadOnly Property XMLText() As String
        Get
            Return "<xml version=""1.0"" encoding=""utf-8""> " & vbNewLine & _
             "    <root> " & vbNewLine & _
             "        <product name=""Syletor"" owner=""TORDALOR""> " & vbNewLine & _
             "            <application name=""Syletor-SAP""> " & vbNewLine & _
             "                <Document name=""{1}"" user=""Syletor"" company=""Northwind Imaging""> " & vbNewLine & _
             "                    <Barcodes count=""1""> " & vbNewLine & _
             "                        <Barcode value=""{0}"" page=""1""></Barcode>" & vbNewLine & _
             "                    </Barcodes> " & vbNewLine & _
             "                </Document> " & vbNewLine & _
             "            </application> " & vbNewLine & _
             "        </product> " & vbNewLine & _
             "    </root> " & vbNewLine & _
             "</xml> "
        End Get
    End Property
    ''' <summary>
    ''' Takes only {0}, which goes into a Barcode value attribute delimited by single quotes instead
    ''' of doubled double quotes, and leaves the Document name attribute empty.
    ''' </summary>
    Public ReadOnly Property XMLTextExt() As String
        Get
            Return "<xml version=""1.0"" encoding=""utf-8""> " & vbNewLine & _
                    "    <root> " & vbNewLine & _
                    "        <product name=""Syletor"" owner=""TORDALOR""> " & vbNewLine & _
                    "            <application name=""Syletor-SAP""> " & vbNewLine & _
                    "                <Document name="""" user=""Syletor"" company=""Northwind Imaging""> " & vbNewLine & _
                    "                    <Barcodes count=""1""> " & vbNewLine & _
                    "                        <Barcode value='{0}' page=""1""></Barcode>" & vbNewLine & _
                    "                    </Barcodes> " & vbNewLine & _
                    "                </Document> " & vbNewLine & _
                    "            </application> " & vbNewLine & _
                    "        </product> " & vbNewLine & _
                    "    </root> " & vbNewLine & _
                    "</xml> "
        End Get
    End Property

    ''' <summary>
    ''' Returns the DataTable instance that every lookup queries, not a copy, so edits made through
    ''' it change the results of all later lookups.
    ''' </summary>
    Public ReadOnly Property ConfigDataTable() As DataTable
        Get
            Return oSAPFormDataTable
        End Get
    End Property
    ''' <summary>
    ''' Returns True when at least one row has the given FormType. Example: "385" matches two rows
    ''' and gives True; "" also gives True, because the draft row (TableName ODRF) has an empty
    ''' FormType.
    ''' </summary>
    Public Function IsFormSyletor(ByVal sType As String) As Boolean
        ' The argument is placed between single quotes in the filter expression, and Select raises
        ' an exception for an expression it cannot parse.
        Dim oRow() As DataRow = oSAPFormDataTable.Select("FormType ='" & sType & "'")
        If oRow.Length = 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only the first row with that TableName is updated. For "OINV" this is the FormType 133 row,
    ''' while the 60090 and 60091 rows keep DocNum and 8. An unknown table name changes nothing.
    ''' Later TableNameToItemName and TableNameToTextBoxId calls return the new values.
    ''' </summary>
    Public Sub SetItemNameByTableName(ByVal sTableName As String, ByVal sItemNewName As String, ByVal sItemNewId As String)
        Dim aRows() As DataRow = oSAPFormDataTable.Select("TableName ='" & sTableName & "'")
        If aRows.Length > 0 Then
            aRows(0).Item("ItemName") = sItemNewName
            aRows(0).Item("IdItem") = sItemNewId
        End If
    End Sub
    ''' <summary>
    ''' As the default indexed property, it lets an instance be indexed directly by table name.
    ''' Example: "A1GEN_PROJ_SITE" is on three rows and yields the Name of the first, the row with
    ''' FormType 0_ProjectForm.
    ''' </summary>
    Default Public ReadOnly Property TableNameToName(ByVal TableName As String) As String
        Get
            Dim aRows() As DataRow = oSAPFormDataTable.Select("TableName ='" & TableName & "'")
            If aRows.Length = 0 Then
                Return ""
            End If
            Return aRows(0).Item("Name")
        End Get

    End Property
    ''' <summary>
    ''' Returns ItemName of the first matching row. For "OSCL" this is callID, and for "OINV" it is
    ''' whatever SetItemNameByTableName last wrote, or DocNum if it was never called.
    ''' </summary>
    Public ReadOnly Property TableNameToItemName(ByVal TableName As String) As String
        Get
            Dim aRows() As DataRow = oSAPFormDataTable.Select("TableName ='" & TableName & "'")
            If aRows.Length = 0 Then
                Return ""
            End If
            Return aRows(0).Item("ItemName")
        End Get

    End Property
    ''' <summary>
    ''' For "385" the first match is the B row, so the result is OBNK and never OACT.
    ''' </summary>
    Public ReadOnly Property FormTypeToTableName(ByVal FormType As String) As String
        Get

            Dim aRows() As DataRow = oSAPFormDataTable.Select("FormType ='" & FormType & "'")
            If aRows.Length = 0 Then
                Return ""
            End If
            Return aRows(0).Item("TableName")
        End Get

    End Property
    ''' <summary>
    ''' Returns the Name column of the first row with this FormType, or "" if none matches.
    ''' </summary>
    Public ReadOnly Property FormTypeToName(ByVal FormType As String) As String
        Get

            Dim aRows() As DataRow = oSAPFormDataTable.Select("FormType ='" & FormType & "'")
            If aRows.Length = 0 Then
                Return ""
            End If
            Return aRows(0).Item("Name")
        End Get

    End Property
    ''' <summary>
    ''' Name values repeat: "חוזה" is on three rows, so this returns A1SALE_ContractForm and can
    ''' never return the A1RENT or A1CONS contract forms.
    ''' </summary>
    Public ReadOnly Property FormNameToType(ByVal FormName As String) As String
        Get

            Dim aRows() As DataRow = oSAPFormDataTable.Select("Name ='" & FormName & "'")
            If aRows.Length = 0 Then

                Return ""
            End If
            Return aRows(0).Item("FormType")
        End Get

    End Property
    ''' <summary>
    ''' Name values repeat, so "מבנה" yields A1SALE_BUILDING and never A1RENT_BUILDING.
    ''' </summary>
    Public ReadOnly Property FormNameToTableName(ByVal FormName As String) As String
        Get
            Dim aRows() As DataRow = oSAPFormDataTable.Select("Name ='" & FormName & "'")
            If aRows.Length = 0 Then
                Return ""
            End If
            Return aRows(0).Item("TableName")
        End Get
    End Property

    ''' <summary>
    ''' Filters on the Name column, with the same expression that FormNameToTableName and the other
    ''' DocTypeTo lookups use.
    ''' </summary>
    Public ReadOnly Property DocTypeToTableName(ByVal DocType As String) As String
        Get
            Dim aRows() As DataRow = oSAPFormDataTable.Select("Name ='" & DocType & "'")
            If aRows.Length = 0 Then
                Return ""
            End If
            Return aRows(0).Item("TableName")
        End Get
    End Property
    ''' <summary>
    ''' Reads IdItem, the column that SetItemNameByTableName rewrites on the first row for a table
    ''' name.
    ''' </summary>
    Public ReadOnly Property TableNameToTextBoxId(ByVal sTableName As String) As String
        Get
            Dim aRows() As DataRow = oSAPFormDataTable.Select("TableName ='" & sTableName & "'")
            If aRows.Length = 0 Then
                Return ""
            End If
            Return aRows(0).Item("IdItem")
        End Get
    End Property
     ''' <summary>
     ''' Matches on FormType, so it sees a SetItemNameByTableName change only when this form's row
     ''' is the first row for its table name. Example: 60090 still returns 8 after an OINV update.
     ''' </summary>
     Public ReadOnly Property FormTypeToTextBoxId(ByVal sType As String) As String
        Get
            Dim aRows() As DataRow = oSAPFormDataTable.Select("FormType ='" & sType & "'")
            If aRows.Length = 0 Then
                Return ""
            End If
            Return aRows(0).Item("IdItem")
        End Get
    End Property
    ''' <summary>
    ''' Example: FormType 60090 returns "54", while the other two OINV rows (133 and 60091) return
    ''' "4".
    ''' </summary>
    Public ReadOnly Property FormTypeToActiveItm(ByVal sType As String) As String
        Get
            Dim aRows() As DataRow = oSAPFormDataTable.Select("FormType ='" & sType & "'")
            If aRows.Length = 0 Then
                Return ""
            End If
            Return aRows(0).Item("ActiveID")
        End Get
    End Property
    Public ReadOnly Property DocTypeToTextBoxId(ByVal DocType As String) As String
        Get
            Dim aRows() As DataRow = oSAPFormDataTable.Select("Name ='" & DocType & "'")
            If aRows.Length = 0 Then
                Return ""
            End If
            Return aRows(0).Item("IdItem")
        End Get
    End Property
    ''' <summary>
    ''' Returns ButItem of the first row with this Name; most rows store "1".
    ''' </summary>
    Public ReadOnly Property DocTypeToButtonId(ByVal DocType As String) As String
        Get
            Dim aRows() As DataRow = oSAPFormDataTable.Select("Name ='" & DocType & "'")
            If aRows.Length = 0 Then
                Return ""
            End If
            Return aRows(0).Item("ButItem")
        End Get
    End Property
    ''' <summary>
    ''' A row may store an empty MenuName (the OPQT row does), and that result looks the same to a
    ''' caller as no match.
    ''' </summary>
    Public ReadOnly Property DocTypeToMenu(ByVal DocType As String) As String
        Get
            Dim aRows() As DataRow = oSAPFormDataTable.Select("Name ='" & DocType & "'")
            If aRows.Length = 0 Then
                Return ""
            End If
            Return aRows(0).Item("MenuName")
        End Get
    End Property
    ''' <summary>
    ''' OACT is on two rows, and the first is the V row, so "OACT" gives "11009" and not the
    ''' MenuName of the AT row.
    ''' </summary>
    Public ReadOnly Property TableNameToMenu(ByVal sTableName As String) As String
        Get
            Dim aRows() As DataRow = oSAPFormDataTable.Select("TableName ='" & sTableName & "'")
            If aRows.Length = 0 Then
                Return ""
            End If
            Return aRows(0).Item("MenuName")
        End Get
    End Property
    ''' <summary>
    ''' Returns the same ButItem column as DocTypeToButtonId, but matches on FormType instead of
    ''' Name.
    ''' </summary>
    Public ReadOnly Property FormToButtonID(ByVal FormTypeEx As String) As String
        Get
            Dim aRows() As DataRow = oSAPFormDataTable.Select("FormType ='" & FormTypeEx & "'")
            If aRows.Length = 0 Then
                Return ""
            End If
            Return aRows(0).Item("ButItem")
        End Get
    End Property
    ''' <summary>
    ''' Stays Nothing until the setter is called; no lookup in this class reads it.
    ''' </summary>
    Private sCompanyCode As String
    Public Property CompanyCode() As String
        Get
            Return sCompanyCode
        End Get
        Set(ByVal value As String)
            sCompanyCode = value
        End Set
    End Property
    ''' <summary>
    ''' Picks between the two FormType 385 rows by position: index 0 is the B row (OBNK, CardCode)
    ''' and index 1 is the V row (OACT, FormatCode), in the order the constructor adds them. Passing
    ''' True returns the V row. Unlike the string lookups, an empty result gives Nothing.
    ''' </summary>
    Public ReadOnly Property Form2DanaBank(ByVal bAccountCode As Boolean) As DataRow
        Get

            Dim aRows() As DataRow = oSAPFormDataTable.Select("FormType='385'")
            If aRows.Length = 0 Then
                Return Nothing
            End If
            If bAccountCode = True Then
                Return aRows(1)
            End If
            Return aRows(0)
        End Get

    End Property
    ''' <summary>
    ''' The field initializer creates the table before the constructor body runs, so New can add
    ''' columns to it straight away.
    ''' </summary>
    Private oSAPFormDataTable As New System.Data.DataTable
    ''' <summary>
    ''' Columns are added in a fixed order, and each Rows.Add call gives its values by position in
    ''' that same order. Adding or moving a column means shifting the values of every row. The order
    ''' of the rows also matters, because every lookup takes the first match.
    ''' </summary>
    Public Sub New()
        oSAPFormDataTable.Columns.Add("PrefixLetter", GetType(String))
        oSAPFormDataTable.Columns.Add("Name", GetType(String))
        oSAPFormDataTable.Columns.Add("FormType", GetType(String))
        oSAPFormDataTable.Columns.Add("RelateTo", GetType(String))
        oSAPFormDataTable.Columns.Add("IdItem", GetType(String))
        oSAPFormDataTable.Columns.Add("ButItem", GetType(String))
        oSAPFormDataTable.Columns.Add("TableName", GetType(String))
        oSAPFormDataTable.Columns.Add("ItemName", GetType(String))
        oSAPFormDataTable.Columns.Add("MenuName", GetType(String))
        oSAPFormDataTable.Columns.Add("ActiveID", GetType(String))
        oSAPFormDataTable.Columns.Add("DocEntry", GetType(String))
        Dim oRows As System.Data.DataRowCollection
        oRows = oSAPFormDataTable.Rows
        ' Value order in each row: PrefixLetter, Name, FormType, RelateTo, IdItem, ButItem,
        ' TableName, ItemName, MenuName, ActiveID, DocEntry.
        oRows.Add("D", "תעודות משלוח", "140", "10000330", "8", "1", "ODLN", "DocNum", "2051", "4", "DocEntry")
        oRows.Add("O", "הזמנות", "139", "10000330", "8", "1", "ORDR", "DocNum", "2050", "4", "DocEntry")
        ' The three OINV rows differ in Name, FormType, MenuName and ActiveID; lookups by
        ' TableName only ever reach this first one.
        oRows.Add("I", "חשבוניות מס", "133", "10000330", "8", "1", "OINV", "DocNum", "2053", "4", "DocEntry")
        oRows.Add("I", "חשבוניות מס קבלה", "60090", "10000330", "8", "1", "OINV", "DocNum", "2054", "54", "DocEntry")
        oRows.Add("I", "חשבוניות שריון", "60091", "10000330", "8", "1", "OINV", "DocNum", "2056", "4", "DocEntry")
        oRows.Add("J", "חשבוניות מס זיכוי", "179", "10000330", "8", "1", "ORIN", "DocNum", "2055", "4", "DocEntry")
        oRows.Add("H", "החזרות", "180", "10000330", "8", "1", "ORDN", "DocNum", "2052", "4", "DocEntry")
        oRows.Add("L", "הצעות מחיר", "149", "10000329", "8", "1", "OQUT", "DocNum", "2049", "4", "DocEntry")
        oRows.Add("M", "תעודת משלוח רכש", "143", "10000330", "8", "1", "OPDN", "DocNum", "2306", "4", "DocEntry")
        oRows.Add("N", "זיכוי רכש", "181", "10000330", "8", "1", "ORPC", "DocNum", "2309", "4", "DocEntry")
        oRows.Add("R", "הזמנת רכש", "142", "10000330", "8", "1", "OPOR", "DocNum", "2305", "4", "DocEntry")
        ' Like several later rows, this row has an empty DocEntry column, and its ItemName is
        ' callID rather than DocNum.
        oRows.Add("T", "קריאת שירות", "60110", "96", "12", "9", "OSCL", "callID", "3587", "14", "")
        oRows.Add("Q", "תעודת רכש", "141", "10000330", "8", "1", "OPCH", "DocNum", "2308", "4", "DocEntry")
        oRows.Add("Q", "חשבונית שריון רכש", "60092", "10000330", "8", "1", "OPCH", "DocNum", "2314", "4", "DocEntry")
        oRows.Add("U", "החזרת רכש", "182", "10000330", "8", "1", "ORPD", "DocNum", "2307", "4", "DocEntry")
        oRows.Add("E", "הפקדות", "606", "89", "3", "1", "ODPS", "DeposNum", "14593", "105", "")
        oRows.Add("K", "קבלות", "170", "10001005", "3", "1", "ORCT", "DocNum", "2817", "5", "DocEntry")
        oRows.Add("C", "כרטיס לקוחות\ספקים", "134", "271", "5", "1", "OCRD", "CardCode", "2561", "5", "DocEntry")
        oRows.Add("F", "תנועות יומן", "392", "37", "141", "1", "OJDT", "Number", "1540", "6", "TransID")
        oRows.Add("X", "תיק יבוא", "992", "10000104", "5", "1", "OIPF", "DocNum", "2310", "3", "DocEntry")
        oRows.Add("P", "ניהול עובדים", "60100", "", "33", "2", "OHEM", "empID", "3590", "38", "")
        ' This row and the V row below both use FormType 385; FormType lookups always return this
        ' one.
        oRows.Add("B", "דפי בנק", "385", "16", "4", "1", "OBNK", "CardCode", "11009", "18", "")
        oRows.Add("W", "העברה בין מחסנים", "940", "1250000074", "11", "1", "OWTR", "DocNum", "3080", "18", "DocEntry")
        oRows.Add("G", "כרטיס פריט", "150", "", "5", "1", "OITM", "DocEntry", "3073", "5", "")
        oRows.Add("Z", "פעילות", "651", "", "5", "1", "OCLG", "ClgCode", "2563", "67", "")
        oRows.Add("S", "הזמנת ייצור", "65211", "", "18", "1", "OWOR", "DocNum", "4369", "6", "DocEntry")
        ' Shares FormType 385 and MenuName with the B row, so only Form2DanaBank(True), Name
        ' lookups and OACT TableName lookups reach it; the AT row further down is also OACT but is
        ' shadowed by this one.
        oRows.Add("V", "דפי בנק לפי קוד חשבון", "385", "16", "17", "1", "OACT", "FormatCode", "11009", "18", "DocEntry")
        oRows.Add("Y", "חוזה שירות", "60126", "", "10", "52", "OCTR", "ContractID", "3585", "2", "")
        oRows.Add("AB", "הזדמנות מכירה", "320", "78", "74", "1", "OOPR", "OpprId", "0", "9", "")
        oRows.Add("AC", "הצעת מחיר לקניה", "540000988", "10000330", "8", "1", "OPQT", "DocNum", "", "4", "")
        oRows.Add("AP", "תשלומים לספקים", "426", "10001005", "3", "1", "OVPM", "DocNum", "2818", "5", "DocEntry")
        oRows.Add("AN", "כניסה למלאי", "721", "2310000079", "7", "1", "OIGN", "DocNum", "3078", "3", "DocEntry")
        oRows.Add("AE", "יציאה מהמלאי", "720", "2310000079", "7", "1", "OIGE", "DocNum", "3079", "3", "DocEntry")
        oRows.Add("AT", "לוח חשבונות", "804", "43", "13", "1", "OACT", "AcctCode", "3079", "3", "")
        oRows.Add("AD", "רשימת איסוף", "85", "56", "6", "3", "OPKL", "AbsEntry", "16642", "6", "")
        oRows.Add("AF", "פקודת יומן", "393", "37", "139", "1", "OBTD", "BatchNum", "1541", "11", "")
        oRows.Add("AF", "פקודות יומן", "229", "4", "11", "", "OBTD", "BatchNum", "1541", "11", "")
        oRows.Add("AG", "הסכם מסגרת למכירות", "1250000100", "", "1250000004", "1250000001", "OOAT", "Number", "2705", "1250000004", "")
        oRows.Add("AH", "חשבון עסקה", "65309", "10000330", "8", "1", "ODPO", "DocNum", "", "4", "DocEntry")
        oRows.Add("AL", "בקשת רכש", "1470000200", "10000330", "8", "1", "OPRQ", "DocNum", "39724", "4", "DocEntry")
        oRows.Add("AM", "תנועת מלאי", "1474000006", "1470000018", "1470000011", "147000001", "OIQR", "DocNum", "3083", "1470000013", "DocEntry")
        oRows.Add("AV", "בקשת החזרה", "234234567", "10000330", "8", "1", "ORRR", "DocNum", "2218", "54", "DocEntry")
        oRows.Add("AI", "בקשת החזרת רכש", "234234568", "10000330", "8", "1", "OPRR", "DocNum", "2474", "4", "DocEntry")
        oRows.Add("AO", "בקשת העברה בין מחסנים", "1250000940", "1250000073", "11", "1", "OWTQ", "DocNum", "3088", "11", "DocEntry")
        ' The draft row has an empty FormType; Form2Data reaches it through TableName ODRF when
        ' bDraft is True.
        oRows.Add("AR", "טיוטה", "", "10000330", "8", "1", "ODRF", "DocEntry", "2050", "4", "DocEntry")
        oRows.Add("AS", "מחירים מיוחדים לכרטיסים", "668", "48", "5", "1", "OSPP", "CardCode", "5937", "5", "CardCode")
        oRows.Add("AU", "כרטיס ציוד", "60150", "", "44", "3", "OINS", "internalSN", "3591", "43", "internalSN")
        ' From here on, FormType holds form name strings and IdItem is RecKey. The prefix AAB and
        ' the table A1GEN_PROJ_SITE appear again in later rows, so TableName lookups for
        ' A1GEN_PROJ_SITE return this row.
        oRows.Add("AAB", "פרויקט", "0_ProjectForm", "bNewBuild", "RecKey", "1", "A1GEN_PROJ_SITE", "Code", "A1SALE_PROJECT_M", "tCode", "")
        oRows.Add("AAC", "מבנה", "A1SALE_BuildingForm", "", "RecKey", "1", "A1SALE_BUILDING", "Code", "A1SALE_BUILDING_M", "tCode", "")
        oRows.Add("AAD", "קומה", "A1SALE_FloorForm", "", "RecKey", "1", "A1SALE_FLOOR", "Code", "A1SALE_FLOOR_M", "tCode", "")
        oRows.Add("AAE", "נכס", "A1SALE_AssetForm", "bAstPrc", "RecKey", "1", "A1SALE_ASSET", "Code", "A1SALE_ASSET_M", "tCode", "")
        oRows.Add("AAF", "מחירון נכס", "A1SALE_PriceListForm", "", "RecKey", "1", "A1SALE_PRICE_LIST", "Code", "A1SALE_PRICE_LIST_M", "tCode", "")
        oRows.Add("AAG", "חוזה", "A1SALE_ContractForm", "bBonuses", "RecKey", "1", "A1SALE_CONTRACT", "Code", "A1SALE_CONTRACT_M", "tCntrctNmb", "")
        oRows.Add("AAH", "תוספת", "A1SALE_AdditionForm", "bCredit", "RecKey", "1", "A1SALE_ADD_TO_CON", "Code", "A1SALE_ADDITION_M", "tSite", "")
        oRows.Add("AAI", "מפרט", "A1SALE_Specification", "bPrint", "RecKey", "1", "A1SALE_SPECIFICTON", "Code", "A1SALE_SPECIFICATION_M", "tIntnlCd", "")
        ' Reused prefix and table name: this row is reached by its FormType or its Name, never
        ' through a TableName lookup.
        oRows.Add("AAB", "אתר", "A1RENT_SiteForm", "bLegalInfo", "RecKey", "1", "A1GEN_PROJ_SITE", "Code", "A1RENT_PROJECT_M", "tCode", "")
        oRows.Add("AAJ", "מבנה", "A1RENT_BuildingForm", "bLegalInfo", "RecKey", "1", "A1RENT_BUILDING", "Code", "A1RENT_BUILDING_M", "tCode", "")
        oRows.Add("AAK", "קומה", "A1RENT_FloorForm", "bLegalInfo", "RecKey", "1", "A1RENT_FLOOR", "Code", "A1RENT_FLOOR_M", "tSiteCode", "")
        oRows.Add("AAL", "נכס", "A1RENT_AssetForm", "bLegalInfo", "RecKey", "1", "A1RENT_ASSET", "Code", "A1RENT_ASSET_M", "tRemark", "")
        oRows.Add("AAM", "חוזה", "A1RENT_ContractForm", "bBills", "RecKey", "1", "A1RENT_CONTRACT", "Code", "A1RENT_CONTRACT_M", "tSiteCode", "")
        oRows.Add("AAN", "פרויקט", "A1CONS_ProjectForm", "bCpyLibrry", "RecKey", "1", "A1GEN_PROJ_SITE", "Code", "A1CONS_PROJECT_M", "tCode", "")
        oRows.Add("AAO", "תת פרויקט", "A1CONS_Subprojects", "bDistAmnt", "RecKey", "1", "A1CONS_SUBPROJECTS", "Code", "A1CONS_SUBPROJECT_M", "tCode", "")
        oRows.Add("AAP", "חוזה", "A1CONS_ContractForm", "bDscLnkgUp", "RecKey", "1", "A1CONS_CONTRACTS", "Code", "A1CONS_CONTRACT_M", "tCode", "")
        oRows.Add("AAR", "חשבון חוזה", "A1CONS_ContractBill", "bDvdBOQLct", "RecKey", "1", "A1CONS_CNTRC_BILLS", "Code", "A1CONS_BILL_M", "tCode", "")

    End Sub
    ''' <summary>
    ''' With bDraft True, the FormTypeEx argument is ignored and the ODRF row is returned. Otherwise
    ''' the first row with that FormType is returned. Unlike the other lookups, an expression that
    ''' Select cannot parse is caught: the message goes to Globals.LogInfo and Nothing is returned,
    ''' the same result as when no row matches.
    ''' </summary>
    Public ReadOnly Property Form2Data(ByVal FormTypeEx As String, Optional ByVal bDraft As Boolean = False) As DataRow
        Get
            Dim aRows() As DataRow
            Dim sFindString As String
            If bDraft = True Then
                sFindString = "TableName = 'ODRF'"
            Else
                sFindString = "FormType='" & FormTypeEx & "'"
            End If
            Try
                aRows = oSAPFormDataTable.Select(sFindString)
                If aRows.Length = 0 Then
                    Return Nothing
                End If
                Return aRows(0)
            Catch ex As Exception
                Globals.LogInfo("oConfig.Form2Data oSapFormDataTable.Select returned the error : " & ex.Message)
                Return Nothing
            End Try

        End Get


    End Property
    ''' <summary>
    ''' "C" and "S" both map to the same Name, so both return that row's PrefixLetter, "C". Any
    ''' other card type returns "" before the table is queried, while a missing row returns Nothing.
    ''' </summary>
    Public ReadOnly Property PrefixLetterByCardType(ByVal sCardType As String) As String
        Get
            Dim sFormType As String = ""
            Dim aRows() As DataRow = Nothing
            Select Case sCardType
                Case "C"
                    sFormType = "כרטיס לקוחות\ספקים"
                Case "S"
                    sFormType = "כרטיס לקוחות\ספקים"
                Case Else
                    Return ""
            End Select
            aRows = oSAPFormDataTable.Select("Name='" & sFormType & "'")
            If aRows.Length = 0 Then
                Return Nothing
            End If
            Return aRows(0).Item("PrefixLetter")
        End Get
    End Property
End Class
End Namespace
