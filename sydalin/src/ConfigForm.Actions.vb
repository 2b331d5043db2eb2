Imports System.IO
Imports System.Threading

Namespace sydalin
Partial Public Class ConfigForm

#Region "Private Variables"

#End Region

#Region "FlushFormHideButtons"

    ''' <summary>
    ''' Merges each row of the hide-buttons data table into the database: for each row it reads that
    ''' user's comma-separated FormsHideButtons list, adds the row's form type if the list lacks it,
    ''' and writes the list back. Rows are handled one at a time with no transaction, so if a later
    ''' row fails, the updates already made for earlier rows stay.
    ''' </summary>
    Private Sub FlushFormHideButtons()
        Dim sQuery As String = ""
        Dim i As Integer

        'Codes
        Dim sFormTypes As String
        Dim sFormTypeName As String

        'Description
        Dim sUserName As String

        ' bSQL picks the SQL Server provider with named @ parameters; the other branch does the
        ' same work over ODBC with positional ? parameters and schema-qualified, upper-cased
        ' names.
        If bSQL Then
            Dim oDataReader As System.Data.SqlClient.SqlDataReader
            Dim oCommand As System.Data.SqlClient.SqlCommand
            Dim oCn As System.Data.SqlClient.SqlConnection

            oCn = Nothing
            oCommand = Nothing
            oDataReader = Nothing

            Try
                oCn = New System.Data.SqlClient.SqlConnection(ConnectionString)

                oCn.Open()
                ' One connection is opened once and reused for every row's read and write.
                For i = 0 To oDTHideButtons.Rows.Count - 1
                    sUserName = oDTHideButtons.GetValue("UserName", i)
                    sQuery = "SELECT FormsHideButtons FROM [" & sTableName & "] WHERE UserName LIKE @UserName"

                    sFormTypes = ""
                    oCommand = New System.Data.SqlClient.SqlCommand(sQuery, oCn)
                    oCommand.Parameters.AddWithValue("@UserName", sUserName)

                    sFormTypeName = oDTHideButtons.GetValue("FormName", i)
                    ' The grid stores form names, but the database column stores form types, so
                    ' each name is mapped through the config before being compared or written.
                    Dim sFormType As String = oConfig.FormNameToType(sFormTypeName)

                    oDataReader = oCommand.ExecuteReader

                    ' Example: a stored list "A,B" with form type "C" becomes "A,B,C"; an empty
                    ' stored list becomes just "C"; if "C" is already present, the list is written
                    ' back unchanged.
                    If oDataReader.Read Then
                        sFormTypes = oDataReader("FormsHideButtons")
                        If sFormTypes.Length = 0 Then
                            sFormTypes = sFormType
                        ElseIf sFormTypes.IndexOf(sFormType) = -1 Then
                            sFormTypes = sFormTypes & "," & sFormType
                        End If
                    Else
                        ' With no matching user row, the list is just this form type, but the
                        ' UPDATE below uses the same WHERE clause, so it changes nothing for that
                        ' user.
                        sFormTypes = sFormType
                    End If

                    ' The reader must be closed before another command runs on the same
                    ' connection, otherwise ExecuteNonQuery fails because the connection is still
                    ' busy with an open reader.
                    oDataReader.Close()

                    sQuery = "UPDATE [" & sTableName & "]" & " SET FormsHideButtons = @FormTypes WHERE UserName LIKE @UserName"
                    oCommand = New System.Data.SqlClient.SqlCommand(sQuery, oCn)
                    oCommand.Parameters.AddWithValue("@FormTypes", sFormTypes)
                    oCommand.Parameters.AddWithValue("@UserName", sUserName)
                    oCommand.ExecuteNonQuery()
                Next

                oCn.Close()
                ' Clearing the pool drops the pooled physical connection instead of keeping it for
                ' reuse.
                System.Data.SqlClient.SqlConnection.ClearPool(oCn)

            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Globals.LogInfo("Error in sub ConfigForm::FlushFormHideButtons: " & ex.Message & " SQL Query : " & sQuery)
            Finally
                ' Cleanup runs on success and on failure, so the reader, command and connection
                ' are released even when the loop stops part way.
                Globals.Cleanup(oDataReader, oCommand, oCn)
            End Try
        Else
            Dim oCn As Odbc.OdbcConnection
            Dim oCommand As Odbc.OdbcCommand
            Dim oDataReader As Odbc.OdbcDataReader

            oCn = Nothing
            oCommand = Nothing
            oDataReader = Nothing

            Try
                oCn = New Odbc.OdbcConnection(ConnectionString)

                oCn.Open()

                For i = 0 To oDTHideButtons.Rows.Count - 1
                    sUserName = oDTHideButtons.GetValue("UserName", i)
                    sQuery = "SELECT FormsHideButtons FROM " & sDBName.ToUpper & "." & sTableName.ToUpper & " WHERE UserName LIKE ?"

                    sFormTypes = ""
                    oCommand = New Odbc.OdbcCommand(sQuery, oCn)
                    ' ODBC binds ? placeholders by position, not by name, so parameters must be
                    ' added in the order they appear in the SQL.
                    oCommand.Parameters.AddWithValue("UserName", sUserName)

                    sFormTypeName = oDTHideButtons.GetValue("FormName", i)
                    Dim sFormType As String = oConfig.FormNameToType(sFormTypeName)

                    oDataReader = oCommand.ExecuteReader

                    If oDataReader.Read Then
                        sFormTypes = oDataReader("FormsHideButtons")
                        If sFormTypes.Length = 0 Then
                            sFormTypes = sFormType
                        ElseIf sFormTypes.IndexOf(sFormType) = -1 Then
                            sFormTypes = sFormTypes & "," & sFormType
                        End If
                    Else
                        sFormTypes = sFormType
                    End If

                    oDataReader.Close()

                    sQuery = "UPDATE " & sDBName.ToUpper & "." & sTableName.ToUpper & " SET FormsHideButtons = ? WHERE UserName LIKE ?"
                    oCommand = New Odbc.OdbcCommand(sQuery, oCn)
                    ' FormTypes is added before UserName because SET comes before WHERE in the
                    ' statement; swapping them would write the user name into the list.
                    oCommand.Parameters.AddWithValue("FormTypes", sFormTypes)
                    oCommand.Parameters.AddWithValue("UserName", sUserName)
                    oCommand.ExecuteNonQuery()
                Next

                oCn.Close()

            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Globals.LogInfo("Error in sub ConfigForm::FlushFormHideButtons: " & ex.Message & " SQL Query : " & sQuery)
            Finally
                Globals.Cleanup(oDataReader, oCommand, oCn)
            End Try
        End If

        ' Runs after either branch, whether or not the database work succeeded.
        oConfigTable.BuildLocalArray()
    End Sub

    ''' <summary>
    ''' Only adds an empty row to the data table; nothing reaches the database until
    ''' FlushFormHideButtons runs.
    ''' </summary>
    Private Sub AddFormHideButtonsRow()
        Dim oItem As SAPbouiCOM.Item

        oItem = oForm.Items.Item("add2")

        ' A disabled add button makes the whole action a no-op, so toggling that item also
        ' controls this path.
        If oItem.Enabled = False Then Exit Sub

        oDTHideButtons.Rows.Add()

    End Sub

    ''' <summary>
    ''' Removes the form type of every selected grid row from that user's stored FormsHideButtons
    ''' list, then reloads the screen data.
    ''' </summary>
    Private Sub DeleteFormHideButtons()

        Dim oItem As SAPbouiCOM.Item
        oItem = oForm.Items.Item("delete2")

        ' Like the add action, this does nothing while its button is disabled.
        If oItem.Enabled = False Then Exit Sub

        Dim sQuery As String = ""
        Dim i As Integer
        Dim bCont As Boolean = True

        'Codes
        Dim sFormName As String
        'Description
        Dim sUserName As String

        If bSQL Then
            Dim oDataReader As System.Data.SqlClient.SqlDataReader
            Dim oCommand As System.Data.SqlClient.SqlCommand
            Dim oCn As System.Data.SqlClient.SqlConnection

            oCn = Nothing
            oCommand = Nothing
            oDataReader = Nothing

            Try
                oCn = New System.Data.SqlClient.SqlConnection(ConnectionString)

                oCn.Open()
                ' The grid row index is used directly as the data table row, so this relies on the
                ' grid showing the table's rows in the same order.
                For i = 0 To oGridHideButtons.Rows.Count - 1
                    If oGridHideButtons.Rows.IsSelected(i) Then

                        sQuery = "SELECT FormsHideButtons FROM [" & sTableName & "] WHERE "
                        ' Spaces are trimmed from the user and form values so padded cell values
                        ' still match the stored user name and form name.
                        sUserName = oDTHideButtons.GetValue("UserName", i).Trim(" ")

                        sFormName = oDTHideButtons.GetValue("FormName", i).Trim(" ")

                        sQuery = sQuery & "UserName LIKE @UserName"
                        Dim sFormTypes As String
                        oCommand = New System.Data.SqlClient.SqlCommand(sQuery, oCn)
                        oCommand.Parameters.AddWithValue("@UserName", sUserName)
                        oDataReader = oCommand.ExecuteReader

                        If oDataReader.Read Then
                            sFormTypes = oDataReader("FormsHideButtons")
                            ' An empty stored list is left alone, so no UPDATE is issued for it.
                            If sFormTypes.Length > 0 Then
                                ' Example: removing "C" from "A,B,C" first gives "A,B," and
                                ' TrimEnd then gives "A,B"; only trailing commas are trimmed.
                                sFormTypes = sFormTypes.Replace(oConfig.FormNameToType(sFormName), "")
                                sFormTypes = sFormTypes.TrimEnd(","c)
                                sQuery = "UPDATE [" & sTableName & "]" & " SET FormsHideButtons = @FormTypes WHERE UserName LIKE @UserName"
                                ' The reader is closed here, before the UPDATE runs, because the
                                ' connection cannot run a second command while it is open.
                                oDataReader.Close()
                                oCommand = New System.Data.SqlClient.SqlCommand(sQuery, oCn)
                                oCommand.Parameters.AddWithValue("@FormTypes", sFormTypes)
                                oCommand.Parameters.AddWithValue("@UserName", sUserName)
                                oCommand.ExecuteNonQuery()
                            End If
                        Else
                            ' With no row for this user, the reader is still closed so the next
                            ' selected row can query on the same connection.
                            oDataReader.Close()
                        End If
                    End If
                Next

                oCn.Close()
                System.Data.SqlClient.SqlConnection.ClearPool(oCn)

            Catch ex As Exception
                ' Errors here are only logged, with no status bar message, so a failed delete
                ' gives the user no feedback.
                Globals.LogInfo("Error in sub ConfigForm::DeleteFormHideButtons: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
            Finally
                Globals.Cleanup(oDataReader, oCommand, oCn)
            End Try
        Else
            Dim oCn As Odbc.OdbcConnection
            Dim oCommand As Odbc.OdbcCommand
            Dim oDataReader As Odbc.OdbcDataReader

            oCn = Nothing
            oCommand = Nothing
            oDataReader = Nothing

            Try
                oCn = New Odbc.OdbcConnection(ConnectionString)

                oCn.Open()

                For i = 0 To oGridHideButtons.Rows.Count - 1
                    If oGridHideButtons.Rows.IsSelected(i) Then

                        sQuery = "SELECT FormsHideButtons FROM " & sDBName.ToUpper & "." & sTableName.ToUpper & " WHERE "
                        sUserName = oDTHideButtons.GetValue("UserName", i).Trim(" ")

                        sFormName = oDTHideButtons.GetValue("FormName", i).Trim(" ")

                        sQuery = sQuery & "UserName LIKE ?"
                        Dim sFormTypes As String
                        oCommand = New Odbc.OdbcCommand(sQuery, oCn)
                        oCommand.Parameters.AddWithValue("UserName", sUserName)
                        oDataReader = oCommand.ExecuteReader

                        If oDataReader.Read Then
                            sFormTypes = oDataReader("FormsHideButtons")
                            If sFormTypes.Length > 0 Then
                                ' Same removal as the SQL branch; the ODBC text differs only in
                                ' its placeholders and in the upper-cased, schema-qualified table
                                ' name.
                                sFormTypes = sFormTypes.Replace(oConfig.FormNameToType(sFormName), "")
                                sFormTypes = sFormTypes.TrimEnd(","c)
                                sQuery = "UPDATE " & sDBName.ToUpper & "." & sTableName.ToUpper & " SET FormsHideButtons = ? WHERE UserName LIKE ?"
                                oDataReader.Close()
                                oCommand = New Odbc.OdbcCommand(sQuery, oCn)
                                oCommand.Parameters.AddWithValue("FormTypes", sFormTypes)
                                oCommand.Parameters.AddWithValue("UserName", sUserName)
                                oCommand.ExecuteNonQuery()
                            End If
                        Else
                            oDataReader.Close()
                        End If
                    End If
                Next

                oCn.Close()

            Catch ex As Exception
                Globals.LogInfo("Error in sub ConfigForm::DeleteFormHideButtons: " & ex.Message & vbNewLine & "SQL Query : " & sQuery)
            Finally
                Globals.Cleanup(oDataReader, oCommand, oCn)
            End Try
        End If

        ' Reloading from the data source makes the grid show what is now stored, including rows
        ' whose update failed.
        GetDataFromDataSource()
        oConfigTable.BuildLocalArray()
    End Sub

#End Region

#Region "INIRead"
    ''' <summary>
    ''' The 1024-character space buffer caps the result; the API returns how many characters it
    ''' copied, so cutting at n drops the padding and the null terminator.
    ''' </summary>
    Private Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal DefaultValue As String) As String
        Dim objResult As String
        Dim recVal As String = Space(1024)

        Dim n As Integer = GetPrivateProfileString(SectionName, KeyName, DefaultValue, recVal, recVal.Length, INIPath)

        ' A missing key or section with an empty default copies nothing, so n is 0 and an empty
        ' string is returned.
        If n > 0 Then
            Dim t() As String
            t = recVal.Split(Chr(0))
            objResult = recVal.Substring(0, n)
        Else
            objResult = ""
        End If

        INIRead = objResult
    End Function

#End Region

#Region "INIWrite"
    ''' <summary>
    ''' A thin wrapper over the Win32 profile API; its return value is ignored, so a failed write
    ''' goes unreported.
    ''' </summary>
    Private Sub INIWrite(ByVal sINIPath As String, ByVal sSectionName As String, ByVal sKeyName As String, ByVal sValue As String)
        WritePrivateProfileString(sSectionName, sKeyName, sValue, sINIPath)
    End Sub

#End Region

#Region "Crypt"

    ''' <summary>
    ''' DES-encrypts a UTF-8 string and returns the result as Base64; Decrypt below reverses it and
    ''' must use the same key and IV.
    ''' </summary>
    Private Shared Function Encrypt(ByVal stringToEncrypt As String) As String
        Dim skey As String = "<ENCRYPTION_KEY>"

        Try
            ' DES takes an 8-byte key, so only the first eight characters of the key string are
            ' used.
            Dim desKey() As Byte = System.Text.Encoding.UTF8.GetBytes(Microsoft.VisualBasic.Left(skey, 8))
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()
            Dim inputByteArray() As Byte
            inputByteArray = System.Text.Encoding.UTF8.GetBytes(stringToEncrypt)
            Dim ms As New System.IO.MemoryStream()
            ' The IV is fixed, so the same plaintext always produces the same Base64 text.
            Dim iv() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
            Dim cs As New System.Security.Cryptography.CryptoStream(ms, des.CreateEncryptor(desKey, iv), System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            ' FlushFinalBlock writes the padded last block; without it, the output would be
            ' missing its final bytes.
            cs.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray())
        Catch e As Exception
            ' On any failure, the exception message is returned in place of ciphertext, so callers
            ' get a string either way.
            Return e.Message
        End Try
    End Function

    ''' <summary>
    ''' Takes Base64 produced by Encrypt and returns the UTF-8 plaintext; input that is not valid
    ''' Base64 or was made with another key makes it return the exception message.
    ''' </summary>
    Private Shared Function Decrypt(ByVal stringToDecrypt As String) As String
        Dim skey As String = "<ENCRYPTION_KEY>"
        Dim inputByteArray(stringToDecrypt.Length) As Byte

        Try
            Dim desKey() As Byte = System.Text.Encoding.UTF8.GetBytes(Microsoft.VisualBasic.Left(skey, 8))
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()
            ' Replaces the array allocated above with the decoded bytes.
            inputByteArray = Convert.FromBase64String(stringToDecrypt)
            Dim ms As New System.IO.MemoryStream()
            Dim iv() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
            Dim cs As New System.Security.Cryptography.CryptoStream(ms, des.CreateDecryptor(desKey, iv), System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
            Return encoding.GetString(ms.ToArray())
        Catch e As Exception
            Return e.Message
        End Try
    End Function

#End Region

#Region "UpdateItemAndClientCards"
    ''' <summary>
    ''' Replaces item codes and card codes stored in DocNumber of the ScanDocs table for this
    ''' company with the matching DocEntry from the company's OITM and OCRD tables.
    ''' </summary>
    Private Sub UpdateItemAndClientCards()
        Dim sQuery As String = ""
        If bSQL Then
            Dim oCn As System.Data.SqlClient.SqlConnection
            Dim oCommand As System.Data.SqlClient.SqlCommand
            Dim oDataReader As System.Data.SqlClient.SqlDataReader
            Dim sScanDocDBName, sSboDBName As String

            oCn = Nothing
            oCommand = Nothing
            oDataReader = Nothing

            Try
                oCn = New System.Data.SqlClient.SqlConnection(ConnectionString)

                oCn.Open()

                ' The ScanDocs table name carries the company database name, so each company has
                ' its own table.
                sScanDocDBName = "[ScanDocs_" & oAppSBO.Company.DatabaseName & "]"
                sSboDBName = "[" & oAppSBO.Company.DatabaseName & "].[dbo]"

                ' Both UPDATEs go in one batch; rows are matched on DocTable, so OITM rows only
                ' take item DocEntry values and OCRD rows only take card DocEntry values.
                sQuery = "Update " & sScanDocDBName & " SET " & _
                    "DocNumber = sap.DocEntry FROM " & sSboDBName & ".[OITM] as sap " & _
                    "WHERE sap.ItemCode COLLATE DATABASE_DEFAULT LIKE DocNumber AND DocTable LIKE N'OITM' " & _
                    " Update " & sScanDocDBName & " SET " & _
                    "DocNumber = sap.DocEntry FROM " & sSboDBName & ".[OCRD] as sap " & _
                    "WHERE sap.CardCode COLLATE DATABASE_DEFAULT LIKE DocNumber AND DocTable LIKE N'OCRD'"

                oCommand = oCn.CreateCommand
                oCommand.CommandText = sQuery
                oCommand.ExecuteNonQuery()

                oCn.Close()
                System.Data.SqlClient.SqlConnection.ClearPool(oCn)

            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Globals.LogInfo("Error in sub ConfigForm::UpdateItemAndClientCards: " & ex.Message & " SQL Query : " & sQuery)
            Finally
                Globals.Cleanup(oDataReader, oCommand, oCn)
            End Try
        Else
            Dim oCn As Odbc.OdbcConnection
            Dim oCommand As Odbc.OdbcCommand
            Dim oDataReader As Odbc.OdbcDataReader
            Dim sScanDocDBName, sSboDBName As String

            oCn = Nothing
            oCommand = Nothing
            oDataReader = Nothing

            Try
                oCn = New Odbc.OdbcConnection(ConnectionString)

                oCn.Open()

                ' Names are upper-cased here because the ODBC target resolves unquoted identifiers
                ' in upper case, and the quoted names must match that.
                sScanDocDBName = ("ScanDocs_" & oAppSBO.Company.DatabaseName).ToUpper
                sSboDBName = oAppSBO.Company.DatabaseName.ToUpper

                oCommand = oCn.CreateCommand
                ' Example: for a company database "Demo", this updates the table "SCANDOCS_DEMO"
                ' under the upper-cased sDBName schema, joining it to "DEMO"."OCRD".
                sQuery = "Update """ & sDBName.ToUpper & """.""" & sScanDocDBName & """ SET " & _
                    sScanDocDBName & ".DocNumber = ""OCRD"".""DocEntry"" FROM """ & sSboDBName & """.""OCRD"",""" & sDBName.ToUpper & """.""" & sScanDocDBName & """ " & _
                    "WHERE ""OCRD"".""CardCode"" LIKE DocNumber AND DocTable LIKE N'OCRD'"
                oCommand.CommandText = sQuery
                oCommand.ExecuteNonQuery()
                ' The command object is reused; only its text changes for the second statement,
                ' which does the item cards.
                sQuery = "Update """ & sDBName.ToUpper & """.""" & sScanDocDBName & """ SET " & _
                    sScanDocDBName & ".DocNumber = ""OITM"".""DocEntry"" FROM """ & sSboDBName & """.""OITM"",""" & sDBName.ToUpper & """.""" & sScanDocDBName & """ " & _
                    "WHERE ""OITM"".""ItemCode"" LIKE DocNumber AND DocTable LIKE N'OITM'"

                oCommand.CommandText = sQuery
                oCommand.ExecuteNonQuery()
                oCn.Close()

                oAppSBO.SetStatusBarMessage("Items and Client Cards updated successfully", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
            Catch ex As Exception
                oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Globals.LogInfo("Error in sub ConfigForm::UpdateItemAndClientCards: " & ex.Message & " SQL Query : " & sQuery)
            Finally
                Globals.Cleanup(oDataReader, oCommand, oCn)
            End Try
        End If

        oConfigTable.BuildLocalArray()
    End Sub

#End Region

#Region "Connection String"
    ''' <summary>
    ''' Reads connection settings from smadardb.ini next to the executable and opens the DB settings
    ''' dialog with them; CompleteBuildConnString is passed as the callback.
    ''' </summary>
    Private Sub ReadDBInformation()
        Try
            Dim sPath As String
            sPath = System.Windows.Forms.Application.StartupPath & "\smadardb.ini"

            Dim sDBType As String
            Dim bKill As Boolean
            Dim oCfg As DB

            Dim sSection As String
            Dim sServer, sDB, sUser, sPass, sCompanyCode As String
            Dim sSBOServer, sSBODB, sSBOUser, sSBOPass As String
            Dim sKill As String

            ' Add-on database settings come from a section named after the current company
            ' database.
            sSection = oAppSBO.Company.DatabaseName
            sServer = INIRead(sPath, sSection, "DataSource", "")
            sDB = INIRead(sPath, sSection, "InitialCatalog", "")
            sUser = INIRead(sPath, sSection, "UserID", "")
            sPass = INIRead(sPath, sSection, "Password", "")
            ' Passwords are stored as Encrypt output, so a non-empty value is decrypted before
            ' use; an empty one is passed on as is.
            If sPass <> "" Then
                sPass = Decrypt(sPass)
            End If
            sCompanyCode = INIRead(sPath, sSection, "CompanyCode", "")

            ' The SBO connection is read first from the shared "Connection" section; only if that
            ' has no DataSource does it fall back to "Connection_" plus the company name.
            sSection = "Connection"
            sSBOServer = INIRead(sPath, sSection, "DataSource", "")
            If sSBOServer = "" Then
                sSection = "Connection_" & oAppSBO.Company.DatabaseName
                sSBOServer = INIRead(sPath, sSection, "DataSource", "")
            End If

            ' These keys are read from whichever section supplied DataSource, so the two sections
            ' are never mixed.
            sSBODB = INIRead(sPath, sSection, "InitialCatalog", "")
            sSBOUser = INIRead(sPath, sSection, "UserID", "")
            sSBOPass = INIRead(sPath, sSection, "Password", "")
            If sSBOPass <> "" Then
                sSBOPass = Decrypt(sSBOPass)
            End If

            ' A missing DBType defaults to "SQL".
            sDBType = INIRead(sPath, "Common", "DBType", "SQL")
            oCfg = New DB(oAppSBO, oLng, oSBOHandler.Is64)
            sKill = INIRead(sPath, "Common", "Kill", "")
            ' Only the exact text "False" turns Kill off; a missing key or any other value gives
            ' True.
            bKill = IIf(sKill = "False", False, True)
            oCfg.SetInformation(sDBType, bKill, sServer, sDB, sUser, sPass, sSBOServer, sSBODB, sSBOUser, sSBOPass, sCompanyCode)
            oCfg.DoModal(AddressOf CompleteBuildConnString)
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Globals.LogInfo("Error in sub ConfigForm::ReadDBInformation: " & ex.Message)
        End Try
    End Sub

    Private Sub CompleteBuildConnString()
        Try
            Dim sPath As String
            sPath = System.Windows.Forms.Application.StartupPath & "\smadardb.ini"
        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Globals.LogInfo("Error in sub ConfigForm::CompleteBuildConnString: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "GetShareFolder"
    ''' <summary>
    ''' Returns the chosen folder, or an empty string if the user cancels.
    ''' </summary>
    Private Function GetShareFolder() As String
        Dim dialog As New FolderBrowserDialog
        Dim rtnValue As String = ""
        Dim sFolder As String = ""

        With dialog
            .RootFolder = Environment.SpecialFolder.Desktop
            .SelectedPath = "c:\"
            .Description = "Select the share directory"

            ' The dialog is shown on its own STA thread through the helper below, and this call
            ' blocks until it closes.
            If DialogResult.OK = STAShowFolderBrowserDialog(dialog) Then
                sFolder = dialog.SelectedPath
            Else
                Return sFolder
            End If
        End With

        Return sFolder
    End Function

    ''' <summary>
    ''' Compares exactly, case-sensitive, with the password held by the config table, and shows a
    ''' status message when they differ.
    ''' </summary>
    Private Function CheckLogin(ByVal sNewPass As String) As Boolean
        Dim sOldPass As String = oConfigTable.UserPass

        If sNewPass <> sOldPass Then
            oAppSBO.SetStatusBarMessage("Login is failed", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            CheckLogin = False
            Exit Function
        End If

        CheckLogin = True
    End Function


    ''' <summary>
    ''' Sets a new password only when the given old one matches the stored one; Nothing for either
    ''' argument is treated as an empty string.
    ''' </summary>
    Private Sub ChangePass(ByVal sOldPass As String, ByVal sNewPass As String)
        Try
            Dim sOrigPass As String = oConfigTable.UserPass

            If sOldPass Is Nothing Then
                sOldPass = ""
            End If

            If sNewPass Is Nothing Then
                sNewPass = ""
            End If

            ' On a mismatch, nothing changes and the user sees a status message.
            If sOldPass <> sOrigPass Then
                oAppSBO.SetStatusBarMessage("Old Password is failed", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If

            oConfigTable.UserPass = sNewPass
            oAppSBO.SetStatusBarMessage("Password successfully changed", SAPbouiCOM.BoMessageTime.bmt_Medium, False)

        Catch ex As Exception
            oAppSBO.SetStatusBarMessage("Error: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Globals.LogInfo("Error in sub ConfigForm::ChangePass: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' FolderBrowserDialog needs a single-threaded apartment, so a fresh STA thread shows it, and
    ''' Join makes this call wait for its result.
    ''' </summary>
    Private Function STAShowFolderBrowserDialog(ByRef dialog As FolderBrowserDialog) As DialogResult
        Dim state As New FolderBrowserDialogState
        state.dialog = dialog
        Dim t As New Threading.Thread(New Threading.ThreadStart(AddressOf state.ThreadProcShowDialog))
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        t.Join()
        Return state.result
    End Function

    ''' <summary>
    ''' Carries the dialog into the worker thread and its result back out, because a ThreadStart
    ''' delegate takes no arguments and returns nothing.
    ''' </summary>
    Public Class FolderBrowserDialogState
        Public result As DialogResult
        Public dialog As FolderBrowserDialog
        Public Sub ThreadProcShowDialog()
            ' Owned by the current foreground window so the dialog opens in front of the client
            ' rather than behind it.
            Me.result = Me.dialog.ShowDialog(ActiveWindow.Active)
        End Sub
    End Class

    ''' <summary>
    ''' Provides an IWin32Window whose handle is whichever window is in the foreground when the
    ''' handle is read.
    ''' </summary>
    Public Class ActiveWindow
        Implements System.Windows.Forms.IWin32Window
        Private Declare Function GetForegroundWindow Lib "user32.dll" () As Integer
        ''' <summary>
        ''' A single shared instance is enough because the handle is looked up again on every read.
        ''' </summary>
        Private Shared _window As New ActiveWindow

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Active() As IWin32Window
            Get
                Return _window
            End Get
        End Property

        Public ReadOnly Property Handle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
            Get
                ' GetForegroundWindow is called each time, so the owner is chosen when ShowDialog
                ' asks for it, not when the instance was created.
                Return New IntPtr(GetForegroundWindow)
            End Get
        End Property
    End Class

#End Region

End Class
End Namespace
