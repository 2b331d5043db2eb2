' Holds two RepForm helpers: one checks whether a base table named OPQT exists in the company
' database, the other lays out the form's controls. The check uses SqlClient against
' INFORMATION_SCHEMA when bSQL is set, and otherwise ODBC against the SYS.M_TABLES catalog view.
' Both branches log failures, show a status bar message and return False instead of throwing. The
' layout widens the form to at least 800, anchors the buttons to the bottom-right and stretches
' both grids from the current ClientWidth and ClientHeight.
Imports System.Data.SqlClient

Namespace sydalin
Partial Friend Class RepForm

#Region "Checking the existence of table"
    ''' <summary>
    ''' Returns True only when the catalog query yields a row. Any exception also yields False, so
    ''' callers cannot tell a failed connection from a missing table.
    ''' </summary>
    Private Function IsOPQTExists() As Boolean
        Dim strSQL As String = ""
        If bSQL Then
            Dim oSQLConnection As SqlConnection = Nothing
            Dim oSQLCommand As SqlCommand = Nothing
            Dim oSQLReader As SqlDataReader = Nothing
            Try
                ' The TABLE_TYPE filter keeps a view named OPQT from counting as the table.
                strSQL = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME =N'OPQT' AND TABLE_TYPE = N'BASE TABLE'"
                oSQLConnection = New SqlConnection(SAPConnectionString)
                oSQLConnection.Open()
                oSQLCommand = New SqlCommand(strSQL, oSQLConnection)
                ' CloseConnection ties the connection's lifetime to the reader. HasRows is read
                ' first, so closing the connection explicitly on the next lines does not lose the
                ' answer.
                oSQLReader = oSQLCommand.ExecuteReader(CommandBehavior.CloseConnection)
                Dim bExists As Boolean = oSQLReader.HasRows
                oSQLConnection.Close()
                ' Clears the pool for this connection string, so pooled connections are not reused
                ' after the check.
                SqlConnection.ClearPool(oSQLConnection)
                Return bExists
            Catch ex As Exception
                Globals.LogInfo("Error in sub RepForm::IsOPQTExists: " & ex.Message & vbNewLine & "SQL Query : " & strSQL)
                ' In VB, Err.Description carries the caught exception's message, so the status bar
                ' shows the same error that was logged.
                oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Return False
            Finally
                ' Runs on both the success and the failure path, after the return value has been
                ' fixed.
                Globals.Cleanup(oSQLReader, oSQLCommand, oSQLConnection)
            End Try
        Else
            Dim oODBCConnection As System.Data.Odbc.OdbcConnection = Nothing
            Dim oODBCCommand As System.Data.Odbc.OdbcCommand = Nothing
            Dim oODBCReader As System.Data.Odbc.OdbcDataReader = Nothing
            Try
                ' Counts only ROW and COLUMN tables, mirroring the base-table filter of the SQL
                ' Server branch.
                strSQL = "SELECT TABLE_NAME  FROM ""SYS"".""M_TABLES"" WHERE TABLE_TYPE IN ('ROW', 'COLUMN') AND TABLE_NAME = 'OPQT'"
                oODBCConnection = New System.Data.Odbc.OdbcConnection(SAPConnectionString)
                oODBCConnection.Open()
                oODBCCommand = New System.Data.Odbc.OdbcCommand(strSQL, oODBCConnection)
                oODBCReader = oODBCCommand.ExecuteReader(CommandBehavior.CloseConnection)
                Dim bExists As Boolean = oODBCReader.HasRows
                oODBCConnection.Close()
                Return bExists
            Catch ex As Exception
                Globals.LogInfo("Error in sub RepForm::IsOPQTExists: " & ex.Message & vbNewLine & "SQL Query : " & strSQL)
                oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Return False
            Finally
                Globals.Cleanup(oODBCReader, oODBCCommand, oODBCConnection)
            End Try
        End If
    End Function
#End Region

#Region "Force interface adjust"
    Private Sub ResizeForm()

        Dim DW As Integer
        Dim DY As Long = 15
        Dim MY As Long = 29

        ' Enforces a minimum width so the fixed-left controls and the right-anchored buttons do
        ' not overlap.
        If oForm.ClientWidth < 800 Then
            oForm.ClientWidth = 800
        End If

        With oForm.Items.Item("OK")
            .Width = 65
            ' The buttons are spaced 75 apart (65 wide plus a 10 gap), leftward from a 30 right
            ' margin. At width 800: Export 405, Delete 480, Print 555, OK 630 and "2" at 705,
            ' ending at 770.
            .Left = oForm.ClientWidth - 30 - 2 * .Width - 10
            .Top = oForm.ClientHeight - 30
            .Height = 19
        End With
        With oForm.Items.Item("2")
            .Width = 65
            .Left = oForm.ClientWidth - 30 - .Width
            .Top = oForm.ClientHeight - 30
            .Height = 19
        End With
        With oForm.Items.Item("Print")
            .Width = 65
            .Left = oForm.ClientWidth - 30 - 3 * .Width - 20
            .Top = oForm.ClientHeight - 30
            .Height = 19
        End With
        With oForm.Items.Item("Delete")
            .Width = 65
            .Left = oForm.ClientWidth - 30 - 4 * .Width - 30
            .Top = oForm.ClientHeight - 30
            .Height = 19
        End With
        With oForm.Items.Item("Export")
            .Width = 65
            .Left = oForm.ClientWidth - 30 - 5 * .Width - 40
            .Top = oForm.ClientHeight - 30
            .Height = 19
        End With
        ' Top is not set here, so Text2 and Text1 keep whatever vertical position they already
        ' have.
        With oForm.Items.Item("Text2")
            .Width = 150
            .Left = 15
            .Height = 19
        End With

        With oForm.Items.Item("Static6")
            .Width = 90
            .Left = 180
            ' Rows step by MY=29 from DY=15: row one at 44, row two at 73, Static5 at 102, chUsr
            ' at 131, Perform at 160 and doc_grid at 189.
            .Top = DY + MY
            .Height = 19
        End With
        With oForm.Items.Item("Text1")
            .Width = 150
            .Left = 285
            .Height = 19
        End With
        With oForm.Items.Item("Static2")
            .Width = 90
            .Left = 450
            .Top = DY + MY
            .Height = 19
        End With
        With oForm.Items.Item("Check1")
            .Width = 30
            .Left = 540
            .Top = DY + MY
            .Height = 19
        End With

        With oForm.Items.Item("Text4")
            .Width = 150
            .Left = 15
            .Top = DY + 2 * MY
            .Height = 19
        End With
        With oForm.Items.Item("Static7")
            .Width = 90
            .Left = 180
            .Top = DY + 2 * MY
            .Height = 19
        End With
        With oForm.Items.Item("Text3")
            .Width = 150
            .Left = 285
            .Top = DY + 2 * MY
            .Height = 19
        End With
        With oForm.Items.Item("Static3")
            .Width = 90
            .Left = 450
            .Top = DY + 2 * MY
            .Height = 19
        End With
        With oForm.Items.Item("Check2")
            .Width = 30
            .Left = 540
            .Top = DY + 2 * MY
            .Height = 19
        End With

        ' DW marks the column boundary. check4, Static5 and chUsr are right-aligned to it, and
        ' gridTypes starts 15 past it.
        DW = 570

        With oForm.Items.Item("check4")
            .Width = 200
            .Top = DY
            .Height = 19
            .Left = DW - 200
        End With
        With oForm.Items.Item("Static5")
            .Width = 90
            .Left = DW - 90
            .Top = DY + 3 * MY
            .Height = 19
        End With
        With oForm.Items.Item("chUsr")
            .Width = 190
            .Left = DW - 190
            .Top = DY + 4 * MY
            .Height = 19
        End With
        With oForm.Items.Item("gridTypes")
            ' At width 800, gridTypes spans 585 to 785, a width of 200, leaving a 15 right margin.
            .Width = oForm.ClientWidth - DW - 30
            .Left = DW + 15
            .Height = 110
        End With
        With oForm.Items.Item("Perform")
            .Width = 65
            .Left = oForm.ClientWidth - 15 - .Width
            .Top = DY + 5 * MY
            .Height = 19
        End With
        With oForm.Items.Item("doc_grid")
            .Left = 30
            .Top = DY + 6 * MY
            .Width = oForm.ClientWidth - 60
            ' Fills the area down to 41 above the bottom, leaving an 11 gap above the button row
            ' at ClientHeight minus 30. At height 600 this gives 600 - 41 - 189 = 370.
            .Height = oForm.ClientHeight - 41 - (DY + 6 * MY)
        End With
    End Sub
#End Region
End Class
End Namespace
