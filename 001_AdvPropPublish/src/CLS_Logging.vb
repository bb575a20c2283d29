Option Explicit On

''' <summary>
''' Importance of a log line; a line is written when its level is not above LoggingLevelMax.
''' </summary>
Public Enum E_LogLevel As Integer
    Always = 0
    Info = 1
    Details = 2
    Steps = 3
    Values = 4
    Debug = 5
End Enum

''' <summary>
''' Text-file log of the tool. LoggingLevelMax 0 writes nothing; otherwise lines up to that level
''' are appended to LoggingFilename as "time module text", indented by IndentLog/UnindentLog.
''' </summary>
Public Class CLS_Logging

    Public Enum LogMethod As Integer
        NoLogging = 0
        LogToTextfile = 1
    End Enum

    Public LoggingMethod As LogMethod = LogMethod.NoLogging
    Public LoggingFilename As String = ""
    ''' <summary>Current indentation depth of the written lines.</summary>
    Public LoggingLevel As Integer = 0
    Public LoggingLevelMax As Integer = 0
    ''' <summary>Module tag used by the WriteLog forms without a module.</summary>
    Public LoggingModule As String = ""

    Private ReadOnly Property IsActive As Boolean
        Get
            Return LoggingMethod = LogMethod.LogToTextfile AndAlso LoggingLevelMax > 0 AndAlso LoggingFilename <> ""
        End Get
    End Property

    Public Sub KillLog()
        If LoggingFilename <> "" AndAlso IO.File.Exists(LoggingFilename) Then IO.File.Delete(LoggingFilename)
    End Sub

    Public Sub StartLog(ByVal Header As String)
        LoggingLevel = 0
        WriteLine("LOG ", 0, "Start " & Now.ToString("yyyy-MM-dd HH:mm:ss") & vbNewLine & Header)
    End Sub

    Public Sub IndentLog()
        LoggingLevel += 1
    End Sub

    Public Sub UnindentLog()
        If LoggingLevel > 0 Then LoggingLevel -= 1
    End Sub

    Public Sub WriteLog(ByVal LogModule As String, ByVal LogLineType As Integer, ByVal strClassEL As String)
        WriteLine(LogModule, LogLineType, strClassEL)
    End Sub

    Public Sub WriteLog(ByVal LogModule As String, ByVal LogLineType As Integer, Optional ByVal Indent As Integer = 0, Optional ByVal strClassEL As String = "")
        WriteLine(LogModule, LogLineType, New String(" "c, 2 * Indent) & strClassEL)
    End Sub

    Public Sub WriteLog(ByVal LogModule As String, ByVal strClassEL As String)
        WriteLine(LogModule, 0, strClassEL)
    End Sub

    Public Sub WriteLog(ByVal LogLineType As Integer, ByVal strClassEL As String)
        WriteLine(LoggingModule, LogLineType, strClassEL)
    End Sub

    Private Sub WriteLine(ByVal LogModule As String, ByVal LogLineType As Integer, ByVal Text As String)
        If Not IsActive OrElse LogLineType > LoggingLevelMax Then Exit Sub
        Try
            IO.File.AppendAllText(LoggingFilename, Now.ToString("HH:mm:ss.fff") & " " & LogModule & " " &
                                  New String(" "c, 2 * LoggingLevel) & Text & vbNewLine)
        Catch ex As Exception
        End Try
    End Sub

End Class
