''' <summary>
''' Appends log lines to a file. Each call opens the file, writes the message as one UTF-8 line
''' indented two spaces and closes it again, and write failures are silently swallowed. The wrappers
''' mark messages up as HTML spans: a timestamp for spanned messages and a red or yellow background
''' for errors and warnings. MakeLoggingReady refuses Nothing, "no" or "*" as the log path and
''' otherwise creates the log folder.
''' </summary>
Public Class CLogging

    Public Shared Sub _Log(ByVal logMessage As String, ByVal w As System.IO.TextWriter)
        w.WriteLine("  {0}", logMessage)
    End Sub

    Public Shared Sub MsgToConsole(ByVal msg As String)
        Console.WriteLine(msg)
    End Sub

    Public Shared Sub TextMsgToLog(ByRef sLogFilePath As String, ByRef msg As String)
        Try
            ' Create a writer and open the file:
            Using w As System.IO.StreamWriter = New System.IO.StreamWriter(sLogFilePath, True, System.Text.Encoding.UTF8)
                _Log(msg, w)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub SpannedMsgToLog(ByRef sLogFilePath As String, ByRef msg As String)
        Dim sMsg As String = "<span>" & msg & " (" & Now.ToLocalTime.ToString & ")</span>"
        TextMsgToLog(sLogFilePath, sMsg)
    End Sub

    Public Shared Sub ErrorMsgToLog(ByRef sLogFilePath As String, ByRef msg As String)
        Dim sMsg As String = "<span style=""background-color:#ff0000;color:#FFFFFF;"">" & msg & "</span>"
        TextMsgToLog(sLogFilePath, sMsg)
    End Sub

    Public Shared Sub WarningMsgToLog(ByRef sLogFilePath As String, ByRef msg As String)
        Dim sMsg As String = "<span style=""background-color:#ffff00;color:#000000;"">" & msg & "</span>"
        TextMsgToLog(sLogFilePath, sMsg)
    End Sub

    Public Shared Function MakeLoggingReady(ByRef sLogFilePath As String, ByRef sLogDir As String) As Boolean
        If IsNothing(sLogFilePath) Then
            Return False
        End If
        If sLogFilePath = "no" Or sLogFilePath = "*" Then
            Return False
        End If
        Try
            CFileTools2.CreateFolder(sLogDir)
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

End Class
