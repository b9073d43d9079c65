' Reads documents of many formats into ABCpdf and reports one of three results: the page count,
' the split between color and gray pages, or the number of embedded attachments. Each public
' CABCHelper method first copies the log path, timeout and annotation flag from the data-exchange
' record into fields, then calls ReadFile. ReadFile picks a loader by file extension: HTML and
' source text go through LoadHTML, image frames become pages, ZPL labels are first converted to
' PDF by a web service, and everything else goes through LoadDoc. The fields must be set before
' ReadFile runs because the loaders read them. CABCImageHelper counts image frames without
' building a document.
Imports System
Imports System.Drawing
Imports System.Net
Imports System.Text
Imports System.Runtime.InteropServices

Imports WebSupergoo.ABCpdf10
Imports WebSupergoo.ABCpdf10.Objects
Imports WebSupergoo.ABCpdf10.Elements
Imports WebSupergoo.ABCpdf10.Atoms

Public Class CABCHelper

#Region "Class Variables"
    ''' <summary>
    ''' Folder for the temporary PDF and HTML files created during ReadFile; it is set once by the
    ''' constructor.
    ''' </summary>
    Private m_sHelperFolder As String = Nothing
    Private m_bDrawAnnotations As Boolean = True
    ''' <summary>
    ''' Timeout passed to the HTML engine and to XReadOptions in milliseconds; assigning Nothing
    ''' leaves it 0 until a public method copies in the caller's value.
    ''' </summary>
    Private m_nABCTimeout As Integer = Nothing
    Private m_sLogFilePath As String = Nothing
#End Region

#Region "DllImports"
    <DllImport("kernel32.dll", EntryPoint:="LoadLibraryEx")> _
    Private Shared Function LoadLibraryEx(ByVal lpFileName As String, _
                                          ByVal hReservedNull As System.IntPtr, _
                                          ByVal dwFlags As UInteger) As System.IntPtr
    End Function
    Public Declare Function FreeLibrary Lib "kernel32.dll" (ByVal hModule As System.IntPtr) As Boolean
#End Region


#Region "Load"

    'This method attempts to load a given file: html, mht, etc.
    'If file loaded successfully then it returns ABCPDF reference and rc_Ok
    'Otherwise it returns rc_FileLoadingFailed
    Private Function LoadHTML(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByVal sFile As String, _
                                  ByVal nEngineType As Integer) As ERetCode
        ' The Doc is created before the Try so the error path below can always dispose it; the
        ' caller receives it through the ByRef parameter.
        abcDoc = New WebSupergoo.ABCpdf10.Doc()
        Try
            ' The drawing rectangle covers the whole media box, so the rendered HTML fills the
            ' page.
            abcDoc.Rect.SetRect(abcDoc.MediaBox)

            Dim oUri As New Uri(sFile)

            abcDoc.HtmlOptions.Engine = CType(nEngineType, WebSupergoo.ABCpdf10.EngineType)
            abcDoc.HtmlOptions.Timeout = m_nABCTimeout
            Dim id As Integer = abcDoc.AddImageUrl(oUri.AbsoluteUri)

            ' AddImageUrl places only the first page; while content remains, a page is added and
            ' the chain continued, so long HTML becomes as many pages as it needs.
            While abcDoc.Chainable(id)
                abcDoc.Page = abcDoc.AddPage()
                id = abcDoc.AddImageToChain(id)
            End While
            Return ERetCode.rc_Ok
        Catch ex As Exception
        End Try
        ' Any exception above is swallowed and falls through to here, so every failure disposes
        ' the Doc and reports rc_FileLoadingFailed.
        GoTo exit_with_error
exit_with_error:
        abcDoc.Dispose()
        Return ERetCode.rc_FileLoadingFailed
    End Function
    'This method attempts to load a given file: doc, wmf, etc.
    'If file loaded successfully then it returns ABCPDF reference and rc_Ok
    'Otherwise it returns rc_FileLoadingFailed
    Private Function LoadDoc(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByVal sFile As String, _
                             ByVal xr As WebSupergoo.ABCpdf10.XReadOptions) As ERetCode
        ' The timeout is set on the caller's options object, so the change stays after this method
        ' returns.
        xr.Timeout = m_nABCTimeout 'msec
        abcDoc = New WebSupergoo.ABCpdf10.Doc()
        Try
            abcDoc.Read(sFile, xr)
            Return ERetCode.rc_Ok
        Catch ex As Exception
            ' Failures are classified by the lowercased exception message text, so a differently
            ' worded message falls into Case Else.
            Select Case ex.Message.ToLower
                Case "pdf password is incorrect."
                    CLogging.ErrorMsgToLog(m_sLogFilePath, "abcDoc.Read('" &
                                           sFile & "') throws an exception: '" &
                                           ex.Message & "'")
                    Return ERetCode.rc_IncorrectPassword
                Case "application did not respond within timeout."
                    CLogging.ErrorMsgToLog(m_sLogFilePath, "abcDoc.Read('" &
                                           sFile & "') throws an exception: '" &
                                           ex.Message & "'")
                    Return ERetCode.rc_PluginTimeout
                Case Else
                    ' Other errors get one retry with ExtraChecks on, and the flag is reset to
                    ' False either way; if ExtraChecks was already True, no retry is made.
                    If (xr.ExtraChecks = False) Then
                        xr.ExtraChecks = True
                        Try
                            abcDoc.Read(sFile, xr)
                            xr.ExtraChecks = False
                            Return ERetCode.rc_Ok
                        Catch ex2 As Exception
                            xr.ExtraChecks = False
                            CLogging.ErrorMsgToLog(m_sLogFilePath, "abcDoc.Read('" &
                                                   sFile & "') throws an exception: '" &
                                                   ex2.Message & "'")
                        End Try
                    End If

            End Select
        End Try
        GoTo exit_with_error
exit_with_error:
        ' Reached after a failed retry or when no retry was made.
        abcDoc.Dispose()
        Return ERetCode.rc_FileLoadingFailed
    End Function

    Private Function ReadFile(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, _
                              ByVal sFile As String, _
                              Optional ByVal sPassword As String = "") As ERetCode

        ' Missing and empty files are rejected before any Doc is created, so for these codes
        ' abcDoc is left as passed in.
        If (Not CFileTools2.IsFileExists(sFile)) Then
            Return ERetCode.rc_FileNotFound
        End If

        If (CFileTools2.GetFileLength(sFile) = 0) Then
            Return ERetCode.rc_FileHasZeroLength
        End If

        Dim nRetCode As ERetCode = ERetCode.rc_UndefinedError
        ' The loader is chosen by the lowercased extension; anything not listed is read as a
        ' regular document with the given password.
        Select Case CFileTools2.GetFileExt(sFile).ToLower
            Case ".htm", ".html", ".mht", ".mhtml"
                nRetCode = LoadHTML(abcDoc, sFile, 0)
            Case ".psd", ".pdd", ".emf", ".wmf", _
                 ".png", ".gif", ".jpeg", ".jpg", ".jpe", _
                 ".tif", ".tiff", ".bmp", ".swf"
                Using xi As New WebSupergoo.ABCpdf10.XImage
                    xi.SetFile(sFile)
                    abcDoc = New WebSupergoo.ABCpdf10.Doc()
                    ' Each frame becomes one page whose media box is sized in points from pixels
                    ' and resolution: a 600-pixel-high frame at 300 dpi gives 600*72/300 = 144
                    ' points.
                    For i As Integer = 1 To xi.FrameCount
                        xi.Frame = i
                        abcDoc.MediaBox.Height = (xi.Height * 72) / xi.VRes
                        abcDoc.MediaBox.Width = (xi.Width * 72) / xi.HRes
                        abcDoc.Page = abcDoc.AddPage
                        ' The drawing rectangle is reset to the new page's media box so the frame
                        ' fills its page.
                        abcDoc.Rect.SetRect(abcDoc.MediaBox)
                        abcDoc.AddImageObject(xi, True)
                    Next i
                End Using
                nRetCode = ERetCode.rc_Ok
            Case ".zpl"
                Dim sZPLFilePath As String = Nothing
                ' The ZPL text is posted unchanged to a label-rendering web service that answers
                ' with a PDF. The PDF is saved in the helper folder, loaded with LoadDoc and then
                ' deleted.
                Using sr As New System.IO.StreamReader(sFile, System.Text.Encoding.UTF8)
                    Dim sZPL As String = sr.ReadToEnd()
                    Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(sZPL)
                    ' Create a request using a URL that can receive a post.

                    Dim request As HttpWebRequest = WebRequest.Create("http://api.labelary.com/v1/printers/8dpmm/labels/4x6/0/")
                    request.Method = "POST"
                    request.Accept = "application/pdf"
                    request.ContentType = "application/x-www-form-urlencoded"
                    request.ContentLength = byteArray.Length

                    Try
                        Dim dataStream As System.IO.Stream = request.GetRequestStream()
                        dataStream.Write(byteArray, 0, byteArray.Length)
                        dataStream.Close()

                        Dim response As HttpWebResponse = request.GetResponse()
                        Dim pdfStream As System.IO.Stream = response.GetResponseStream()

                        ' A unique name is generated so repeated conversions of files with the
                        ' same name get separate paths.
                        sZPLFilePath = CFileTools2.CreateUnicueFileName(CFileTools2.CombinePath(m_sHelperFolder, CFileTools2.GetFileName(sFile) & ".pdf"), False)
                        Dim fileStream As System.IO.Stream = System.IO.File.Create(sZPLFilePath)
                        pdfStream.CopyTo(fileStream)

                        pdfStream.Close()
                        fileStream.Close()
                    Catch ex As WebException
                        ' Without the service's PDF there is nothing to load.
                        CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::ReadFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
                        Return ERetCode.rc_FileLoadingFailed
                    End Try

                End Using

                Dim xr As New WebSupergoo.ABCpdf10.XReadOptions
                nRetCode = LoadDoc(abcDoc, sZPLFilePath, xr)
                ' The temporary PDF is removed after LoadDoc returns, whatever its result.
                CFileTools2.RemoveFile(sZPLFilePath)
            Case ".txt", ".php", ".vbs", ".vb", ".cmd", ".bat", _
                 ".cpp", ".h", ".java"
                'sourcecodecomment_2_html
                Dim sSource As String
                ' Source files are read with their detected encoding, HTML-encoded, written to a
                ' temporary HTML file, laid out by the HTML engine and then deleted.
                Using sr As New System.IO.StreamReader(sFile, CCommon.GetFileEncoding(sFile))
                    sSource = sr.ReadToEnd()
                    'fix empty files
                    If (0 = sSource.Length) Then sSource = " "
                    Dim sHtmlEncodedContent As String = CCommon.HtmlEncode(sSource)
                    ' Every source file is written to a uniquely named temp HTML file in the
                    ' helper folder, loaded from there and removed.
                    Dim sHtmlFile As String = CFileTools2.CreateUnicueFileName(CFileTools2.CombinePath(m_sHelperFolder, CFileTools2.GetFileName("temp") & ".html"), False)
                    Using _sw As New System.IO.StreamWriter(sHtmlFile)
                        _sw.Write(sHtmlEncodedContent)
                    End Using
                    nRetCode = LoadHTML(abcDoc, sHtmlFile, 0)
                    CFileTools2.RemoveFile(sHtmlFile)
                End Using
            Case ".ppt", ".pptx"
                Dim xr As New WebSupergoo.ABCpdf10.XReadOptions
                ' Presentations are read with default options and no password.
                nRetCode = LoadDoc(abcDoc, sFile, xr)

            Case Else
                'Read default
                Dim xr As New WebSupergoo.ABCpdf10.XReadOptions()
                ' Portfolio opening is turned off, and the caller's password is passed for
                ' encrypted documents.
                xr.OpenPortfolios = False
                xr.Password = sPassword
                nRetCode = LoadDoc(abcDoc, sFile, xr)
        End Select
        Return nRetCode
    End Function

#End Region

#Region "Color"

    ''' <summary>
    ''' Renders one page to a small RGB bitmap and lets CGDIImageHelper decide whether it has color.
    ''' At 10 dpi an 8.5 x 11 inch page is about 85 x 110 pixels, which keeps rendering cheap. If
    ''' rendering returns no data, the page counts as gray.
    ''' </summary>
    Private Function IsPageColor(ByVal abcDoc As WebSupergoo.ABCpdf10.Doc, _
                       ByVal nPage As Integer) As Boolean

        Dim bIsColor As Boolean = False
        ' The rendering settings are changed on the shared Doc, so they persist for later pages.
        abcDoc.PageNumber = nPage
        abcDoc.Rendering.DotsPerInch = 10.0
        abcDoc.Rendering.ColorSpace = 0 'XRendering.ColorSpaceType.Rgb
        abcDoc.Rendering.BitsPerChannel = 8
        abcDoc.Rendering.DrawAnnotations = m_bDrawAnnotations
        Dim sBitmapData As Byte() = abcDoc.Rendering.GetData(".bmp")

        If (IsNothing(sBitmapData)) Then
            Return False
        Else
            Using ms As New System.IO.MemoryStream(sBitmapData)
                Using bmp As New Bitmap(ms)
                    bIsColor = CGDIImageHelper.IsColorBitmap(bmp)
                End Using
            End Using
        End If
        Return bIsColor
    End Function

    'THIS function process all lists of ranges at the same time - 
    'близко к "алгоритму сканирующей строки"
    'if a page is colored we don't have to check it again (the situation when the page
    'mentioned several times in the 'ranges' param. like '1-2, 3-4, 5-7, 6, 4-8'
    'pages counted once, pages checked once
    Private Function CalculateColorDOCPagesQuantity(ByVal abcDoc As WebSupergoo.ABCpdf10.Doc, _
                                         ByVal sPagesRange As String, _
                                         ByRef nColorPages As Integer, _
                                         ByRef nGrayPages As Integer) As ERetCode

        ' Builds a list of page numbers from every range, renders each distinct page at most once
        ' and tallies color and gray per list entry.
        nColorPages = 0
        nGrayPages = 0
        Dim hsPageState As Hashtable = New Hashtable
        Dim list As New List(Of Integer)
        Dim nPages As Integer = abcDoc.PageCount
        Dim cr As CRange = New CRange(1, nPages)
        Dim mr As CRangesCollection = New CRangesCollection
        ' An empty range string means every page.
        If 0 = sPagesRange.Length Then sPagesRange = "all"
        mr.Add(sPagesRange)
        For i As Integer = 0 To mr.GetItemsQuantity - 1
            Dim r As CRange = mr.GeItem(i)
            ' A range stored as first 0 and last -1 is taken as the whole document; any other
            ' range is clipped to 1..PageCount, which drops pages past the end.
            If r.m_nFirst = 0 And r.m_nLast = -1 Then
                CCommon.AddRangeToList(cr, list)
            Else
                CCommon.AddRangeToList(r.IntersectionWith(cr), list)
            End If
        Next
        For Each nPageNumber As Integer In list
            ' hsPageState caches each page's result, so a repeated page is not rendered again, but
            ' the counters still grow once per list entry.
            If IsNothing(hsPageState(nPageNumber)) Then
                hsPageState.Add(nPageNumber, IsPageColor(abcDoc, nPageNumber))
            End If
            If CType(hsPageState(nPageNumber), Boolean) = True Then
                nColorPages += 1
            Else
                nGrayPages += 1
            End If
        Next

        Return ERetCode.rc_Ok
    End Function

#End Region


#Region "Public Methods"

    Public Sub New(ByVal sHelperFolder As String)
        m_sHelperFolder = sHelperFolder
        'Init ABCpdf
        If Not WebSupergoo.ABCpdf10.XSettings.InstallLicense("[ABCPDF_LICENSE_KEY]") Then
            Console.WriteLine("Sub New(): XSettings.InstallLicense(...) failed!")
        End If
    End Sub

    ''' <summary>
    ''' Returns the number of pages in the requested range. Non-Ok codes from ReadFile are returned
    ''' as is, and any exception becomes rc_FileLoadingFailed.
    ''' </summary>
    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode

        ' Outputs are reset first so a failed call leaves zero, and settings are copied into
        ' fields before ReadFile because the loaders read them.
        dataExchange.nPages = 0
        m_sLogFilePath = dataExchange.sLogFilePath
        m_nABCTimeout = dataExchange.nTimeoutInMilliseconds
        m_bDrawAnnotations = dataExchange.bDrawAnnotations
        Dim abcDoc As WebSupergoo.ABCpdf10.Doc = Nothing
        Try
            Dim retCode As ERetCode = ReadFile(abcDoc, dataExchange.sFile, dataExchange.sPassword)

            If retCode <> ERetCode.rc_Ok Then Return retCode

            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(abcDoc.PageCount, dataExchange.sPagesRange)
            abcDoc.Dispose()
            Return ERetCode.rc_Ok
        Catch ex As Exception
            ' A document loaded before the exception is released here.
            If Not IsNothing(abcDoc) Then abcDoc.Dispose()
        End Try

        Return ERetCode.rc_FileLoadingFailed
    End Function

    ''' <summary>
    ''' Same flow as CalculateTotalPagesQuantity, but splits the range into color and gray counts;
    ''' nPages is reset here and not filled.
    ''' </summary>
    Public Function CalculateColorPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode

        dataExchange.nColorPages = 0
        dataExchange.nGrayPages = 0
        dataExchange.nPages = 0
        m_sLogFilePath = dataExchange.sLogFilePath
        m_nABCTimeout = dataExchange.nTimeoutInMilliseconds
        m_bDrawAnnotations = dataExchange.bDrawAnnotations
        Dim abcDoc As WebSupergoo.ABCpdf10.Doc = Nothing
        Try
            Dim retCode As ERetCode = ReadFile(abcDoc, dataExchange.sFile, dataExchange.sPassword)

            If retCode <> ERetCode.rc_Ok Then Return retCode

            m_bDrawAnnotations = dataExchange.bDrawAnnotations
            retCode = CalculateColorDOCPagesQuantity(abcDoc, dataExchange.sPagesRange, dataExchange.nColorPages, dataExchange.nGrayPages)
            abcDoc.Dispose()
            Return retCode
        Catch ex As Exception
            ' A document loaded before the exception is released here.
            If Not IsNothing(abcDoc) Then abcDoc.Dispose()
        End Try

        Return ERetCode.rc_FileLoadingFailed
    End Function

    Public Function GetAttachmentsQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode

        dataExchange.nAttachmentsQty = 0
        m_sLogFilePath = dataExchange.sLogFilePath
        m_nABCTimeout = dataExchange.nTimeoutInMilliseconds
        m_bDrawAnnotations = dataExchange.bDrawAnnotations
        Dim abcDoc As WebSupergoo.ABCpdf10.Doc = Nothing
        Try
            Dim retCode As ERetCode = ReadFile(abcDoc, dataExchange.sFile, dataExchange.sPassword)

            If retCode <> ERetCode.rc_Ok Then Return retCode

            ' Attachments are counted as the entries of the catalog's embedded-files dictionary.
            Dim ef As System.Collections.Generic.IDictionary(Of String, WebSupergoo.ABCpdf10.Objects.FileSpecification) = abcDoc.ObjectSoup.Catalog.GetEmbeddedFiles()
            dataExchange.nAttachmentsQty = ef.Count
            abcDoc.Dispose()
            Return retCode
        Catch ex As Exception
            ' A document loaded before the exception is released here.
            If Not IsNothing(abcDoc) Then abcDoc.Dispose()
        End Try

        Return ERetCode.rc_FileLoadingFailed
    End Function

#End Region

End Class

Public Class CABCImageHelper

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Counts the frames of an image file and applies the page range to that count; errors are
    ''' logged and reported as rc_FileLoadingFailed.
    ''' </summary>
    Public Shared Function CalculateTotalPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode

        dataExchange.nPages = 0
        Try
            Using img As New WebSupergoo.ABCpdf10.XImage
                img.SetFile(dataExchange.sFile)
                dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(img.FrameCount, dataExchange.sPagesRange)
                Return ERetCode.rc_Ok
            End Using
        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "CABCImageHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try

        Return ERetCode.rc_FileLoadingFailed
    End Function

End Class
