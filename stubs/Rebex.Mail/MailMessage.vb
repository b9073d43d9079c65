' Stands in for the paid mail library whose namespace this is: the mail message that DocInfoNET's
' CRebexHelper loads, strips and saves. MIME (.eml, and the .mht it saves) is handed on to MimeKit;
' Outlook .msg files are read through MsgReader and turned into a MIME message.
Imports System.IO
Imports MimeKit
Imports MimeKit.Cryptography

Namespace Rebex.Mail
    ''' <summary>
    ''' A mail message held as a MimeKit message. Views and attachments are looked up in its part
    ''' tree on every call, so removing or adding them changes the tree that Save writes.
    ''' </summary>
    Public Class MailMessage
        ' An Outlook .msg is an OLE compound file; these are its first bytes.
        Private Shared ReadOnly s_abCompoundFile As Byte() = {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}
        Private m_oMessage As MimeMessage = New MimeMessage()

        Public Sub Load(ByVal sFile As String)
            Using oStream As Stream = File.OpenRead(sFile)
                Dim abHead(7) As Byte
                Dim nRead As Integer = oStream.Read(abHead, 0, abHead.Length)
                oStream.Position = 0
                If nRead = abHead.Length AndAlso abHead.SequenceEqual(s_abCompoundFile) Then
                    m_oMessage = MsgToMime(oStream)
                Else
                    m_oMessage = MimeMessage.Load(oStream)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Writes the message as MIME, e.g. the .mht archive CRebexHelper converts.
        ''' </summary>
        Public Sub Save(ByVal sFile As String)
            m_oMessage.WriteTo(sFile)
        End Sub

        Public Function Clone() As MailMessage
            Dim oStream As New MemoryStream()
            m_oMessage.WriteTo(oStream)
            oStream.Position = 0
            Return New MailMessage With {.m_oMessage = MimeMessage.Load(oStream)}
        End Function

        Public ReadOnly Property IsSigned As Boolean
            Get
                Return TypeOf m_oMessage.Body Is MultipartSigned OrElse IsPkcs7(SecureMimeType.SignedData)
            End Get
        End Property

        ''' <summary>
        ''' Keeps the signed content and drops the signature; an opaque PKCS#7 signature is opened to
        ''' reach its content.
        ''' </summary>
        Public Sub RemoveSignature()
            If TypeOf m_oMessage.Body Is MultipartSigned Then
                m_oMessage.Body = DirectCast(m_oMessage.Body, MultipartSigned)(0)
            ElseIf IsSigned Then
                Dim oContent As MimeEntity = Nothing
                Using oContext As New TemporarySecureMimeContext()
                    DirectCast(m_oMessage.Body, ApplicationPkcs7Mime).Verify(oContext, oContent)
                End Using
                m_oMessage.Body = oContent
            End If
        End Sub

        Public ReadOnly Property IsEncrypted As Boolean
            Get
                Return TypeOf m_oMessage.Body Is MultipartEncrypted OrElse _
                    IsPkcs7(SecureMimeType.EnvelopedData) OrElse IsPkcs7(SecureMimeType.AuthEnvelopedData)
            End Get
        End Property

        ''' <summary>
        ''' No private keys or certificate store are held here, so no encrypted message can be opened.
        ''' </summary>
        Public ReadOnly Property CanDecrypt As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub Decrypt()
            Throw New NotSupportedException("No private key is available to decrypt the message.")
        End Sub

        Private Function IsPkcs7(ByVal nType As SecureMimeType) As Boolean
            Dim oPkcs7 As ApplicationPkcs7Mime = TryCast(m_oMessage.Body, ApplicationPkcs7Mime)
            Return oPkcs7 IsNot Nothing AndAlso oPkcs7.SecureMimeType = nType
        End Function

        Public ReadOnly Property Headers As HeaderList
            Get
                Return m_oMessage.Headers
            End Get
        End Property

        Public ReadOnly Property From As InternetAddressList
            Get
                Return m_oMessage.From
            End Get
        End Property

        Public ReadOnly Property [To] As InternetAddressList
            Get
                Return m_oMessage.To
            End Get
        End Property

        Public ReadOnly Property CC As InternetAddressList
            Get
                Return m_oMessage.Cc
            End Get
        End Property

        Public ReadOnly Property Bcc As InternetAddressList
            Get
                Return m_oMessage.Bcc
            End Get
        End Property

        ''' <summary>
        ''' Nothing when the message has no Date header.
        ''' </summary>
        Public ReadOnly Property [Date] As MailDateTime
            Get
                If Not m_oMessage.Headers.Contains(HeaderId.Date) Then
                    Return Nothing
                End If
                Return New MailDateTime(m_oMessage.Date)
            End Get
        End Property

        Public ReadOnly Property Subject As String
            Get
                Return m_oMessage.Subject
            End Get
        End Property

        Public ReadOnly Property Attachments As MailItemCollection(Of Attachment)
            Get
                Dim oAttachments As New MailItemCollection(Of Attachment)(Me)
                Walk(m_oMessage.Body, Nothing, Nothing, oAttachments)
                Return oAttachments
            End Get
        End Property

        ''' <summary>
        ''' The body's text parts (text/plain, text/html, ...) that are not attachments.
        ''' </summary>
        Public ReadOnly Property AlternateViews As MailItemCollection(Of AlternateView)
            Get
                Dim oViews As New MailItemCollection(Of AlternateView)(Me)
                Walk(m_oMessage.Body, Nothing, oViews, Nothing)
                Return oViews
            End Get
        End Property

        ''' <summary>
        ''' Sorts the parts under oEntity into views and attachments, each with the multipart that holds
        ''' it. Signatures and encrypted content are neither.
        ''' </summary>
        Private Sub Walk(ByVal oEntity As MimeEntity, ByVal oParent As Multipart, _
                ByVal oViews As MailItemCollection(Of AlternateView), ByVal oAttachments As MailItemCollection(Of Attachment))
            If oEntity Is Nothing OrElse TypeOf oEntity Is MultipartEncrypted OrElse TypeOf oEntity Is ApplicationPkcs7Mime Then
                Return
            ElseIf TypeOf oEntity Is MultipartSigned Then
                Walk(DirectCast(oEntity, Multipart)(0), DirectCast(oEntity, Multipart), oViews, oAttachments)
            ElseIf TypeOf oEntity Is Multipart Then
                For Each oChild As MimeEntity In DirectCast(oEntity, Multipart)
                    Walk(oChild, DirectCast(oEntity, Multipart), oViews, oAttachments)
                Next
            ElseIf oEntity.IsAttachment OrElse TypeOf oEntity Is MessagePart Then
                If oAttachments IsNot Nothing Then oAttachments.Add(New Attachment(oEntity, oParent))
            ElseIf TypeOf oEntity Is TextPart Then
                If oViews IsNot Nothing Then oViews.Add(New AlternateView(oEntity, oParent))
            End If
        End Sub

        ''' <summary>
        ''' Puts oNew in oOld's place (oParent Nothing: the message body); oNew Nothing removes oOld.
        ''' </summary>
        Friend Sub Replace(ByVal oOld As MimeEntity, ByVal oNew As MimeEntity, ByVal oParent As Multipart)
            If oParent Is Nothing Then
                m_oMessage.Body = oNew
            ElseIf oNew Is Nothing Then
                oParent.Remove(oOld)
            Else
                oParent(oParent.IndexOf(oOld)) = oNew
            End If
        End Sub

        Private Function FindView(ByVal sMediaType As String) As AlternateView
            For Each oView As AlternateView In AlternateViews
                If oView.ContentType.MediaType = sMediaType Then
                    Return oView
                End If
            Next
            Return Nothing
        End Function

        Public ReadOnly Property HasBodyText As Boolean
            Get
                Return FindView("text/plain") IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property BodyText As String
            Get
                Dim oView As AlternateView = FindView("text/plain")
                Return If(oView Is Nothing, Nothing, DirectCast(oView.m_oEntity, TextPart).Text)
            End Get
        End Property

        Public ReadOnly Property HasBodyHtml As Boolean
            Get
                Return FindView("text/html") IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Setting it replaces the html view's text, or adds an html view as an alternative to the
        ''' other views (or as the body's first part when there are none).
        ''' </summary>
        Public WriteOnly Property BodyHtml As String
            Set(ByVal value As String)
                Dim oView As AlternateView = FindView("text/html")
                If oView IsNot Nothing Then
                    DirectCast(oView.m_oEntity, TextPart).Text = value
                    Return
                End If
                Dim oPart As New TextPart("html") With {.Text = value}
                Dim oViews As MailItemCollection(Of AlternateView) = AlternateViews
                If oViews.Count > 0 Then
                    Dim oFirst As AlternateView = oViews(0)
                    If oFirst.m_oParent IsNot Nothing AndAlso oFirst.m_oParent.ContentType.IsMimeType("multipart", "alternative") Then
                        oFirst.m_oParent.Add(oPart)
                    Else
                        Dim oAlternative As New Multipart("alternative")
                        Replace(oFirst.m_oEntity, oAlternative, oFirst.m_oParent)
                        oAlternative.Add(oFirst.m_oEntity)
                        oAlternative.Add(oPart)
                    End If
                ElseIf m_oMessage.Body Is Nothing Then
                    m_oMessage.Body = oPart
                ElseIf TypeOf m_oMessage.Body Is Multipart Then
                    DirectCast(m_oMessage.Body, Multipart).Insert(0, oPart)
                Else
                    m_oMessage.Body = New Multipart("mixed") From {oPart, m_oMessage.Body}
                End If
            End Set
        End Property

        ''' <summary>
        ''' Builds a MIME message from an Outlook .msg: sender, recipients, subject, sent date, text
        ''' and html bodies, attachments (attached messages as .msg files) and inline resources.
        ''' </summary>
        Private Shared Function MsgToMime(ByVal oStream As Stream) As MimeMessage
            Using oMsg As New MsgReader.Outlook.Storage.Message(oStream, FileAccess.Read, True)
                Dim oMessage As New MimeMessage()
                AddAddresses(oMessage.From, oMsg.GetEmailSenderRfc822Format())
                AddAddresses(oMessage.To, oMsg.GetEmailRecipientsRfc822Format(MsgReader.Outlook.RecipientType.To))
                AddAddresses(oMessage.Cc, oMsg.GetEmailRecipientsRfc822Format(MsgReader.Outlook.RecipientType.Cc))
                AddAddresses(oMessage.Bcc, oMsg.GetEmailRecipientsRfc822Format(MsgReader.Outlook.RecipientType.Bcc))
                oMessage.Subject = oMsg.Subject
                If oMsg.SentOn.HasValue Then
                    oMessage.Date = oMsg.SentOn.Value
                End If
                Dim oBuilder As New BodyBuilder() With {.TextBody = oMsg.BodyText, .HtmlBody = oMsg.BodyHtml}
                For Each oItem As Object In oMsg.Attachments
                    Dim oAttachment As MsgReader.Outlook.Storage.Attachment = TryCast(oItem, MsgReader.Outlook.Storage.Attachment)
                    If oAttachment Is Nothing Then
                        Dim oInner As MsgReader.Outlook.Storage.Message = DirectCast(oItem, MsgReader.Outlook.Storage.Message)
                        Dim oInnerStream As New MemoryStream()
                        oInner.Save(oInnerStream)
                        oBuilder.Attachments.Add(oInner.FileName, oInnerStream.ToArray())
                    ElseIf oAttachment.IsInline Then
                        oBuilder.LinkedResources.Add(oAttachment.FileName, oAttachment.Data).ContentId = oAttachment.ContentId
                    Else
                        oBuilder.Attachments.Add(oAttachment.FileName, oAttachment.Data)
                    End If
                Next
                oMessage.Body = oBuilder.ToMessageBody()
                Return oMessage
            End Using
        End Function

        Private Shared Sub AddAddresses(ByVal oList As InternetAddressList, ByVal sAddresses As String)
            Dim oParsed As InternetAddressList = Nothing
            If Not String.IsNullOrEmpty(sAddresses) AndAlso InternetAddressList.TryParse(sAddresses, oParsed) Then
                oList.AddRange(oParsed)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The message's Date header.
    ''' </summary>
    Public Class MailDateTime
        Private m_oDate As DateTimeOffset

        Friend Sub New(ByVal oDate As DateTimeOffset)
            m_oDate = oDate
        End Sub

        Public ReadOnly Property LocalTime As DateTime
            Get
                Return m_oDate.LocalDateTime
            End Get
        End Property
    End Class
End Namespace
