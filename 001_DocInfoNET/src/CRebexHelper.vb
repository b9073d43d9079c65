' Converts e-mail messages loaded with Rebex Mail into other document formats and reports how many
' attachments a message carries. Each public entry point goes through ProcessFile, which records
' the log path, loads the message and hands it to a private worker picked by AddressOf. For
' conversion, a cleaned copy of the message is saved as an MHT file in the helper folder. A
' plain-text header block is built from the original message, and both are passed to CWordHelper
' for the final format. Attachments can then be saved to the output folder.
Imports System
Imports System.Runtime.InteropServices
Imports Rebex.Mail
Imports System.Text

Public Class CRebexHelper
    ''' <summary>
    ''' Overwritten at the start of every ProcessFile call, so OpenFile, SaveMesssageAsMHT and
    ''' ReadMessageHeader log to the path of the most recent call.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Folder that receives the intermediate MHT files built by SaveMesssageAsPDF.
    ''' </summary>
    Private m_sHelperFolder As String = Nothing
    ''' <summary>
    ''' Does the final conversion of the MHT file once SaveMesssageAsPDF has prepared it.
    ''' </summary>
    Private m_WordHelper As CWordHelper = Nothing
    Public Sub New(ByVal sHelperFolder As String, ByVal wordHelper As CWordHelper)
        m_sHelperFolder = sHelperFolder
        m_WordHelper = wordHelper
    End Sub

    ''' <summary>
    ''' Only clears the caller's reference through ByRef; no other release of the message happens
    ''' here.
    ''' </summary>
    Private Sub CloseDoc(ByRef rebexMailDoc As MailMessage)
        Try
            rebexMailDoc = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' On a load failure the reference still points at the new, unloaded message, but ProcessFile
    ''' returns before using it.
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, _
        ByRef rebexMailDoc As MailMessage) As [ERetCode]
        Try
            rebexMailDoc = New MailMessage()
            rebexMailDoc.Load(sFile)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileLoadingFailed
        End Try
        Return ERetCode.rc_Ok
    End Function
    ''' <summary>
    ''' Shared pipeline for both public calls: set the log path, load dataExchange.sFile, run the
    ''' worker, drop the reference. If loading fails, fpf is never called and the load error code is
    ''' returned.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As IDocInfo.CDataExchange, _
            ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        Dim ret As ERetCode = ERetCode.rc_UndefinedError
        m_sLogFilePath = dataExchange.sLogFilePath

        Dim rebexMailDoc As MailMessage = Nothing
        ret = OpenFile(dataExchange.sFile, rebexMailDoc)
        If ret <> ERetCode.rc_Ok Then
            Return ret
        End If

        ret = fpf(rebexMailDoc, dataExchange)
        CloseDoc(rebexMailDoc)
        Return ret
    End Function
    ''' <summary>
    ''' Takes the message late-bound as Object so it fits the worker delegate; any failure,
    ''' including a missing Attachments member, is logged and reported as rc_UndefinedError.
    ''' </summary>
    Private Function GetAttachmentsQuantity( _
            ByVal rebexMailDoc As Object, _
            ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Dim ret As ERetCode = ERetCode.rc_UndefinedError
        Try
            dataExchange.nAttachmentsQty = rebexMailDoc.Attachments.Count()
            ret = ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "CRebexHelper::GetAttachmentsQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            ret = ERetCode.rc_UndefinedError
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Escapes the five HTML-special characters so plain body text can be wrapped in a pre block.
    ''' Characters at 256 and above are copied unchanged. A Nothing input gives Nothing back.
    ''' </summary>
    Private Function HtmlEncode(ByVal s As String) As String
        If IsNothing(s) Then
            Return Nothing
        End If
        Dim sb As StringBuilder = _
                    New StringBuilder(Convert.ToInt32(s.Length * 1.2 + 4))
        For Each ch As Char In s
            Select Case ch
                Case "<"c
                    sb.Append("&lt;")
                Case ">"c
                    sb.Append("&gt;")
                Case """"c
                    sb.Append("&quot;")
                Case "'"c
                    sb.Append("&#39;")
                Case "&"c
                    sb.Append("&amp;")
                Case Else
                    ' Characters 160 to 255 become numeric references, e.g. 'é' (233) becomes
                    ' "&#233;".
                    If ch >= Convert.ToChar(160) _
                            And ch < Convert.ToChar(256) Then
                        sb.Append("&#")
                        sb.Append(Convert.ToInt16(ch). _
                                ToString(System.Globalization. _
                                CultureInfo.InvariantCulture))
                        sb.Append(";")
                    Else
                        sb.Append(ch)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds an HTML-only copy of the message: signature removed, content decrypted where
    ''' possible, attachments and non-HTML views dropped, headers cleared. It returns
    ''' rc_UnsupportedEncoding when an encrypted message cannot be decrypted.
    ''' </summary>
    Private Function SaveMesssageAsMHT(ByVal rebexMailDoc As MailMessage, _
            ByVal sMHTFile As String) As ERetCode
        Try
            ' All changes go to the clone, because SaveMesssageAsPDF and ExtractAttachments still
            ' read headers and attachments from rebexMailDoc afterwards.
            Dim saveMailMessage As MailMessage = rebexMailDoc.Clone()
            If saveMailMessage.IsSigned Then
                saveMailMessage.RemoveSignature()
            End If

            If saveMailMessage.IsEncrypted Then
                If saveMailMessage.CanDecrypt Then
                    saveMailMessage.Decrypt()
                Else
                    Return ERetCode.rc_UnsupportedEncoding
                End If
            End If

            ' Strip attachments.
            While saveMailMessage.Attachments.Count > 0
                saveMailMessage.Attachments.RemoveAt(0)
            End While

            ' Create HTML code for Text parts.
            If Not saveMailMessage.HasBodyHtml AndAlso _
                saveMailMessage.HasBodyText Then
                ' A text-only body becomes HTML so the view filter below keeps it instead of
                ' dropping it.
                saveMailMessage.BodyHtml = "<pre>" _
                    + HtmlEncode(saveMailMessage.BodyText) + "</pre>"
            End If

            Dim iViewNr As Integer = 0
            ' The index advances only when a view is kept, because RemoveAt shifts the next view
            ' into the same slot. For example, views [text/plain, text/html]: index 0 is removed,
            ' html moves to 0 and is kept, index becomes 1 and the loop ends.
            While iViewNr <= (saveMailMessage.AlternateViews.Count - 1)
                Dim mediaType As String = _
                    saveMailMessage.AlternateViews(iViewNr).ContentType.MediaType
                If "text/html" = mediaType Then
                    iViewNr = iViewNr + 1
                Else
                    saveMailMessage.AlternateViews.RemoveAt(iViewNr)
                End If
            End While
            ' If the mail does not have HTML body, make sure we start
            ' the regeneration with some HTML code.
            If saveMailMessage.AlternateViews.Count = 0 Then
                saveMailMessage.BodyHtml = " "
            End If
            ' Headers are removed from the MHT; SaveMesssageAsPDF passes them to the converter
            ' separately as a text block built by ReadMessageHeader.
            saveMailMessage.Headers.Clear()
            saveMailMessage.Save(sMHTFile)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper::SaveMesssageAsPDF('" & sMHTFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileConvertingFailed
        End Try
        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' Joins a late-bound collection's items with "; ", e.g. two addresses give "a; b". Nothing or
    ''' an empty collection gives "", which callers use to skip the line.
    ''' </summary>
    Public Function MsgItem2String(ByRef item As Object) As String
        Dim to_s As String = ""
        If Not IsNothing(item) Then
            Dim n As Object = item.Count
            For j As Object = 0 To n - 1
                to_s = to_s & item.Item(j).ToString()
                If j < n - 1 Then
                    to_s = to_s & "; "
                End If
            Next
        End If
        Return to_s
    End Function

    ''' <summary>
    ''' Builds "Name: value" lines for From, Sent, To, Cc, Bcc and Subject, skipping empty ones,
    ''' then an Attachments line. A final CrLf ends the attachments line, or adds a blank line when
    ''' there are no attachments. For example, one attachment a.pdf ends the block with
    ''' "Attachments: a.pdf" plus CrLf.
    ''' </summary>
    Private Function ReadMessageHeader(ByVal rebexMailDoc As MailMessage, _
            ByRef sHeaderText As String) As ERetCode
        sHeaderText = ""
        Try
            Dim from_s As String = MsgItem2String(rebexMailDoc.From)
            If from_s.Length > 0 Then
                sHeaderText = sHeaderText & "From: " & from_s & vbCrLf
            End If

            If Not IsNothing(rebexMailDoc.Date) Then
                ' Converted to local time and formatted with the current culture's long date and
                ' short time.
                Dim dt As DateTime = rebexMailDoc.Date.LocalTime
                Dim sent_s As String = dt.ToLongDateString() & _
                    ", " & dt.ToShortTimeString()
                If sent_s.Length > 0 Then
                    sHeaderText = sHeaderText & "Sent: " & sent_s & vbCrLf
                End If
            End If

            Dim to_s As String = MsgItem2String(rebexMailDoc.To)
            If to_s.Length > 0 Then
                sHeaderText = sHeaderText & "To: " & to_s & vbCrLf
            End If

            Dim CC_s As String = MsgItem2String(rebexMailDoc.CC)
            If CC_s.Length > 0 Then
                sHeaderText = sHeaderText & "Cc: " & CC_s & vbCrLf
            End If

            Dim bcc_s As String = MsgItem2String(rebexMailDoc.Bcc)
            If bcc_s.Length > 0 Then
                sHeaderText = sHeaderText & "Bcc: " & bcc_s & vbCrLf
            End If

            If Not IsNothing(rebexMailDoc.Subject) Then
                If rebexMailDoc.Subject.Length > 0 Then
                    sHeaderText = sHeaderText & "Subject: " & rebexMailDoc.Subject & vbCrLf
                End If
            End If

            Dim nAttachCount As Integer = rebexMailDoc.Attachments.Count()
            If nAttachCount > 0 Then
                sHeaderText = sHeaderText & "Attachments: "
            End If
            For i As Integer = 0 To nAttachCount - 1
                Dim attachmentItem As Attachment = rebexMailDoc.Attachments(i)
                sHeaderText = sHeaderText & attachmentItem.DisplayName
                If i < nAttachCount - 1 Then
                    sHeaderText = sHeaderText & "; "
                End If
            Next
            If sHeaderText.Length > 0 Then
                sHeaderText = sHeaderText & vbCrLf
            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper::ReadMessageHeader() throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileLoadingFailed
        End Try

        Return ERetCode.rc_Ok
    End Function

    Private Function SaveMesssageAsPDF(ByVal rebexMailDoc As MailMessage,
            ByVal dataExchange As IDocInfo.Convert_DataExchange) As ERetCode
        ' The output type must map to a known extension before any file is written.
        If IsNothing(CDIHelper.FileType2Ext(dataExchange.outFileType)) Then
            Return ERetCode.rc_UnsupportedFileType
        End If
        ' The MHT file is named after the source file plus ".mht" and made unique so repeated
        ' conversions don't collide.
        Dim sMHTFile As String = CFileTools2.CombinePath(m_sHelperFolder,
                CFileTools2.GetFileName(dataExchange.sFile) & ".mht")
        sMHTFile = CFileTools2.CreateUnicueFileName(sMHTFile, False)
        Dim ret As ERetCode = SaveMesssageAsMHT(rebexMailDoc, sMHTFile)
        If ret <> ERetCode.rc_Ok Then
            Return ret
        End If
        ' A copy of dataExchange is made so that its sFile can point at the MHT file while the
        ' caller's object keeps the original path.
        Dim _dataExchange As IDocInfo.Convert_DataExchange = New IDocInfo.Convert_DataExchange(dataExchange)
        _dataExchange.sFile = sMHTFile
        ret = ReadMessageHeader(rebexMailDoc, _dataExchange._sMessageHeader)
        If ret <> ERetCode.rc_Ok Then
            Return ret
        End If
        ' The Word helper's result code is returned as is.
        Return m_WordHelper.ConvertFile(_dataExchange)
    End Function

    ''' <summary>
    ''' Does nothing unless bExtractAttachments is set. Names are cleaned by ClearFileName and made
    ''' unique in sOutFolder. An exception stops the loop; files already saved stay on disk.
    ''' </summary>
    Private Function ExtractAttachments(ByVal rebexMailDoc As Object, _
        ByVal dataExchange As IDocInfo.Convert_DataExchange) As ERetCode
        If False = dataExchange.bExtractAttachments Then
            Return ERetCode.rc_Ok
        End If
        Try
            For Each attach As Object In rebexMailDoc.Attachments
                Dim sAttachmentFile As String = CFileTools2.CombinePath _
                    (dataExchange.sOutFolder, CFileTools2.ClearFileName(attach.DisplayName()))
                sAttachmentFile = CFileTools2.CreateUnicueFileName(sAttachmentFile, True)
                attach.Save(sAttachmentFile)
            Next
        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, _
                "CRebexHelper::ExtractAttachments('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileConvertingFailed
        End Try
        Return ERetCode.rc_Ok
    End Function

    Private Function ConvertFile(ByVal rebexMailDoc As Object, _
            ByRef dataExchange As IDocInfo.Convert_DataExchange) As ERetCode
        Dim ret As ERetCode = ERetCode.rc_UndefinedError
        Try
            ' docx, pdf, pdfa and xps all take the same MHT-then-Word route; every other target is
            ' rejected.
            Select Case dataExchange.outFileType
                Case IDocInfo.EFileType.docx,
                     IDocInfo.EFileType.pdf,
                     IDocInfo.EFileType.pdfa,
                     IDocInfo.EFileType.xps
                    ret = SaveMesssageAsPDF(rebexMailDoc, dataExchange)
                Case Else
                    ret = ERetCode.rc_UnsupportedFileType
            End Select
        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, _
                "CRebexHelper::ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            ret = ERetCode.rc_FileConvertingFailed
        End Try
        If ret <> ERetCode.rc_Ok Then
            Return ret
        End If
        ' Attachments are saved only after the main conversion returned rc_Ok.
        ret = ExtractAttachments(rebexMailDoc, dataExchange)
        Return ret
    End Function
    Public Function GetAttachmentsQuantity( _
        ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        ' AddressOf binds the private overload whose parameters fit CCOMHelper.FileProcessingFunc,
        ' not this public one.
        Return ProcessFile(dataExchange, AddressOf GetAttachmentsQuantity)
    End Function
    Public Function ConvertFile(ByRef dataExchange As IDocInfo.Convert_DataExchange) As ERetCode
        Return ProcessFile(dataExchange, AddressOf ConvertFile)
    End Function
End Class
