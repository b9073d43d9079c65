Public Class CABCFileReader
    Inherits CABCSignatureValidator
    Public m_Data As CABCHelperData = Nothing
    Public Sub New(ByRef data As CABCHelperData)
        m_Data = data
    End Sub

    ''' <summary>
    ''' Returns Nothing when the file is missing or cannot be opened. Each failure is logged through
    ''' m_Data.
    ''' </summary>
    Public Function ReadFile(ByVal sFile As String) As WebSupergoo.ABCpdf10.Doc
        If Not CFileTools2.IsFileExists(sFile) Then
            m_Data.ErrorMsgToLog("ReadFile() error: File '" & sFile & "' not found.")
            Return Nothing
        End If
        ' A zero-length file is only warned about, and reading still goes on.
        If CFileTools2.GetFileLength(sFile) = 0 Then
            m_Data.SpannedMsgToLog("ReadFile() warning: Length of file '" & sFile & "' = " & CFileTools2.GetFileLength(sFile).ToString)
        End If
        Dim RetDoc As WebSupergoo.ABCpdf10.Doc = Nothing
        ' Dispatch is by lower-cased extension only. Anything not listed, including PDF, goes
        ' through the password loop.
        Dim sAddInfo As String = CFileTools2.GetFileExt(sFile).ToLower
        Select Case sAddInfo
            Case ".htm", ".html", ".mht", ".mhtml"
                RetDoc = LoadHTML(sFile, 0)
            Case ".psd", ".pdd", ".emf", ".wmf", ".png", ".gif", ".tif", ".tiff", ".bmp", ".swf", ".jpg", ".jpeg", ".jpe"
                Dim img As New WebSupergoo.ABCpdf10.XImage()
                img.SetFile(sFile)
                RetDoc = New WebSupergoo.ABCpdf10.Doc()
                ' XImage frames are numbered from 1, and each frame becomes one page.
                For i As Integer = 1 To img.FrameCount
                    img.Frame = i
                    ' Pixels are converted to points as pixels * 72 / DPI. For example, 1200 px at
                    ' 300 DPI gives 288 pt. The size is set before AddPage, so each frame gets a
                    ' page of its own size.
                    RetDoc.MediaBox.Height = img.Height * 72 / img.VRes
                    RetDoc.MediaBox.Width = img.Width * 72 / img.HRes
                    RetDoc.Page = RetDoc.AddPage()
                    RetDoc.Rect.SetRect(RetDoc.MediaBox)
                    RetDoc.AddImageObject(img, True)
                Next i
                img.Clear()
                img.Dispose()
            Case ".zpl"
                Dim TmpDoc As String = Nothing
                Using smSource As IO.StreamReader = New IO.StreamReader(sFile, System.Text.Encoding.UTF8)
                    Dim Postdata As Byte() = System.Text.Encoding.UTF8.GetBytes(smSource.ReadToEnd())
                    ' The label code is posted over HTTP to an external rendering service, and the
                    ' PDF it returns is used. This needs network access.
                    Dim request As Net.HttpWebRequest = DirectCast(Net.WebRequest.Create("http://api.labelary.com/v1/printers/8dpmm/labels/4x6/0/"), Net.HttpWebRequest)
                    request.Method = "POST"
                    request.Accept = "application/pdf"
                    request.ContentType = "application/x-www-form-urlencoded"
                    request.ContentLength = Postdata.Length
                    Dim newStream As IO.Stream = request.GetRequestStream()
                    newStream.Write(Postdata, 0, Postdata.Length)
                    newStream.Close()

                    Try
                        Dim response As IO.Stream = DirectCast(request.GetResponse(), Net.HttpWebResponse).GetResponseStream()
                        Dim sTmpPath As String = CFileTools2.CombinePath(m_Data.m_hlpVars.m_sHelperFolder, CFileTools2.GetFileName(sFile) & ".pdf")
                        TmpDoc = CFileTools2.CreateUnicueFileName(sTmpPath, False)
                        Dim FileStream As IO.Stream = IO.File.Create(TmpDoc)
                        response.CopyTo(FileStream)
                        response.Close()
                        FileStream.Close()
                    Catch swe As Net.WebException
                        m_Data.ErrorMsgToLog("ReadFile(" & sFile & ") error: " & swe.Status.ToString)
                    End Try
                End Using
                Dim xr As New WebSupergoo.ABCpdf10.XReadOptions()
                RetDoc = LoadDoc(TmpDoc, xr)
            Case ".txt", ".php", ".vbs", ".vb", ".cmd", ".bat", ".cpp", ".h", ".java"
                Dim sSource As String
                Dim sHtml As String
                Dim sHtmlFile As String
                ' The text is decoded with the detected encoding. The HTML is then written by
                ' StreamWriter, which defaults to UTF-8 and matches the meta charset from
                ' HtmlEncode.
                Using smSource As IO.StreamReader = New IO.StreamReader(sFile, GetFileEncoding(sFile))
                    sSource = smSource.ReadToEnd()
                    ' An empty file is replaced by one space so the page body has content.
                    If sSource.Length = 0 Then sSource = " "
                    sHtml = HtmlEncode(sSource)
                    Dim sTmpPath As String = CFileTools2.CombinePath(m_Data.m_hlpVars.m_sHelperFolder, CFileTools2.GetFileName("temp") & ".html")
                    sHtmlFile = CFileTools2.CreateUnicueFileName(sTmpPath, False)

                    Using stmHtml As IO.StreamWriter = New IO.StreamWriter(sHtmlFile)
                        stmHtml.Write(sHtml)
                    End Using
                    RetDoc = LoadHTML(sHtmlFile, 0)
                End Using
            Case ".ppt", ".pptx"
                Dim xr As New WebSupergoo.ABCpdf10.XReadOptions()
                RetDoc = LoadDoc(sFile, xr)
            Case Else
                Dim xr As New WebSupergoo.ABCpdf10.XReadOptions()
                xr.OpenPortfolios = False
                ' Passwords are tried in order and the first that opens the file wins. With an
                ' empty list, RetDoc stays Nothing and the file is logged as unreadable.
                For Each strPwd As String In m_Data.m_cmdSet.m_SrcPasswords
                    xr.Password = strPwd
                    RetDoc = LoadDoc(sFile, xr)
                    If Not IsNothing(RetDoc) Then
                        Exit For
                    End If
                Next
                If IsNothing(RetDoc) Then
                    m_Data.ErrorMsgToLog("ReadFile() error: Unable to open file '" & sFile & "'.")

                    Return Nothing
                End If
        End Select

        If Not m_Data.m_cmdSet.m_bValidateSignatures Then
            Return RetDoc
        End If
        ValidateSignatures(RetDoc, m_Data)
        Return RetDoc
    End Function

    Public Function LoadDoc(ByVal sFile As String, ByVal xr As WebSupergoo.ABCpdf10.XReadOptions) As WebSupergoo.ABCpdf10.Doc
        Dim DocPage As New WebSupergoo.ABCpdf10.Doc
        Try
            DocPage.Read(sFile, xr)
            ' m_nErrorCode reflects only the latest attempt, so a success after failed passwords
            ' resets it to irc_Ok.
            m_Data.m_hlpVars.m_nErrorCode = iRetcode.irc_Ok
            Return DocPage
        Catch ex As Exception
            m_Data.ErrorMsgToLog("ReadDoc() error in file '" & sFile & "'. Exception message: " & ex.Message)
            ' A wrong password is matched by its exact message text and is not retried with
            ' ExtraChecks, so the caller's password loop moves straight to the next one.
            Select Case ex.Message.ToLower
                Case "pdf password is incorrect."
                    m_Data.m_hlpVars.m_nErrorCode = iRetcode.irc_IncorrectPassword
                Case Else
                    ' Other read failures get one retry with ExtraChecks on. The flag is set back
                    ' to False afterwards because xr is shared with the caller's password loop.
                    If Not xr.ExtraChecks Then
                        xr.ExtraChecks = True
                        Try
                            DocPage.Read(sFile, xr)
                            m_Data.m_hlpVars.m_nErrorCode = iRetcode.irc_Ok
                            xr.ExtraChecks = False
                            Return DocPage
                        Catch ex2 As Exception
                            m_Data.ErrorMsgToLog("'xr.ExtraChecks = True', but ReadDoc() fails again in file '" &
                                                 sFile & "'. Exception message: " & ex2.Message)
                            m_Data.m_hlpVars.m_nErrorCode = iRetcode.irc_Uncknown
                            xr.ExtraChecks = False
                        End Try
                    End If
            End Select
        End Try
        ' The Doc is disposed on every failure path, so callers get either a readable document or
        ' Nothing.
        DocPage.Dispose()
        Return Nothing
    End Function


    Public Shared Function GetFileEncoding(ByVal sFile As String) As Text.Encoding
        Dim i4Bs(0 To 4) As Byte
        Using stmFile As IO.FileStream = New IO.FileStream(sFile, IO.FileMode.Open, IO.FileAccess.Read)
            stmFile.Read(i4Bs, 0, 4)
        End Using
        ' Byte order marks decide the encoding before any scan. Unread bytes stay zero when the
        ' file is shorter than four bytes.
        If i4Bs(0) = &H2B AndAlso i4Bs(1) = &H2F AndAlso i4Bs(2) = &H76 Then Return System.Text.Encoding.UTF7
        If i4Bs(0) = &HEF AndAlso i4Bs(1) = &HBB AndAlso i4Bs(2) = &HBF Then Return System.Text.Encoding.UTF8
        If i4Bs(0) = &HFF AndAlso i4Bs(1) = &HFE Then Return System.Text.Encoding.Unicode
        If i4Bs(0) = &HFE AndAlso i4Bs(1) = &HFF Then Return System.Text.Encoding.BigEndianUnicode
        If i4Bs(0) = 0 AndAlso i4Bs(1) = 0 AndAlso i4Bs(2) = &HFE AndAlso i4Bs(3) = &HFF Then Return System.Text.Encoding.UTF32
        Dim FileArray As Byte() = System.IO.File.ReadAllBytes(sFile)
        Dim length As Long = New System.IO.FileInfo(sFile).Length
        Dim pos As Integer = 0

        Dim type8 As Boolean = False

        ' Scans the bytes as UTF-8. Any byte that is not a valid lead byte with the right
        ' continuation bytes ends the scan and gives the system ANSI code page. Pure ASCII never
        ' sets type8, so it also gets the ANSI page. For example, C3 A9 counts as one character
        ' and moves pos by 2. The loop stops at length - 1, so a lone last byte is never checked.
        While (pos < length - 1)
            If FileArray(pos) <= &H7F Then
                pos += 1
            ElseIf (FileArray(pos) >= &HC2 And FileArray(pos) <= &HDF And FileArray(pos + 1) >= &H80 And
                FileArray(pos + 1) < &HC0) Then
                pos += 2
                type8 = True
            ElseIf (pos + 2 < length AndAlso FileArray(pos) >= &HE0 AndAlso FileArray(pos) <= &HF0 AndAlso FileArray(pos + 1) >= &H80 AndAlso
                    FileArray(pos + 1) < &HC0 AndAlso FileArray(pos + 2) >= &H80 AndAlso FileArray(pos + 2) < &HC0) Then

                pos += 3
                type8 = True
            ElseIf (pos + 3 < length AndAlso FileArray(pos) >= &HF0 AndAlso FileArray(pos) <= &HF4 AndAlso FileArray(pos + 1) >= &H80 AndAlso
                    FileArray(pos + 1) < &HC0 AndAlso FileArray(pos + 2) >= &H80 AndAlso FileArray(pos + 2) < &HC0 AndAlso
                    FileArray(pos + 3) >= &H80 AndAlso FileArray(pos + 3) < &HC0) Then
                pos += 4
                type8 = True
            Else
                type8 = False
                Exit While
            End If
        End While

        If type8 Then
            Return System.Text.Encoding.UTF8
        Else
            Return System.Text.Encoding.Default
        End If
    End Function

    Public Function HtmlEncode(ByVal s As String) As String
        If IsNothing(s) Then Return Nothing
        ' Capacity allows about 20% growth for entities, and the builder grows further if needed.
        Dim sb As New System.Text.StringBuilder(Convert.ToInt32(s.Length * 1.2 + 4))

        sb.Append("<html><head><meta charset=""UTF-8""></head><body><pre>")

        Dim nSpaceCount As Integer = 0
        For Each c As Char In s
            Select Case c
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
                Case " "c
                    ' Counts every character since the last CR, not only spaces. Once more than 85
                    ' have passed, the next space becomes a CR, so long lines wrap at a word
                    ' boundary inside the pre block. Only CR resets the count; LF does not.
                    If nSpaceCount > 85 Then
                        sb.Append(Convert.ToChar(13))
                        nSpaceCount = 0
                    Else
                        sb.Append(" ")
                    End If
                Case Else
                    ' Characters 160 to 255 are written as numeric references, so 'é' (233)
                    ' becomes "&#233;".
                    If (c >= Convert.ToChar(160)) AndAlso (c < Convert.ToChar(256)) Then
                        sb.Append("&#")
                        sb.Append(Convert.ToInt16(c).ToString(System.Globalization.CultureInfo.InvariantCulture))
                        sb.Append(";")
                    Else
                        sb.Append(c)
                    End If
            End Select
            If c <> Convert.ToChar(13) Then
                nSpaceCount += 1
            Else
                nSpaceCount = 0
            End If
        Next

        sb.Append("</pre></body></html>")
        Return sb.ToString()
    End Function

    Public Function LoadHTML(ByVal sFile As String, ByVal nEngineType As Integer) As WebSupergoo.ABCpdf10.Doc
        Dim DocPage As New WebSupergoo.ABCpdf10.Doc

        Try
            With DocPage.MediaBox
                ' The page is made 60 points taller than the default media box, and drawing covers
                ' the whole page.
                .Height += 60
            End With
            DocPage.Rect.SetRect(DocPage.MediaBox)

            ' A plain local path becomes a file URI. A path that cannot form a Uri throws, which
            ' is caught, logged and returns Nothing.
            Dim uri As System.Uri = New System.Uri(sFile)

            DocPage.HtmlOptions.Engine = CType(nEngineType, WebSupergoo.ABCpdf10.EngineType)
            Dim nID As Integer = DocPage.AddImageUrl(uri.AbsoluteUri)

            ' HTML longer than one page is chained. Each pass adds a page and continues the
            ' rendering where the last one stopped.
            Do While DocPage.Chainable(nID)
                DocPage.Page = DocPage.AddPage()
                nID = DocPage.AddImageToChain(nID)
            Loop
            Return DocPage
        Catch ex As Exception
            m_Data.ErrorMsgToLog("ReadDoc() error in file '" & sFile & "'. Exception message: " & ex.Message)

        End Try
        DocPage.Dispose()
        Return Nothing
    End Function

End Class
