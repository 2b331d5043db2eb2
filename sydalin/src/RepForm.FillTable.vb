Imports System.Data.SqlClient
Imports sydalin.Globals

Namespace sydalin
Partial Friend Class RepForm

#Region "Properties"


#End Region

#Region "Methods"

    Private Function BuildHanaUnionSelect(ByVal sTableName As String, ByVal asFieldsName() As String, ByVal sAddStr As String, ByVal sInvoiceType As String, ByVal sUserID As String, Optional ByVal sDocStatus As String = "0") As String
        Dim sRet As String
        Dim sBase, sFieldName, sTmp, sDBName As String
        Dim cp_InvoiceAnd, cp_ReceiptOr As SAPbouiCOM.CheckBox

        Try
            sBase = "BaseEntry"
            If oConfigTable.BaseEntry() <> "Y" Then
                sBase = "BaseRef"
            End If
            If m_sSortBy = "" Then
                m_sSortBy = asFieldsName(0)
            End If
            sTmp = "SELECT DISTINCT "
            If sTableName = "OSCL" Or sTableName = "OCLG" Then
                sTmp = "SELECT "
            End If

            sFieldName = asFieldsName(0)
            If sTableName = "OCRD" Or sTableName = "OITM" Or sTableName = "OPKL" Or sTableName = "OBTD" Then
                sTmp = sTmp & """" & sFieldName & """" & " """ & oLng("DocNum", "DocNum") & ""","
            Else
                sTmp = sTmp & """" & sFieldName & """" & " """ & oLng(sFieldName, sFieldName) & ""","
            End If

            sFieldName = asFieldsName(1)
            If sTableName = "OPKL" Then
                sTmp = sTmp & "CAST(" & sTableName & "." & sFieldName & " AS NVARCHAR(MAX)) As [" & oLng("Comments", "Comments") & "],"
            Else
                sTmp = sTmp & """" & sFieldName & """" & " """ & oLng("Comments", "Comments") & ""","
            End If

            sFieldName = asFieldsName(2)
            sTmp = sTmp & """" & sFieldName & """" & "  """ & oLng("DocDate", "DocDate") & ""","
            If sTableName = "OINV" Or sTableName = "OPCH" Then
                sTmp = sTmp & " " & "N'" & Replace(sInvoiceType, "'", "''") & "'" & """סוג תעודה"""
            Else
                sTmp = sTmp & " " & "N'" & oConfig(sTableName) & "'" & """סוג תעודה"""
            End If

            cp_InvoiceAnd = oForm.Items.Item("check3").Specific
            cp_ReceiptOr = oForm.Items.Item("check4").Specific
            sDBName = oAppSBO.Company.DatabaseName.ToUpper()
            If sTableName = "OCRD" Or sTableName = "OITM" Or sTableName = "OBNK" Or sTableName = "OACT" Then
                sTmp = sTmp & " FROM " & sDBName & "." & sTableName
                sTmp = sTmp & " WHERE (NOT EXISTS(SELECT * FROM " & m_sSyletorDB & "." & m_sTableName _
                & " WHERE (DocNumber  LIKE """ & sTableName & """.""" _
                & asFieldsName(0) & """ ) AND (DocTable=N'" & sTableName & "'))) "
            ElseIf sTableName = "ORCT" And cp_ReceiptOr.Checked = True Then
                sTmp = sTmp & " FROM " & sDBName & "." & sTableName
                sTmp = sTmp & " WHERE (NOT EXISTS(SELECT * FROM " & m_sSyletorDB & "." & m_sTableName _
                & " WHERE (DocNumber  LIKE """ & sTableName & """.""" _
                & asFieldsName(0) & """ ) AND (DocTable=N'" & sTableName & "'))) AND (EXISTS(SELECT * FROM RCT3 WHERE RCT3.DocNum = ORCT.DocNum))"
            ElseIf sTableName = "OINV" And cp_InvoiceAnd.Checked = True Then
                sTmp = sTmp & " FROM INV1 INNER JOIN " & _
                        " OINV ON INV1.DocEntry = OINV.DocEntry CROSS JOIN " & _
                        m_sSyletorDB & "." & m_sTableName & " WHERE " & _
                        "(NOT EXISTS  (SELECT  *  FROM " & m_sSyletorDB & "." & m_sTableName & _
                        " WHERE  (DocNumber LIKE OINV.DocNum) AND (DocTable = N'OINV'))) AND " & _
                        "(NOT EXISTS (SELECT  *  FROM " & m_sSyletorDB & "." & m_sTableName & _
                        " WHERE  (DocNumber LIKE INV1" & sBase & ") AND (DocTable = N'ODLN'))) "

            Else
                sTmp = sTmp & " FROM " & sDBName & "." & sTableName
                sTmp = sTmp & " WHERE (NOT EXISTS(SELECT * FROM " & m_sSyletorDB & "." & m_sTableName _
                & " WHERE (DocNumber  LIKE """ & sTableName & """.""" _
                & asFieldsName(0) & """ ) AND (DocTable=N'" & sTableName & "'))) "
            End If
            If sUserID <> "0" And sUserID <> "" Then
                sTmp = sTmp & " AND ""UserSign"" = " & Val(sUserID)
            End If
            If sDocStatus <> "0" Then
                If sTableName = "OSCL" Then
                    sTmp = sTmp & " AND status like N'" & Replace(sDocStatus, "'", "''") & "'"
                ElseIf sTableName = "OCLG" Then
                    If sDocStatus = "C" Then
                        sTmp = sTmp & " AND Closed like N'Y'"
                    Else
                        sTmp = sTmp & " AND Closed like N'N'"
                    End If
                Else
                    sTmp = sTmp & " AND DocStatus like N'" & Replace(sDocStatus, "'", "''") & "'"
                End If
            End If
            If sAddStr <> "" Then
                sTmp = sTmp & " AND " & sAddStr
            End If

            sRet = sTmp
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LogInfo("Error in sub RepForm::FillTable: " & ex.Message)
            sRet = ""
        End Try
        Return sRet
    End Function

    Private Function BuildUnionSelect(ByVal sTableName As String, ByVal asFieldsName() As String, ByVal sAddStr As String, ByVal sInvoiceType As String, ByVal sUserID As String, Optional ByVal sDocStatus As String = "0") As String
        Dim sRet As String
        Dim sBase, sFieldName, sTmp, sDBName As String
        Dim cp_InvoiceAnd, cp_ReceiptOr As SAPbouiCOM.CheckBox

        Try

            If Not bSQL Then
                sRet = BuildHanaUnionSelect(sTableName, asFieldsName, sAddStr, sInvoiceType, sUserID, sDocStatus)
                Exit Try
            End If

            sBase = ".BaseEntry"
            If oConfigTable.BaseEntry() <> "Y" Then
                sBase = ".BaseRef"
            End If
            If m_sSortBy = "" Then
                m_sSortBy = asFieldsName(0)
            End If
            sTmp = "SELECT DISTINCT "
            If sTableName = "OSCL" Or sTableName = "OCLG" Then
                sTmp = "SELECT "
            End If

            sFieldName = asFieldsName(0)
            If sTableName = "OCRD" Or sTableName = "OITM" Or sTableName = "OPKL" Or sTableName = "OBTD" Then
                sTmp = sTmp & sTableName & "." & sFieldName & " As [" & oLng("DocNum", "DocNum") & "],"
            Else
                sTmp = sTmp & "STR(" & sTableName & "." & sFieldName & ")  As [" & oLng(sFieldName, sFieldName) & "],"
            End If

            sFieldName = asFieldsName(1)
            If sTableName = "OPKL" Then
                sTmp = sTmp & "CAST(" & sTableName & "." & sFieldName & " AS NVARCHAR(MAX)) As [" & oLng("Comments", "Comments") & "],"
            Else
                sTmp = sTmp & sTableName & "." & sFieldName & "  As [" & oLng("Comments", "Comments") & "],"
            End If

            sFieldName = asFieldsName(2)
            sTmp = sTmp & sTableName & "." & sFieldName & "  As [" & oLng("DocDate", "DocDate") & "],"

            If sTableName = "OINV" Or sTableName = "OPCH" Then
                sTmp = sTmp & "[סוג מסמך] = " & "N'" & Replace(sInvoiceType, "'", "''") & "'"
            Else
                sTmp = sTmp & "[סוג מסמך] = " & "N'" & oConfig(sTableName) & "'"
            End If

            cp_InvoiceAnd = oForm.Items.Item("check3").Specific
            cp_ReceiptOr = oForm.Items.Item("check4").Specific
            sDBName = "[" & oAppSBO.Company.DatabaseName & "]" & "." & "dbo" & "."
            If sTableName = "OCRD" Or sTableName = "OITM" Or sTableName = "OBNK" Or sTableName = "OACT" Then
                sTmp = sTmp & " FROM " & sDBName & sTableName & " AS " & sTableName & " "
                sTmp = sTmp & " WHERE (NOT EXISTS(SELECT * FROM " & m_sSyletorDB & "[" & m_sTableName _
                & "] WHERE (DocNumber COLLATE DATABASE_DEFAULT LIKE " & sTableName & "." & asFieldsName(0) & " ) AND (DocTable=N'" & sTableName & "'))) "
            ElseIf sTableName = "ORCT" And cp_ReceiptOr.Checked = True Then
                sTmp = sTmp & " FROM " & sDBName & sTableName & " AS " & sTableName & " "
                sTmp = sTmp & " WHERE (NOT EXISTS(SELECT * FROM " & m_sSyletorDB & "[" & m_sTableName _
                & "] WHERE (DocNumber  LIKE " & sTableName & "." & asFieldsName(0) & " ) AND (DocTable=N'" & sTableName & "'))) AND (EXISTS(SELECT * FROM RCT3 WHERE RCT3.DocNum = ORCT.DocNum))"
            ElseIf sTableName = "OINV" And cp_InvoiceAnd.Checked = True Then
                sTmp = sTmp & " FROM INV1 INNER JOIN " & _
                        " OINV AS " & "OINV ON INV1.DocEntry = OINV.DocEntry CROSS JOIN " & _
                         m_sSyletorDB & "[" & m_sTableName & "] WHERE " & _
                       "(NOT EXISTS  (SELECT  *  FROM " & m_sSyletorDB & "[" & m_sTableName & "] AS ScanDocs_SBODemoHE_1 " & _
                        " WHERE      (DocNumber LIKE OINV.DocNum) AND (DocTable = N'OINV'))) AND " & _
                       "(NOT EXISTS (SELECT  *  FROM " & m_sSyletorDB & "[" & m_sTableName & "] AS ScanDocs_SBODemoHE_1 " & _
                       " WHERE      (DocNumber COLLATE DATABASE_DEFAULT LIKE INV1" & sBase & ") AND (DocTable = N'ODLN'))) "

            Else
                sTmp = sTmp & " FROM " & sDBName & sTableName & " AS " & sTableName & " "
                sTmp = sTmp & " WHERE (NOT EXISTS(SELECT * FROM " & m_sSyletorDB & "[" & m_sTableName _
                & "] WHERE (DocNumber  LIKE " & sTableName & "." & asFieldsName(0) & " ) AND (DocTable=N'" & sTableName & "'))) "
            End If
            If sUserID <> "0" And sUserID <> "" Then
                sTmp = sTmp & " AND UserSign = " & Val(sUserID)
            End If
            If sDocStatus <> "0" Then
                If sTableName = "OSCL" Then
                    sTmp = sTmp & " AND status like N'" & Replace(sDocStatus, "'", "''") & "'"
                ElseIf sTableName = "OCLG" Then
                    If sDocStatus = "C" Then
                        sTmp = sTmp & " AND Closed like N'Y'"
                    Else
                        sTmp = sTmp & " AND Closed like N'N'"
                    End If
                Else
                    sTmp = sTmp & " AND DocStatus like N'" & Replace(sDocStatus, "'", "''") & "'"
                End If
            End If
            If sAddStr <> "" Then
                sTmp = sTmp & " AND " & sAddStr
            End If

            sRet = sTmp
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LogInfo("Error in sub RepForm::FillTable: " & ex.Message)
            sRet = ""
        End Try
        Return sRet
    End Function

    Private Sub FillTable(ByVal sTableName As String, ByVal asFieldsName() As String, ByVal sAddStr As String, ByVal sUserID As String, Optional ByVal sDocStatus As String = "0")
        Dim sQuery As String = ""
        Dim sDBName As String
        Dim sFieldName As String
        Dim cp_ReceiptOr As SAPbouiCOM.CheckBox

        Try
            If m_sSortBy = "" Then
                m_sSortBy = asFieldsName(0)
            End If
            sQuery = "SELECT CAST(ROW_NUMBER() OVER (ORDER BY " & m_sSortBy & " ASC) AS INT) AS Row, "

            For Each sFieldName In asFieldsName
                sQuery = sQuery & sTableName & "." & sFieldName & " As [" & oLng(sFieldName, sFieldName) & "]" & ","
            Next
            sQuery = sQuery.TrimEnd(",")
            sDBName = "[" & oAppSBO.Company.DatabaseName & "]" & "." & "dbo" & "."
            sQuery = sQuery & " FROM " & sDBName & sTableName & " AS " & sTableName & " "
            cp_ReceiptOr = oForm.Items.Item("check4").Specific
            If sTableName = "OCRD" Or sTableName = "OITM" Or sTableName = "OBNK" Or sTableName = "OACT" Then
                sQuery = sQuery & " WHERE (NOT EXISTS(SELECT * FROM " & m_sSyletorDB & "[" & m_sTableName _
                & "] WHERE (DocNumber COLLATE DATABASE_DEFAULT LIKE " & sTableName & "." & asFieldsName(0) & " ) AND (DocTable=N'" & sTableName & "'))) "
            ElseIf sTableName = "ORCT" And cp_ReceiptOr.Checked = True Then
                sQuery = sQuery & " WHERE (NOT EXISTS(SELECT * FROM " & m_sSyletorDB & "[" & m_sTableName _
                & "] WHERE (DocNumber  LIKE " & sTableName & "." & asFieldsName(0) & " ) AND (DocTable=N'" & sTableName & "'))) AND (EXISTS(SELECT * FROM RCT3 WHERE RCT3.DocNum = ORCT.DocNum))"
            Else
                sQuery = sQuery & " WHERE (NOT EXISTS(SELECT * FROM " & m_sSyletorDB & "[" & m_sTableName _
                & "] WHERE (DocNumber  LIKE " & sTableName & "." & asFieldsName(0) & " ) AND (DocTable=N'" & sTableName & "'))) "
            End If
            If sUserID <> "0" And sUserID <> "" Then
                sQuery = sQuery & " AND UserSign = " & Val(sUserID)
            End If
            If sDocStatus <> "0" Then
                If sTableName = "OSCL" Then
                    sQuery = sQuery & " AND status like N'" & Replace(sDocStatus, "'", "''") & "'"
                ElseIf sTableName = "OCLG" Then
                    If sDocStatus = "C" Then
                        sQuery = sQuery & " AND Closed like N'Y'"
                    Else
                        sQuery = sQuery & " AND Closed like N'N'"
                    End If
                Else
                    sQuery = sQuery & " AND DocStatus like N'" & Replace(sDocStatus, "'", "''") & "'"
                End If
            End If
            If sAddStr <> "" Then
                sQuery = sQuery & " AND " & sAddStr
            End If
            BuildColumns(sTableName, asFieldsName, False)
            oDataTable.Rows.Clear()

            If m_sSortBy <> "" Then
                sQuery = sQuery & " ORDER BY " & m_sSortBy
            End If

            LogInfo("Query in sub RepForm::FillTable: " & sQuery)
            Try
                oDataTable.ExecuteQuery(sQuery)

            Catch ex As Exception
                Dim sTmp As String
                Dim dDate As DateTime
                BuildColumns(sTableName, asFieldsName, False)
                Dim myConnection As SqlConnection = Nothing
                Dim oCommand As SqlCommand = Nothing
                Dim sqlReader As SqlDataReader = Nothing
                myConnection = New SqlConnection(SAPConnectionString)

                myConnection.Open()
                oCommand = New SqlCommand(sQuery, myConnection)
                sqlReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)

                Dim counter As Long = 0
                oForm.Freeze(True)
                oDataTable.Rows.Clear()
                While sqlReader.Read
                    oDataTable.Rows.Add()
                    oDataTable.Columns.Item("Row").Cells.Item(counter).Value = sqlReader.Item(oLng("Row", "Row"))
                    For Each sFieldName In asFieldsName
                        If sqlReader.IsDBNull(sqlReader.GetOrdinal(oLng(sFieldName, sFieldName))) Then
                            sTmp = String.Empty
                        Else
                            sTmp = sqlReader.Item(oLng(sFieldName, sFieldName))
                        End If

                        If InStr(sFieldName, "Date") > 0 Then
                            DateTime.TryParse(sTmp, dDate)
                            oDataTable.Columns.Item(sFieldName).Cells.Item(counter).Value = dDate
                        Else
                            oDataTable.Columns.Item(sFieldName).Cells.Item(counter).Value = sTmp
                        End If
                    Next
                    counter = counter + 1
                End While
                sqlReader.Close()
                oForm.Freeze(False)
                myConnection.Close()
            End Try
            oGrid.AutoResizeColumns()
        Catch ex As Exception
            oGrid.AutoResizeColumns()
            oAppSBO.SetStatusBarMessage("Error : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            LogInfo("Error in sub RepForm::FillTable: " & ex.Message & " : " & sQuery)
        End Try
    End Sub

#End Region

End Class
End Namespace
