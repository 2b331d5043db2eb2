Imports System.Drawing.Printing

Namespace sydalin
''' <summary>
''' Print preview of a report's data table: the title, a header row with the translated column
''' names, then the rows, page after page, in a WinForms PrintPreviewDialog (from which the user
''' can also print). Set the properties, then call PrintPreview.
''' </summary>
Public Class PrintHandler

    Private oLng As TransTable = Nothing
    ''' <summary>
    ''' Next row to print. PrintPage carries on from here on every new page, and BeginPrint puts
    ''' it back to 0, because the preview renders the document again when the user prints it.
    ''' </summary>
    Private m_iRow As Integer = 0
    Private m_iPage As Integer = 0

    ''' <summary>
    ''' Translation table for the column headers (the data table's column names are keys) and the
    ''' page footer.
    ''' </summary>
    Public WriteOnly Property SetLngTable() As TransTable
        Set(ByVal value As TransTable)
            oLng = value
        End Set
    End Property

    ''' <summary>
    ''' Most rows printed; the rows beyond it are left out and the last page says how many were
    ''' printed. 0 prints every row.
    ''' </summary>
    Public Property LineThreshold() As Integer = 0

    ''' <summary>
    ''' The first NumberOfColumns columns of the table are printed (0: all of them).
    ''' </summary>
    Public Property NumberOfColumns() As Integer = 0

    ''' <summary>
    ''' Width of each printed column in percent of the printable width, in column order. Nothing,
    ''' or fewer entries than columns, shares what is left equally among the remaining columns.
    ''' </summary>
    Public Property WidthsOfcolumns() As ArrayList = Nothing

    Public Property DataTableToPrint() As SAPbouiCOM.DataTable = Nothing

    Public Property ReportTitle() As String = ""

    Public Sub PrintPreview()
        Dim oDoc As New PrintDocument
        Dim oDialog As New PrintPreviewDialog
        Try
            oDoc.DocumentName = ReportTitle
            AddHandler oDoc.BeginPrint, AddressOf Doc_BeginPrint
            AddHandler oDoc.PrintPage, AddressOf Doc_PrintPage
            oDialog.Document = oDoc
            oDialog.WindowState = FormWindowState.Maximized
            oDialog.ShowDialog()
        Finally
            oDialog.Dispose()
            oDoc.Dispose()
        End Try
    End Sub

    Private Function Translate(ByVal sKey As String, ByVal sDefault As String) As String
        If oLng Is Nothing Then Return sDefault
        Return oLng(sKey, sDefault)
    End Function

    Private Function ColumnCount() As Integer
        Dim iCount As Integer = DataTableToPrint.Columns.Count
        If NumberOfColumns > 0 AndAlso NumberOfColumns < iCount Then iCount = NumberOfColumns
        Return iCount
    End Function

    Private Function RowCount() As Integer
        Dim iCount As Integer = DataTableToPrint.Rows.Count
        If LineThreshold > 0 AndAlso LineThreshold < iCount Then iCount = LineThreshold
        Return iCount
    End Function

    ''' <summary>
    ''' Column widths in page units for a printable width of fWidth.
    ''' </summary>
    Private Function ColumnWidths(ByVal fWidth As Single) As Single()
        Dim iCols As Integer = ColumnCount()
        Dim aWidths(iCols - 1) As Single
        Dim fUsed As Single = 0
        Dim iGiven As Integer = 0
        If WidthsOfcolumns IsNot Nothing Then
            iGiven = Math.Min(iCols, WidthsOfcolumns.Count)
            For i As Integer = 0 To iGiven - 1
                aWidths(i) = CSng(WidthsOfcolumns(i)) * fWidth / 100
                fUsed += aWidths(i)
            Next
        End If
        For i As Integer = iGiven To iCols - 1
            aWidths(i) = Math.Max(fWidth - fUsed, 0) / (iCols - iGiven)
        Next
        Return aWidths
    End Function

    Private Function CellText(ByVal iCol As Integer, ByVal iRow As Integer) As String
        Dim oValue As Object = DataTableToPrint.GetValue(iCol, iRow)
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
        If TypeOf oValue Is Date Then Return Format(oValue, "dd/MM/yyyy")
        Return oValue.ToString.Trim
    End Function

    ''' <summary>
    ''' Draws one line of cells, from left to right.
    ''' </summary>
    Private Sub DrawLine(ByVal g As Graphics, ByVal aTexts() As String, ByVal aWidths() As Single, ByVal oFont As Font, ByVal oFormat As StringFormat, ByVal oBounds As RectangleF, ByVal fY As Single)
        Dim fX As Single = oBounds.Left
        Dim fHeight As Single = oFont.GetHeight(g)
        For i As Integer = 0 To aTexts.Length - 1
            g.DrawString(aTexts(i), oFont, Brushes.Black, New RectangleF(fX + 2, fY, Math.Max(aWidths(i) - 4, 1), fHeight), oFormat)
            fX += aWidths(i)
        Next
    End Sub

    Private Sub Doc_BeginPrint(ByVal sender As Object, ByVal e As PrintEventArgs)
        m_iRow = 0
        m_iPage = 0
    End Sub

    Private Sub Doc_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        Dim g As Graphics = e.Graphics
        Dim oBounds As RectangleF = e.MarginBounds
        Dim iCols As Integer = ColumnCount()
        Dim iRows As Integer = RowCount()
        Dim aWidths() As Single = ColumnWidths(oBounds.Width)
        Dim fY As Single = oBounds.Top

        Using oTitleFont As New Font("Arial", 14, FontStyle.Bold), oHeadFont As New Font("Arial", 9, FontStyle.Bold), oFont As New Font("Arial", 9)
            Dim oFormat As New StringFormat(StringFormatFlags.NoWrap)
            oFormat.Trimming = StringTrimming.EllipsisCharacter
            Dim oCentre As New StringFormat(oFormat)
            oCentre.Alignment = StringAlignment.Center
            Dim fLine As Single = oFont.GetHeight(g) + 4
            m_iPage += 1

            ' Title and header on every page.
            g.DrawString(ReportTitle, oTitleFont, Brushes.Black, New RectangleF(oBounds.Left, fY, oBounds.Width, oTitleFont.GetHeight(g)), oCentre)
            fY += oTitleFont.GetHeight(g) + 10
            Dim aTexts(iCols - 1) As String
            For i As Integer = 0 To iCols - 1
                Dim sName As String = DataTableToPrint.Columns.Item(i).Name
                aTexts(i) = Translate(sName, sName)
            Next
            DrawLine(g, aTexts, aWidths, oHeadFont, oFormat, oBounds, fY)
            fY += fLine
            g.DrawLine(Pens.Black, oBounds.Left, fY - 2, oBounds.Right, fY - 2)

            ' Rows while they fit above the footer line.
            Dim fBottom As Single = oBounds.Bottom - fLine
            Do While m_iRow < iRows AndAlso fY + fLine <= fBottom
                For i As Integer = 0 To iCols - 1
                    aTexts(i) = CellText(i, m_iRow)
                Next
                DrawLine(g, aTexts, aWidths, oFont, oFormat, oBounds, fY)
                fY += fLine
                m_iRow += 1
            Loop

            Dim sFooter As String = Translate("page", "Page") & " " & m_iPage
            If m_iRow >= iRows AndAlso iRows < DataTableToPrint.Rows.Count Then
                ' The last page of a cut report says how much of it was printed.
                sFooter = iRows & " / " & DataTableToPrint.Rows.Count & "    " & sFooter
            End If
            g.DrawString(sFooter, oFont, Brushes.Black, New RectangleF(oBounds.Left, oBounds.Bottom - fLine + 4, oBounds.Width, fLine), oCentre)
            e.HasMorePages = m_iRow < iRows
        End Using
    End Sub

End Class
End Namespace
