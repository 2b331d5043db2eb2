' Decides whether a form is enabled by reading a setting for the current company database from an
' INI file beside the executable. FormEnabled uses the database name as the section and the form
' ID as the key, and INIRead wraps the kernel32 profile-string call.
Namespace sydalin
Partial Friend Class RepForm
    'Data Definition
    'Define the GUI Objects
    Private WithEvents oForm As SAPbouiCOM.Form
    Private oGrid As SAPbouiCOM.Grid
    Private oConfig As SyletorInterfaceConfig
    Private oConfigTable As ConfigTable
    Private oLng As TransTable

    Private oDataTable As SAPbouiCOM.DataTable
    Private sDateFormat As String
    Private m_sSyletorDB As String

    Private oGridTypes As SAPbouiCOM.Grid 'These grids are private to this form
    Private oDTDocTypes As SAPbouiCOM.DataTable
    Private WithEvents oAppSBO As SAPbouiCOM.Application

    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Private Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal DefaultValue As String) As String
        Dim strTemp As String
        Dim iLength As Integer

        ' Preallocated 1024-character buffer for the API to fill; longer values come back cut to
        ' fit it.
        strTemp = Space$(1024)

        iLength = GetPrivateProfileString(SectionName, KeyName, DefaultValue, strTemp, strTemp.Length, INIPath)
        ' The API returns the number of characters copied, so zero gives an empty string.
        If iLength > 0 Then
            Return strTemp.Substring(0, iLength)
        Else
            Return ""
        End If
    End Function

    Private Function FormEnabled(ByVal sFormID As String) As Boolean
        Dim sDatabase As String
        Dim INIFilePath As String, sAns As String
        sDatabase = oAppSBO.Company.DatabaseName
        INIFilePath = Application.StartupPath + "\smadardb.ini"
        sAns = INIRead(INIFilePath, sDatabase, sFormID, "")
        ' Only an explicit "0" disables the form; a missing file, section or key reads as "" and
        ' counts as enabled.
        FormEnabled = (sAns <> "0")
    End Function
End Class
End Namespace
