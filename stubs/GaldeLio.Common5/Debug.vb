' Stand-in for the maker's debug library: levels, the debug log and its entry points.
' Output goes to CommonShared.DebugLogFilePath, and only while the debug mode is on.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports GaldeLio.Common5

Namespace Global.GaldeLio.Common5
    Public Enum DebugMode
        Off
        Normal
        Maximum
    End Enum

    Public Enum DebugIndent
        None
    End Enum

    ''' <summary>Settings that each library of the maker's keeps; the stand-ins share one log.</summary>
    Public Class CommonShared
        Public Shared Property DebugLogFilePath As String = ""

        ''' <summary>The stand-ins have no log of their own: ___BRDebug.DebugMode rules them all.</summary>
        Public Shared Sub SetDebugMode(libraryName As String, mode As DebugMode)
        End Sub
    End Class
End Namespace

''' <summary>
''' In the global namespace, so that VB finds the value DebugMode here before the enum type of the
''' same name that the imports bring.
''' </summary>
Namespace Global
Public Module ___BRDebug
    Private ReadOnly _WriteLock As New Object

    Public Property DebugMode As GaldeLio.Common5.DebugMode = DebugMode.Off

    Public ReadOnly Property DebugEnabled As Boolean
        Get
            Return DebugMode <> DebugMode.Off
        End Get
    End Property

    ''' <summary>/Debug on the command line turns the log on, /DebugMax logs everything.</summary>
    Public Sub InitDebug(commandLineArgs As List(Of String))
        For Each arg In commandLineArgs
            If arg.Equals("/Debug", StringComparison.OrdinalIgnoreCase) Then DebugMode = DebugMode.Normal
            If arg.Equals("/DebugMax", StringComparison.OrdinalIgnoreCase) Then DebugMode = DebugMode.Maximum
        Next
    End Sub

    Public Function BuildDebugLogFilePath() As String
        Return Path.Combine(Path.GetTempPath(), Process.GetCurrentProcess().ProcessName & "-debug.log")
    End Function

    ''' <summary>The stand-in keeps a single log file: there is nothing to clean up.</summary>
    Public Function CleanupAsync() As Task
        Return Task.CompletedTask
    End Function

    <Extension>
    Public Sub EnterMethod2(level As GaldeLio.Common5.DebugMode, note As String, <CallerMemberName> Optional memberName As String = "", <CallerFilePath> Optional filePath As String = "", <CallerLineNumber> Optional lineNumber As Integer = 0)
        Write(level, $"Enter {memberName} ({Path.GetFileName(filePath)}:{lineNumber}) {note}")
    End Sub

    <Extension>
    Public Sub ExitMethod2(level As GaldeLio.Common5.DebugMode, note As String, <CallerMemberName> Optional memberName As String = "", <CallerFilePath> Optional filePath As String = "", <CallerLineNumber> Optional lineNumber As Integer = 0)
        Write(level, $"Exit {memberName} ({Path.GetFileName(filePath)}:{lineNumber}) {note}")
    End Sub

    Public Sub EnterMethod(Optional note As String = "", <CallerMemberName> Optional memberName As String = "")
        Write(DebugMode.Normal, $"Enter {memberName} {note}")
    End Sub

    Public Sub ExitMethod(Optional note As String = "", <CallerMemberName> Optional memberName As String = "")
        Write(DebugMode.Normal, $"Exit {memberName} {note}")
    End Sub

    Public Sub ExitMethod(level As GaldeLio.Common5.DebugMode, note As String, <CallerMemberName> Optional memberName As String = "")
        Write(level, $"Exit {memberName} {note}")
    End Sub

    Public Sub Append(text As String, level As GaldeLio.Common5.DebugMode, indent As GaldeLio.Common5.DebugIndent)
        Write(level, text)
    End Sub

    ''' <summary>Errors are logged; the stand-in shows no message, whatever silentMode says.</summary>
    Public Sub ReportError(whatWasHappening As String, ex As Exception, silentMode As Boolean)
        Write(DebugMode.Normal, $"Error {whatWasHappening}: {ex}")
    End Sub

    Public Sub ReportError(owner As Object, whatWasHappening As String, ex As Exception, silentMode As Boolean, includeStack As Boolean)
        Write(DebugMode.Normal, $"Error {whatWasHappening}: {If(includeStack, ex.ToString(), ex.Message)}")
    End Sub

    Private Sub Write(level As GaldeLio.Common5.DebugMode, text As String)
        If level = DebugMode.Off OrElse level > DebugMode OrElse String.IsNullOrEmpty(CommonShared.DebugLogFilePath) Then Return
        SyncLock _WriteLock
            File.AppendAllText(CommonShared.DebugLogFilePath, $"{Date.Now:yyyy-MM-dd HH:mm:ss.fff} {text}{Environment.NewLine}")
        End SyncLock
    End Sub
End Module
End Namespace
