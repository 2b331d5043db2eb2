' Provides shared helpers for an add-on hosted in the SAPbouiCOM application. It writes
' timestamped lines to a text log beside the executable, and it sets up a log4net logger on first
' use from a config file it creates if needed. It also releases COM and data-access objects and
' looks up forms, items and menus, returning Nothing instead of throwing. Write2Log and the string
' overload of LogInfo share one lock, so their appends to the same file never interleave. Cleanup
' reads an INI flag through INIRead before disposing anything, so that file decides whether
' disposal happens at all.
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Data

Namespace sydalin
Public Class Globals
    ''' <summary>
    ''' Stays Nothing until the first call of the exception overload of LogInfo, which creates it;
    ''' every later call reuses it.
    ''' </summary>
    Public Shared logger As log4net.ILog

#Region "INI File"
    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' lpReturnedString is a preallocated String that the API fills in place. The return value is
    ''' the number of characters copied, without the terminating null.
    ''' </summary>
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
#End Region

#Region "Log Info"
    ''' <summary>
    ''' Shared by Write2Log and the string overload of LogInfo, so concurrent threads append whole
    ''' lines to the log one at a time.
    ''' </summary>
    Private Shared WriteLogLock As New Object
    Public Shared Sub Write2Log(ByVal msg As String)
        SyncLock (WriteLogLock)
            ' Any failure, such as a locked file or a missing write permission, is swallowed here,
            ' so logging never raises an error into the caller.
            Try
                Dim dt As DateTime = DateTime.Now
                ' CStr of a DateTime formats it with the current culture's date and time settings.
                msg = CStr(dt) & " " & msg
                ' The log sits next to the add-on's program, named "<exe path>.log".
                Dim log_file_name As String = System.Windows.Forms.Application.ExecutablePath & ".log"
                ' A missing file is created; an existing one is opened and positioned at its end,
                ' so the new line is appended rather than written over the start.
                If Not File.Exists(log_file_name) Then
                    Using file = New StreamWriter(New FileStream(log_file_name, FileMode.Create, FileAccess.Write))
                        file.WriteLine(msg)
                    End Using
                Else
                    Using file = New StreamWriter(New FileStream(log_file_name, FileMode.Open, FileAccess.Write))
                        file.BaseStream.Seek(0, SeekOrigin.End)
                        file.WriteLine(msg)
                    End Using
                End If
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Default log4net XML that LogInfo writes when log4net.config is missing. It sends every level
    ''' through one FileAppender, in append mode, using a pattern of date, thread, level, logger,
    ''' context and message.
    ''' </summary>
    Private Shared ReadOnly Property log4net_config() As String
        Get
            Return "<?xml version=""1.0"" encoding=""utf-8"" ?> " & vbCrLf & _
        "<configuration> " & vbCrLf & _
        "   <configSections> " & vbCrLf & _
         "       <section name=""log4net"" type=""log4net.Config.Log4NetConfigurationSectionHandler, log4net(" & Chr(34) & " />" & Chr(34) & ") " & vbCrLf & _
        "   </configSections> " & vbCrLf & _
        "   <log4net debug=""false""> " & vbCrLf & _
        "       <appender name=""LogFileAppender"" type=""log4net.Appender.FileAppender,log4net"" > " & vbCrLf & _
        "           <param name=""File"" value=""SyletorInterface.log.txt"" /> " & vbCrLf & _
        "           <param name=""AppendToFile"" value=""true"" /> " & vbCrLf & _
        "           <layout type=""log4net.Layout.PatternLayout,log4net""> " & vbCrLf & _
        "               <param name=""ConversionPattern"" value=""%d [%t] %-5p %c [%x] &lt;%X{auth}&gt; - %m%n"" /> " & vbCrLf & _
        "           </layout> " & vbCrLf & _
        "       </appender> " & vbCrLf & _
        "       <root> " & vbCrLf & _
        "           <priority value=""ALL"" /> " & vbCrLf & _
        "           <appender-ref ref=""LogFileAppender"" /> " & vbCrLf & _
        "       </root> " & vbCrLf & _
        "       <category name=""SyletorInterface.Logging""> " & vbCrLf & _
        "           <priority value=""ALL"" /> " & vbCrLf & _
        "       </category> " & vbCrLf & _
        "   </log4net> " & vbCrLf & _
        "</configuration>"
        End Get
    End Property

    ''' <summary>
    ''' On the first call this writes the default config into the startup folder if the file is
    ''' absent, loads it and obtains the named logger. Each call then logs only the exception's
    ''' Message, at Info level.
    ''' </summary>
    Public Shared Sub LogInfo(ByRef ex As System.Exception)
        If logger Is Nothing Then
            Dim log_config_file As String = System.Windows.Forms.Application.StartupPath & "\log4net.config"
            If Not File.Exists(log_config_file) Then
                Dim sw As TextWriter = New StreamWriter(log_config_file)
                sw.Write(log4net_config)
                sw.Close()
                sw.Close()
            End If
            log4net.Config.XmlConfigurator.Configure(New System.IO.FileInfo(log_config_file))
            logger = log4net.LogManager.GetLogger("SyletorInterface.Logging")
        End If
        logger.Info(ex.Message)
    End Sub

    ''' <summary>
    ''' Works like Write2Log but rolls the file over. Because msg is ByRef, the caller's variable
    ''' receives the timestamped text.
    ''' </summary>
    Public Shared Sub LogInfo(ByRef msg As String)
        SyncLock (WriteLogLock)
            Try
                Dim dt As DateTime = DateTime.Now
                msg = CStr(dt) & " " & msg
                Dim log_file_name As String = System.Windows.Forms.Application.ExecutablePath & ".log"
                If Not File.Exists(log_file_name) Then
                    Using file = New StreamWriter(New FileStream(log_file_name, FileMode.Create, FileAccess.Write))
                        file.WriteLine(msg)
                    End Using
                Else
                    Dim oFile As New FileInfo(log_file_name)
                    Dim nLen As Long = oFile.Length
                    ' Once the file exceeds 5,000,000 bytes, it is renamed with a _yyyyMMdd_HHmmss
                    ' suffix (a time of 14:05:09 gives 140509 in the last part), and a new file is
                    ' started with this line.
                    If nLen > 5000000 Then  ' 5 Megabyte log file
                        File.Move(log_file_name, log_file_name & "_" & dt.ToString("yyyyMMdd_HHmmss"))
                        Using file = New StreamWriter(New FileStream(log_file_name, FileMode.Create, FileAccess.Write))
                            file.WriteLine(msg)
                        End Using
                    Else
                        Using file = New StreamWriter(New FileStream(log_file_name, FileMode.Open, FileAccess.Write))
                            file.BaseStream.Seek(0, SeekOrigin.End)
                            file.WriteLine(msg)
                        End Using
                    End If
                End If
            Catch ex As System.Exception
            End Try
        End SyncLock
    End Sub
#End Region

#Region "Cleanup"
    ''' <summary>
    ''' Reads one INI value into a 1024-character buffer filled with spaces, and keeps only the nLen
    ''' characters the API reports, dropping the padding. A missing key yields DefaultValue, and
    ''' longer values are cut to fit the buffer.
    ''' </summary>
    Private Shared Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal DefaultValue As String) As String
        Dim sResult As String
        Dim nLen As Integer
        Dim sBuffer As String = Space(1024)
        nLen = GetPrivateProfileString(SectionName, KeyName, DefaultValue, sBuffer, sBuffer.Length, INIPath)
        If nLen > 0 Then
            sResult = sBuffer.Substring(0, nLen)
        Else
            sResult = ""
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' Reads Common/Kill from smadardb.ini in the startup folder. Only the exact, case-sensitive
    ''' text False returns False, so a missing file, a missing key or any other value returns True.
    ''' </summary>
    Public Shared Function GetKill() As Boolean
        Dim sIniFile As String = System.Windows.Forms.Application.StartupPath & "\smadardb.ini"
        Dim sKill As String = INIRead(sIniFile, "Common", "Kill", "")
        If sKill = "False" Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Disposes the reader, then the command, then the connection, skipping any argument that is
    ''' Nothing. It does nothing at all when GetKill returns False.
    ''' </summary>
    Public Shared Sub Cleanup(ByVal dataReader As IDataReader, ByVal dbCommand As IDbCommand, ByVal dbConnection As IDbConnection)
        If Not GetKill() Then
            Exit Sub
        End If
        If Not IsNothing(dataReader) Then
            dataReader.Dispose()
        End If
        If Not IsNothing(dbCommand) Then
            dbCommand.Dispose()
        End If
        If Not IsNothing(dbConnection) Then
            dbConnection.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Releases the COM wrapper, clears the caller's variable through ByRef and forces a garbage
    ''' collection. An object that is not a COM object makes ReleaseComObject throw; that is logged
    ''' through LogInfo, and the reference is left set.
    ''' </summary>
    Public Shared Sub KillObject(ByRef oMyObject As Object)
        If oMyObject Is Nothing Then
            Exit Sub
        End If
        Try
            Marshal.ReleaseComObject(oMyObject)
            oMyObject = Nothing
            GC.Collect()
        Catch ex As Exception
            LogInfo(ex)
        End Try
    End Sub
#End Region

#Region "UI"
    ''' <summary>
    ''' The UI API throws when a UID is not found. These lookups catch that and return Nothing, so
    ''' callers must test the result.
    ''' </summary>
    Public Shared Function GetForm(ByVal UniqueID As String, ByRef oApp As SAPbouiCOM.Application) As SAPbouiCOM.Form
        Try
            Return oApp.Forms.Item(UniqueID)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same pattern, searching only the Items collection of the given form.
    ''' </summary>
    Public Shared Function GetFormItem(ByVal UniqueID As String, ByRef oForm As SAPbouiCOM.Form) As SAPbouiCOM.Item
        Try
            Return oForm.Items.Item(UniqueID)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same pattern, searching the given form's Menu collection.
    ''' </summary>
    Public Shared Function GetFormMenuItem(ByVal UniqueID As String, ByRef oForm As SAPbouiCOM.Form) As SAPbouiCOM.MenuItem
        Try
            Return oForm.Menu.Item(UniqueID)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
#End Region

End Class
End Namespace
