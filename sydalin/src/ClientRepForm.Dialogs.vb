Imports SAPbouiCOM

Namespace sydalin
Partial Friend Class ClientRepForm

#Region "Form Class"
    Partial Public Class ActiveWindow
        Implements System.Windows.Forms.IWin32Window

        Public Shared ReadOnly Property Active() As System.Windows.Forms.IWin32Window
            Get
                Return _window
            End Get
        End Property

        ReadOnly Property Handle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
            Get
                Return New System.IntPtr(GetForegroundWindow())
            End Get
        End Property
    End Class

    Public Class FormData

        Public TableName As String
        Public ControlKey As String
        Public DocumentNumber As String

        Public ReadOnly Property IsFilled() As Boolean
            Get
                Return (TableName.Length > 0 And ControlKey.Length > 0)
            End Get
        End Property

    End Class

#End Region

End Class

Public Class CommonDialog
    'This allows the user of CommonDialog to leave focus in the
    'middle of a COM callback, and work on a new window.

    Public Function STAShowDialog(ByRef dialog As System.Windows.Forms.FileDialog) As System.Windows.Forms.DialogResult
        ' Using a separate class avoids potential conflicts running multiple 
        'threads at the same time.
        Dim state As DialogState = New DialogState
        state.dialog = dialog

        ' We run in a new thread so we can spawn a window with a different message queue.
        ' We run STA, thus we can play with UI elements.
        Dim thread As System.Threading.Thread
        thread = New System.Threading.Thread(AddressOf state.ThreadProcShowDialog)
        ' Windows Forms dialogs need an STA thread; ShowDialog on an MTA thread throws.
        thread.SetApartmentState(System.Threading.ApartmentState.STA)
        thread.Start()
        ' Join blocks the caller until the dialog closes, so result is set before it is read
        ' below.
        thread.Join()

        Return state.result
    End Function

    Public Function STAShowFolderBrowserDialog(ByRef dialog As System.Windows.Forms.FolderBrowserDialog) As System.Windows.Forms.DialogResult
        ' Using a separate class avoids potential conflicts running multiple 
        'threads at the same time.
        Dim state As FolderBrowserDialogState = New FolderBrowserDialogState
        state.dialog = dialog

        ' We run in a new thread so we can spawn a window with a different message queue.
        ' We run STA, thus we can play with UI elements.
        Dim thread As System.Threading.Thread
        thread = New System.Threading.Thread(AddressOf state.ThreadProcShowDialog)
        thread.SetApartmentState(System.Threading.ApartmentState.STA)
        thread.Start()
        ' As in STAShowDialog, the caller waits here until the folder dialog closes.
        thread.Join()

        Return state.result
    End Function

    Public Class ActiveWindow
        Implements System.Windows.Forms.IWin32Window

        ' API Declarations...
        Declare Function GetForegroundWindow Lib "user32.dll" () As Integer

        Public Shared ReadOnly Property Active() As System.Windows.Forms.IWin32Window
            ' We just need a IWin32Window with the correct handle...
            Get
                Return _window
            End Get
        End Property
        ''' <summary>
        ''' One shared instance is enough because it holds no state; only Handle matters.
        ''' </summary>
        Private Shared _window As New ActiveWindow

        Private Sub New()
            'Prevents the class from being constructed.
        End Sub

        ReadOnly Property Handle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
            ' Get the handle of the active window...
            Get
                ' This is read on every access and never cached, so each dialog gets the window
                ' that is in the foreground at that moment.
                Return New System.IntPtr(GetForegroundWindow())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A new state object is made per call, so dialog and result stay separate from any other call.
    ''' </summary>
    Public Class DialogState

        Public result As System.Windows.Forms.DialogResult
        Public dialog As System.Windows.Forms.FileDialog

        Public Sub ThreadProcShowDialog()
            ' Active is read here on the new thread, so the owner is whatever window is in the
            ' foreground when the dialog opens.
            result = dialog.ShowDialog(CommonDialog.ActiveWindow.Active)
        End Sub

    End Class

    Public Class FolderBrowserDialogState

        Public result As System.Windows.Forms.DialogResult
        Public dialog As System.Windows.Forms.FolderBrowserDialog

        Public Sub ThreadProcShowDialog()
            result = dialog.ShowDialog(CommonDialog.ActiveWindow.Active)
        End Sub

    End Class

End Class
End Namespace
