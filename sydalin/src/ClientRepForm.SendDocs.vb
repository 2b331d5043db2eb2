Imports System.Globalization
Imports System.Data.SqlClient
Imports System.Data.Odbc



Namespace sydalin
Partial Friend Class ClientRepForm

#Region "Methods"
    ' call outlook to email the selected attachments
    Sub SendDocs(ByVal sAttachments As String)
        Dim olApp As Object
        Dim olMailItm As Object
        Dim olFolder As Object
        ' Each step records its name here first, so the status bar and log show which step failed.
        Dim sThisStage As String = ""
        Dim saFiles() As String
        Dim iLoop As Integer
        Try
            sThisStage = "Create Oulook.Application"
            olApp = CreateObject("Outlook.Application")

            sThisStage = "Get Outlook default folder"
            olFolder = olApp.GetNamespace("MAPI").GetDefaultFolder(4)

            sThisStage = "Create Email Item"
            olMailItm = olApp.CreateItem(0) 'MailItem 0
            'With the CreateItem(0) you can choose between the different Outlook items:
            'olMailItem = 0
            'olAppointmentItem = 1
            'olContactItem = 2

            sThisStage = "Fill Email Info"
            ' Recipients, subject and body start empty for the user to fill in the open mail
            ' window.
            With olMailItm
                .To = ""
                .Subject = ""
                .Body = ""
                .Recipients.ResolveAll()
            End With

            'Attachments
            saFiles = Split(sAttachments, "|")
            sThisStage = "Add Attachments to Email"
            For iLoop = 0 To saFiles.Length - 1
                ' we have a file
                If saFiles(iLoop) <> "" Then
                    sThisStage = "Add " & saFiles(iLoop) & " to Email"
                    olMailItm.Attachments.Add(saFiles(iLoop))
                End If
            Next

            sThisStage = "Display Email Item"
            ' Passing False keeps the window non-modal, so this method goes on and drops its
            ' references while the user is still editing the mail.
            olMailItm.Display(False)

            olMailItm = Nothing
            olFolder = Nothing
            olApp = Nothing

        Catch ex As Exception
            ' Errors are only shown and logged, not rethrown, so the caller cannot tell whether
            ' the mail window opened.
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message & " : " & sThisStage, SAPbouiCOM.BoMessageTime.bmt_Short)

            Call LogInfo("Error in sub ClientRepForm::SendDocs: " & sThisStage & " : " & ex.Message)
        End Try
    End Sub
    ' build query for back end client queries
    Private Function BuildAddQueryString(ByVal sTableName As String, ByVal sIsIct As String, ByVal sIsIns As String) As String
        ' 1. date field
        ' 2. from date
        ' 3. to date
        ' 4. use or not filter
        ' 5. linked field
        ' 6. use like with show or hide
        ' 7. value for show
        ' 8. value for hide
        ' 9. TableName
        Dim sWhere As String

        sWhere = ""
        If bSQL Then
            ' get the 'datefield' for this specific module
            ' default is docdate
            Dim sDateField As String = "sap.DocDate"
            If sTableName = "OSCL" Then
                sDateField = "sap.CreateDate"
            End If
            If sTableName = "OJDT" Then
                sDateField = "sap.RefDate"
            End If
            If sTableName = "OSCL" Then
                sDateField = "sap.CreateDate"
            End If
            If sTableName = "OCTR" Then
                sDateField = "sap.StartDate"
            End If
            If sTableName = "OCLG" Then
                sDateField = "sap.CntctDate"
            End If
            If sTableName = "OOPR" Then
                sDateField = "sap.OpenDate"
            End If

            ' if 'from date / to date is filled in, get these
            Dim dFrom As Date
            Dim dTo As Date
            Dim bFrom As Boolean
            Dim bTo As Boolean
            Dim oItem As SAPbouiCOM.Item
            Dim oEdit As SAPbouiCOM.EditText
            Dim oEditFrom As SAPbouiCOM.EditText
            Dim oEditTo As SAPbouiCOM.EditText
            oItem = oForm.Items.Item("Text1")
            oEditFrom = oItem.Specific
            If oItem.Enabled Then
                ' A value that fails to parse, or a disabled field, leaves that bound out of the
                ' filter.
                bFrom = Date.TryParseExact(oEditFrom.String, sDateFormat, CultureInfo.CurrentCulture, DateTimeStyles.None, dFrom)
            End If
            oItem = oForm.Items.Item("Text2")
            oEditTo = oItem.Specific
            If oItem.Enabled Then
                bTo = Date.TryParseExact(oEditTo.String, sDateFormat, CultureInfo.CurrentCulture, DateTimeStyles.None, dTo)
            End If

            ' check if use filter = checked
            Dim oCheckBox As SAPbouiCOM.CheckBox
            Dim bUseFilter As Boolean
            Dim bUseDates As Boolean
            ' Check1 controls the date condition and ChFltr controls the text pattern,
            ' independently of each other.
            oCheckBox = oForm.Items.Item("Check1").Specific
            bUseDates = oCheckBox.Checked
            If bUseDates Then
                ' we have dates to work with
                If bFrom And bTo Then
                    ' both from and to
                    sWhere &= " " & sDateField & " BETWEEN N'" & dFrom.ToString("yyyy-MM-dd") & "' AND N'" & dTo.ToString("yyyy-MM-dd") & "'"
                Else
                    If bFrom Then
                        ' only from
                        sWhere &= " " & sDateField & " >= N'" & dFrom.ToString("yyyy-MM-dd") & "'"
                    Else
                        If bTo Then
                            ' only to
                            sWhere &= " " & sDateField & " <= N'" & dTo.ToString("yyyy-MM-dd") & "'"
                        End If
                    End If
                End If
            End If
            ' get the link field for link through this module
            ' replace DocNum with module reference name
            ' posNr->ItemCode
            Dim sLinkField As String = "sap."
            ' "0" stands for no module, and the pattern is then matched against DocNum.
            If sTableName <> "0" Then
                sLinkField &= oConfig.TableNameToItemName(sTableName)
            Else
                sLinkField = "sap.DocNum"
            End If

            ' if use like has been selected
            oCheckBox = oForm.Items.Item("ChFltr").Specific
            bUseFilter = oCheckBox.Checked
            If bUseFilter Then
                ' prepend an AND if we already have a wHere part
                If sWhere <> "" Then
                    sWhere &= " AND "
                End If
                ' show this, or not show this??
                Dim oRadio As SAPbouiCOM.OptionBtn
                oRadio = oForm.Items.Item("ChHide").Specific
                If oRadio.Selected Then
                    oEdit = oForm.Items.Item("TxtHide").Specific
                    ' Doubled quotes keep the typed text inside the literal, and the trailing %
                    ' makes it a prefix match. For example, AB'C becomes N'AB''C%'. With an empty
                    ' box, N'%' matches every non-null value, so hiding removes every row that has
                    ' one.
                    sWhere &= sLinkField & " NOT LIKE N'" & Replace(oEdit.String, "'", "''") & "%'"
                Else
                    oEdit = oForm.Items.Item("TxtShow").Specific
                    sWhere &= sLinkField & " LIKE N'" & Replace(oEdit.String, "'", "''") & "%'"
                End If
            End If

            ' OINV filters on both IsIct and IsIns, while OPCH below filters only on IsIns. Both
            ' values are inserted as given, without quote doubling.
            If sTableName = "OINV" Then
                If sWhere = "" Then
                    sWhere = "sap.IsIct = N'" & sIsIct & "' And sap.IsIns = N'" & sIsIns & "'"
                Else
                    sWhere &= " And sap.IsIct = N'" & sIsIct & "' And sap.IsIns = N'" & sIsIns & "'"
                End If
            End If
            If sTableName = "OPCH" Then
                If sWhere = "" Then
                    sWhere = "sap.IsIns = N'" & sIsIns & "'"
                Else
                    sWhere &= " And sap.IsIns = N'" & sIsIns & "'"
                End If
            End If
        Else
            ' get the 'datefield' for this specific module
            ' default is docdate
            Dim sDateField As String = "DocDate"
            If sTableName = "OSCL" Then
                sDateField = "CreateDate"
            End If
            If sTableName = "OJDT" Then
                sDateField = "RefDate"
            End If
            If sTableName = "OSCL" Then
                sDateField = "CreateDate"
            End If
            If sTableName = "OCTR" Then
                sDateField = "StartDate"
            End If
            If sTableName = "OCLG" Then
                sDateField = "CntctDate"
            End If
            If sTableName = "OOPR" Then
                sDateField = "OpenDate"
            End If

            ' if 'from date / to date is filled in, get these
            Dim dFrom As Date
            Dim dTo As Date
            Dim bFrom As Boolean
            Dim bTo As Boolean
            Dim oItem As SAPbouiCOM.Item
            Dim oEdit As SAPbouiCOM.EditText
            Dim oEditFrom As SAPbouiCOM.EditText
            Dim oEditTo As SAPbouiCOM.EditText
            oItem = oForm.Items.Item("Text1")
            oEditFrom = oItem.Specific
            If oItem.Enabled Then
                bFrom = Date.TryParseExact(oEditFrom.String, sDateFormat, CultureInfo.CurrentCulture, DateTimeStyles.None, dFrom)
            End If
            oItem = oForm.Items.Item("Text2")
            oEditTo = oItem.Specific
            If oItem.Enabled Then
                bTo = Date.TryParseExact(oEditTo.String, sDateFormat, CultureInfo.CurrentCulture, DateTimeStyles.None, dTo)
            End If

            ' check if use filter = checked
            Dim oCheckBox As SAPbouiCOM.CheckBox
            Dim bUseFilter As Boolean
            Dim bUseDates As Boolean
            oCheckBox = oForm.Items.Item("Check1").Specific
            bUseDates = oCheckBox.Checked
            If bUseDates Then
                ' we have dates to work with
                If bFrom And bTo Then
                    ' both from and to
                    sWhere &= " """ & sDateField & """ BETWEEN N'" & dFrom.ToString("yyyy-MM-dd") & "' AND N'" & dTo.ToString("yyyy-MM-dd") & "'"
                Else
                    If bFrom Then
                        ' only from
                        sWhere &= " """ & sDateField & """ >= N'" & dFrom.ToString("yyyy-MM-dd") & "'"
                    Else
                        If bTo Then
                            ' only to
                            sWhere &= " """ & sDateField & """ <= N'" & dTo.ToString("yyyy-MM-dd") & "'"
                        End If
                    End If
                End If
            End If
            ' get the link field for link through this module
            ' replace DocNum with module reference name
            ' posNr->ItemCode
            Dim sLinkField As String = ""
            If sTableName <> "0" Then
                sLinkField &= oConfig.TableNameToItemName(sTableName)
            Else
                sLinkField = "DocNum"
            End If

            ' if use like has been selected
            oCheckBox = oForm.Items.Item("ChFltr").Specific
            bUseFilter = oCheckBox.Checked
            If bUseFilter Then
                ' prepend an AND if we already have a wHere part
                If sWhere <> "" Then
                    sWhere &= " AND "
                End If
                ' show this, or not show this??
                Dim oRadio As SAPbouiCOM.OptionBtn
                oRadio = oForm.Items.Item("ChHide").Specific
                If oRadio.Selected Then
                    oEdit = oForm.Items.Item("TxtHide").Specific
                    sWhere &= """" & sLinkField & """ NOT LIKE N'" & Replace(oEdit.String, "'", "''") & "%'"
                Else
                    oEdit = oForm.Items.Item("TxtShow").Specific
                    sWhere &= """" & sLinkField & """ LIKE N'" & Replace(oEdit.String, "'", "''") & "%'"
                End If
            End If
            If sTableName = "OINV" Then
                If sWhere = "" Then
                    ' These column names are quoted, like the date and link columns in this
                    ' branch.
                    sWhere = """isICT"" = N'" & sIsIct & "' And ""isIns"" = N'" & sIsIns & "'"
                Else
                    sWhere &= " And ""isICT"" = N'" & sIsIct & "' And ""isIns"" = N'" & sIsIns & "'"
                End If
            End If
            If sTableName = "OPCH" Then
                If sWhere = "" Then
                    sWhere = """isIns"" = N'" & sIsIns & "'"
                Else
                    sWhere &= " And ""isIns"" = N'" & sIsIns & "'"
                End If
            End If
        End If

        Return sWhere
    End Function
#End Region

End Class
End Namespace
