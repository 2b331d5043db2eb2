' Builds the grid's data table columns from a list of field names, binds the table to the grid,
' and then sets every bound column to a visible edit-text column with a caption from oLng. It also
' provides a window-handle wrapper that reports whichever window is in the foreground, and a
' holder for form identifiers.
Namespace sydalin
Partial Friend Class RepForm

#Region "Global Variables "

#End Region

#Region "FORM relation functions"

	Private Sub BuildColumns(sTableName As String, ByVal asFieldsName() As String, Optional ByVal bNotRow As Boolean = False)
		On Error GoTo Exception_Handler

		oDataTable.Clear()
		Dim oColumn As SAPbouiCOM.DataColumn
		' Unless bNotRow is set, the Row column is added before the fields, so it comes first.
		If bNotRow = False Then oColumn = oDataTable.Columns.Add("Row", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)

		'add all fields to the table structure
		Dim oGridColumn As SAPbouiCOM.GridColumn
		Dim lIndex As Int32
		Dim sField As String

		For Each sField In asFieldsName
			' The InStr match is case-sensitive, so "DocDate" becomes a date column while
			' "docdate" stays alphanumeric.
			If InStr(sField, "Date") > 0 Then
				oColumn = oDataTable.Columns.Add(sField, SAPbouiCOM.BoFieldsType.ft_Date, 254)
			Else
				oColumn = oDataTable.Columns.Add(sField, SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
			End If
		Next

		' Grid columns exist only after this binding, so the caption setup below must follow it.
		oGrid.DataTable = oDataTable

		'change their type of their columns to EditText
		If bNotRow = False Then
			oGridColumn = oGrid.Columns.Item("Row")
			oGridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
			oGridColumn.TitleObject.Caption = "Row"
			oGridColumn.Visible = True
		End If

		For Each sField In asFieldsName
			oGridColumn = oGrid.Columns.Item(sField)
			oGridColumn.Type = SAPbouiCOM.BoGridColumnType.gct_EditText
			oGridColumn.TitleObject.Caption = oLng.Item(oGridColumn.UniqueID, sField)
			oGridColumn.Visible = True
		Next

		Exit Sub
' On any error, the message goes to the status bar and the log, and the grid may be left partly
' configured.
Exception_Handler:
		oAppSBO.SetStatusBarMessage("Error : " & Err.Description, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
		Globals.LogInfo("Error in sub RepForm::BuildColumns: " & Err.Description)
	End Sub

#End Region

	Public NotInheritable Class ActiveWindow
		Implements System.Windows.Forms.IWin32Window

		Private Declare Function GetForegroundWindow Lib "user32.dll" () As Integer

		Private Sub New()
		End Sub

		Shared ReadOnly Property Active() As System.Windows.Forms.IWin32Window
			Get
				Return _window
			End Get
		End Property

		Private Shared _window As New ActiveWindow

#Region "IWin32Window Members"

		ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
			Get
				' The handle is queried on every read, so it follows focus changes.
				Dim iHandle As IntPtr = New IntPtr(GetForegroundWindow())
				Return iHandle
			End Get
		End Property

#End Region

	End Class

	Class FormData
		Public TableName, ControlKey, DocumentNumber As String
		ReadOnly Property IsFilled() As Boolean
			Get
				' And evaluates both sides, so TableName and ControlKey must both be set before
				' this is read.
				Return ((TableName.Length > 0) And (ControlKey.Length > 0))
			End Get
		End Property
	End Class

End Class
End Namespace
