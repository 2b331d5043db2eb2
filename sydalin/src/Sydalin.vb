' Program entry point: it builds the add-in object and hands all further work to
' SBOHandler.PrivateMain, telling it whether the process runs as 64-bit.
Imports System.Windows.Forms

Imports SAPbouiCOM

Imports sydalin.MyGlobal
Imports sydalin.MyFormBase.FormBase

Imports sydalin.RegFuncs

Imports log4net
Imports Microsoft.Win32


Namespace sydalin
Public Class Sydalin


    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' Shared entry point that does its work through a new instance.
    ''' </summary>
    Public Shared Sub Main()
        Dim oAddIn As New Sydalin()
        oAddIn.RunAddIn()
    End Sub

    Public Sub RunAddIn()
        SBOHandler.PrivateMain(Environment.Is64BitProcess)
    End Sub


End Class

End Namespace
