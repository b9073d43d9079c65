' Stands in for the paid mail library whose namespace this is: a message's attachments and body
' views, kept as MimeKit parts together with the multipart that holds them.
Imports System.IO
Imports MimeKit

Namespace Rebex.Mail
    ''' <summary>
    ''' A part of a message and the multipart holding it (Nothing when it is the message body).
    ''' </summary>
    Public MustInherit Class MailItem
        Friend m_oEntity As MimeEntity
        Friend m_oParent As Multipart

        Friend Sub New(ByVal oEntity As MimeEntity, ByVal oParent As Multipart)
            m_oEntity = oEntity
            m_oParent = oParent
        End Sub
    End Class

    ''' <summary>
    ''' Views or attachments found in a message; RemoveAt takes the part out of the message.
    ''' </summary>
    Public Class MailItemCollection(Of T As MailItem)
        Inherits System.Collections.ObjectModel.Collection(Of T)
        Private m_oOwner As MailMessage

        Friend Sub New(ByVal oOwner As MailMessage)
            m_oOwner = oOwner
        End Sub

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            m_oOwner.Replace(Me(index).m_oEntity, Nothing, Me(index).m_oParent)
            MyBase.RemoveItem(index)
        End Sub
    End Class

    Public Class Attachment
        Inherits MailItem

        Friend Sub New(ByVal oEntity As MimeEntity, ByVal oParent As Multipart)
            MyBase.New(oEntity, oParent)
        End Sub

        ''' <summary>
        ''' The file name the part carries; an attached message without one is named by its subject.
        ''' </summary>
        Public ReadOnly Property DisplayName As String
            Get
                Dim sName As String = If(m_oEntity.ContentDisposition?.FileName, m_oEntity.ContentType.Name)
                If sName Is Nothing AndAlso TypeOf m_oEntity Is MessagePart Then
                    sName = DirectCast(m_oEntity, MessagePart).Message.Subject & ".eml"
                End If
                Return sName
            End Get
        End Property

        ''' <summary>
        ''' Writes the decoded content (an attached message as MIME).
        ''' </summary>
        Public Sub Save(ByVal sFile As String)
            If TypeOf m_oEntity Is MessagePart Then
                DirectCast(m_oEntity, MessagePart).Message.WriteTo(sFile)
            Else
                Using oStream As Stream = File.Create(sFile)
                    DirectCast(m_oEntity, MimePart).Content.DecodeTo(oStream)
                End Using
            End If
        End Sub
    End Class

    Public Class AlternateView
        Inherits MailItem

        Friend Sub New(ByVal oEntity As MimeEntity, ByVal oParent As Multipart)
            MyBase.New(oEntity, oParent)
        End Sub

        Public ReadOnly Property ContentType As System.Net.Mime.ContentType
            Get
                Return New System.Net.Mime.ContentType(m_oEntity.ContentType.MimeType)
            End Get
        End Property
    End Class
End Namespace
