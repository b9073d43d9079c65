' Stand-in for the COM server "Outlook.Application": Session.OpenSharedItem reads a message file (MIME
' .eml through MimeKit, Outlook .msg through MsgReader) and SaveAs(path, olDOC) writes it as the text
' (header lines, then the body) that the Word stand-in opens.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("Outlook.Application")>
Public Class COutlookApplication
    Public ReadOnly Property Version As String = "16.0"
    Public ReadOnly Property Session As New COutlookNameSpace()

    Public Sub Quit()
    End Sub
End Class

Public Class COutlookNameSpace
    Public Function OpenSharedItem(ByVal Path As String) As COutlookMailItem
        If IO.Path.GetExtension(Path).ToLower() = ".msg" Then
            Using oMsg As New MsgReader.Outlook.Storage.Message(Path)
                Return New COutlookMailItem(oMsg.GetEmailSenderRfc822Format(), oMsg.GetEmailRecipientsRfc822Format(MsgReader.Outlook.RecipientType.To), _
                    oMsg.GetEmailRecipientsRfc822Format(MsgReader.Outlook.RecipientType.Cc), oMsg.Subject, _
                    If(oMsg.SentOn.HasValue, oMsg.SentOn.Value.ToString(), ""), If(oMsg.BodyText, CHostDocument.HtmlToText(If(oMsg.BodyHtml, ""))))
            End Using
        End If
        Dim oMessage As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(Path)
        Return New COutlookMailItem(oMessage.From.ToString(), oMessage.To.ToString(), oMessage.Cc.ToString(), oMessage.Subject, _
            oMessage.Date.ToString(), If(oMessage.TextBody, CHostDocument.HtmlToText(If(oMessage.HtmlBody, ""))))
    End Function
End Class

Public Class COutlookMailItem
    Private ReadOnly m_sText As String

    Friend Sub New(ByVal sFrom As String, ByVal sTo As String, ByVal sCc As String, ByVal sSubject As String, ByVal sSent As String, ByVal sBody As String)
        m_sText = "From: " & sFrom & vbCrLf & "Sent: " & sSent & vbCrLf & "To: " & sTo & vbCrLf & _
            If(String.IsNullOrEmpty(sCc), "", "Cc: " & sCc & vbCrLf) & "Subject: " & sSubject & vbCrLf & vbCrLf & sBody
    End Sub

    ''' <summary>
    ''' Type 4 (olDOC) is the only format written: the message as text.
    ''' </summary>
    Public Sub SaveAs(ByVal Path As String, Optional ByVal Type As Object = Nothing)
        If Not CHostDocument.IsGiven(Type) OrElse CInt(Type) <> 4 Then Throw New NotSupportedException("Only olDOC is written.")
        File.WriteAllText(Path, m_sText)
    End Sub

    Public Sub Close(ByVal SaveMode As Integer)
    End Sub
End Class
