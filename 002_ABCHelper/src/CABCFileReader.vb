''' <summary>
''' Turns a file into an ABCpdf Doc by choosing a loading path from its lowercase extension.
''' HTML-like files are rendered by LoadHTML, and images become one page per frame. ZPL text is
''' posted to a remote rendering service, whose PDF reply is saved in the helper folder and read
''' with LoadDoc. Plain-text and source files are HTML-encoded into a temporary HTML file and
''' rendered, and any other extension is read as a document, trying each configured source password.
''' LoadDoc and LoadHTML log failures and return Nothing; when the command settings ask for it,
''' ReadFile passes the result to the inherited ValidateSignatures, which stamps its signature
''' fields in place.
''' </summary>
Public Class CABCFileReader
    Inherits CABCSignatureValidator
    Public m_Data As CABCHelperData = Nothing
    Public Sub New(ByRef data As CABCHelperData)
        m_Data = data
    End Sub

    Public Function ReadFile(ByVal sFile As String) As WebSupergoo.ABCpdf10.Doc
        ' A missing file ends the call with Nothing, but a zero-length file only logs a warning
        ' and still goes through the loaders.
        If Not CFileTools2.IsFileExists(sFile) Then
            m_Data.ErrorMsgToLog("ReadFile() error: File '" & sFile & "' not found.")
            Return Nothing
        End If
        If CFileTools2.GetFileLength(sFile) = 0 Then
            m_Data.SpannedMsgToLog("ReadFile() warning: Length of file '" & sFile & "' = " & CFileTools2.GetFileLength(sFile).ToString)
        End If
        Dim RetDoc As WebSupergoo.ABCpdf10.Doc = Nothing
        ' The extension is lowercased before matching, so "scan.JPG" takes the image branch.
        Dim sFileExt As String = CFileTools2.GetFileExt(sFile).ToLower
        Select Case sFileExt
            Case ".htm", ".html", ".mht", ".mhtml"
                ' Engine type 0 is cast to ABCpdf's EngineType inside LoadHTML.
                RetDoc = LoadHTML(sFile, 0)
            Case ".psd", ".pdd", ".emf", ".wmf", ".png", ".gif", ".tif", ".tiff", ".bmp", ".swf", ".jpg", ".jpeg", ".jpe"
                Dim img As New WebSupergoo.ABCpdf10.XImage()
                img.SetFile(sFile)
                RetDoc = New WebSupergoo.ABCpdf10.Doc()
                ' Each frame gets its own page, sized in points as pixels × 72 / resolution: 1700
                ' px wide at 200 dpi gives 612 points. MediaBox is set before AddPage so the new
                ' page takes that size, and Rect is set to the page so the image fills it.
                For i As Integer = 1 To img.FrameCount
                    img.Frame = i
                    RetDoc.MediaBox.Height = img.Height * 72 / img.VRes
                    RetDoc.MediaBox.Width = img.Width * 72 / img.HRes
                    RetDoc.Page = RetDoc.AddPage()
                    RetDoc.Rect.SetRect(RetDoc.MediaBox)
                    RetDoc.AddImageObject(img, True)
                Next i
                img.Clear()
                img.Dispose()
            Case ".zpl"
                Dim sTmpPdfFile As String = Nothing
                Using smSource As IO.StreamReader = New IO.StreamReader(sFile, System.Text.Encoding.UTF8)
                    ' The whole ZPL text is the request body as UTF-8 bytes; ContentLength is the
                    ' byte count, which differs from the character count for non-ASCII text.
                    Dim Postdata As Byte() = System.Text.Encoding.UTF8.GetBytes(smSource.ReadToEnd())
                    Dim request As Net.HttpWebRequest = DirectCast(Net.WebRequest.Create("http://api.labelary.com/v1/printers/8dpmm/labels/4x6/0/"), Net.HttpWebRequest)
                    request.Method = "POST"
                    request.Accept = "application/pdf"
                    request.ContentType = "application/x-www-form-urlencoded"
                    request.ContentLength = Postdata.Length
                    Dim newStream As IO.Stream = request.GetRequestStream()
                    newStream.Write(Postdata, 0, Postdata.Length)
                    newStream.Close()

                    Try
                        ' The PDF reply is copied into a file named after the source in the helper
                        ' folder and then read back through LoadDoc. A WebException is only logged
                        ' by its status and not rethrown.
                        Dim response As IO.Stream = DirectCast(request.GetResponse(), Net.HttpWebResponse).GetResponseStream()
                        Dim sTmpPath As String = CFileTools2.CombinePath(m_Data.m_hlpVars.m_sHelperFolder, CFileTools2.GetFileName(sFile) & ".pdf")
                        sTmpPdfFile = CFileTools2.CreateUnicueFileName(sTmpPath, False)
                        Dim FileStream As IO.Stream = IO.File.Create(sTmpPdfFile)
                        response.CopyTo(FileStream)
                        response.Close()
                        FileStream.Close()
                    Catch swe As Net.WebException
                        m_Data.ErrorMsgToLog("ReadFile(" & sFile & ") error: " & swe.Status.ToString)
                    End Try
                End Using
                Dim xr As New WebSupergoo.ABCpdf10.XReadOptions()
                RetDoc = LoadDoc(sTmpPdfFile, xr)
            Case ".txt", ".php", ".vbs", ".vb", ".cmd", ".bat", ".cpp", ".h", ".java"
                Dim sSource As String
                Dim sHtml As String
                Dim sHtmlFile As String
                Using smSource As IO.StreamReader = New IO.StreamReader(sFile, CCommon.GetFileEncoding(sFile))
                    sSource = smSource.ReadToEnd()
                    ' An empty source becomes a single space, so the generated HTML file is never
                    ' empty.
                    If sSource.Length = 0 Then sSource = " "
                    ' Encoding keeps characters such as "<" in source code from being read as
                    ' markup.
                    sHtml = CCommon.HtmlEncode(sSource)
                    Dim sTmpPath As String = CFileTools2.CombinePath(m_Data.m_hlpVars.m_sHelperFolder, CFileTools2.GetFileName("temp") & ".html")
                    sHtmlFile = CFileTools2.CreateUnicueFileName(sTmpPath, False)

                    Using stmHtml As IO.StreamWriter = New IO.StreamWriter(sHtmlFile)
                        stmHtml.Write(sHtml)
                    End Using
                    RetDoc = LoadHTML(sHtmlFile, 0)
                End Using
            ' PowerPoint files are read with default options: no password loop and no portfolio
            ' setting.
            Case ".ppt", ".pptx"
                Dim xr As New WebSupergoo.ABCpdf10.XReadOptions()
                RetDoc = LoadDoc(sFile, xr)
            Case Else
                Dim xr As New WebSupergoo.ABCpdf10.XReadOptions()
                ' Passwords are tried in configured order and the first successful read wins. With
                ' an empty password list RetDoc stays Nothing and the open error is logged.
                xr.OpenPortfolios = False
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

        ' Signature validation is opt-in and draws onto RetDoc itself, so the returned Doc carries
        ' the stamps.
        If Not m_Data.m_cmdSet.m_bValidateSignatures Then
            Return RetDoc
        End If
        ValidateSignatures(RetDoc, m_Data)
        Return RetDoc
    End Function

    ''' <summary>
    ''' Reads sFile into a new Doc and records the outcome in m_hlpVars.m_nErrorCode: irc_Ok on
    ''' success, irc_IncorrectPassword when the exception message matches the password text
    ''' case-insensitively (no retry then). Any other failure is retried once with ExtraChecks on,
    ''' and the flag is switched back off afterwards because ReadFile reuses the same options object
    ''' across its password loop. If the caller already had ExtraChecks on, there is no retry and
    ''' the error code is left as it was. Each failure disposes the Doc and returns Nothing.
    ''' </summary>
    Public Function LoadDoc(ByVal sFile As String, ByVal xr As WebSupergoo.ABCpdf10.XReadOptions) As WebSupergoo.ABCpdf10.Doc
        Dim DocPage As New WebSupergoo.ABCpdf10.Doc
        Try
            DocPage.Read(sFile, xr)
            m_Data.m_hlpVars.m_nErrorCode = iRetcode.irc_Ok
            Return DocPage
        Catch ex As Exception
            m_Data.ErrorMsgToLog("ReadDoc() error in file '" & sFile & "'. Exception message: " & ex.Message)
            Select Case ex.Message.ToLower
                Case "pdf password is incorrect."
                    m_Data.m_hlpVars.m_nErrorCode = iRetcode.irc_IncorrectPassword
                Case Else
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
        DocPage.Dispose()
        Return Nothing
    End Function


    ''' <summary>
    ''' Renders the file through the HTML engine. The media box is made 60 points taller before the
    ''' drawing rectangle is set from it. AddImageUrl fills the first page, and the Chainable loop
    ''' adds pages and continues the chain until the content is used up. System.Uri needs an
    ''' absolute path, so a relative sFile throws, which is logged and gives Nothing.
    ''' </summary>
    Public Function LoadHTML(ByVal sFile As String, ByVal nEngineType As Integer) As WebSupergoo.ABCpdf10.Doc
        Dim DocPage As New WebSupergoo.ABCpdf10.Doc

        Try
            With DocPage.MediaBox
                .Height += 60
            End With
            DocPage.Rect.SetRect(DocPage.MediaBox)

            Dim uri As System.Uri = New System.Uri(sFile)

            DocPage.HtmlOptions.Engine = CType(nEngineType, WebSupergoo.ABCpdf10.EngineType)
            Dim nID As Integer = DocPage.AddImageUrl(uri.AbsoluteUri)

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
