' Shows a standard Windows message box in front of other windows by giving it a temporary owner
' form. Both overloads build a 1x1 form, place it manually from the virtual screen bounds, show
' it, make it topmost and pass it as the dialog's owner. Then they dispose it once the dialog
' returns.
Namespace sydalin
Public Class MsgBox
    Public Shared Function Show(ByVal message As String, _
                                  ByVal title As String, _
                                  ByVal buttons As MessageBoxButtons, _
                                  ByVal icons As MessageBoxIcon) As DialogResult
        Dim frm As New Form
        Dim screen As Rectangle
        frm.Size = New Size(1, 1)
        frm.StartPosition = FormStartPosition.Manual
        screen = SystemInformation.VirtualScreen
        frm.Location = New Point(screen.Bottom + 10, screen.Right + 10)
        frm.Show()
        frm.Focus()
        frm.BringToFront()
        frm.TopMost = True
        Dim dlg As DialogResult
        ' MessageBox.Show blocks until the user closes the dialog, so the owner form stays alive
        ' for the whole time the dialog is open and is disposed only afterwards.
        dlg = MessageBox.Show(frm, message, title, buttons, icons)
        frm.Dispose()
        Return dlg
    End Function

    Public Shared Sub Show(ByVal message As String)
        Dim frm As New Form
        Dim screen As Rectangle
        frm.Size = New Size(1, 1)
        frm.StartPosition = FormStartPosition.Manual
        screen = SystemInformation.VirtualScreen
        frm.Location = New Point(screen.Bottom + 10, screen.Right + 10)
        frm.Show()
        frm.Focus()
        frm.BringToFront()
        frm.TopMost = True
        ' This overload shows only the message, with the default caption, buttons and no icon, and
        ' returns nothing.
        MessageBox.Show(frm, message)
        frm.Dispose()
    End Sub
End Class
End Namespace
