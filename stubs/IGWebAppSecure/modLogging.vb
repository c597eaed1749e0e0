' Stand-in for modLogging of the maker's IGWebAppSecure library: dated lines in a text file.
Imports System.IO

Public Module modLogging
    ''' <summary>The folder the log files go to.</summary>
    Public LogDir As String

    Public Enum SeverityLvl
        ErrorNotify
        DebugInfo
    End Enum

    ''' <summary>Appends a dated line to AppName.log in LogDir. There is no database log here.</summary>
    Public Sub Log(ByVal AppName As String, ByVal Text As String, Optional ByVal Severity As SeverityLvl = SeverityLvl.ErrorNotify, Optional ByVal ForceLogToTxtFile As Boolean = False, Optional ByVal ForceDoNotLogToDB As Boolean = False)
        File.AppendAllText(Path.Combine(If(LogDir, ""), AppName & ".log"), Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & Severity.ToString() & " " & Text & vbCrLf)
    End Sub
End Module
