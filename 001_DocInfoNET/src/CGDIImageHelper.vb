' Reads raster images through System.Drawing for three tasks: counting the pages in a page range,
' splitting those pages into color and gray pages, and converting every page to PNG, JPEG or a
' multi-page TIFF. Each public instance method hands a worker lambda to ProcessFile. ProcessFile
' opens the file with Image.FromFile, runs the worker on the open image, then disposes it through
' CloseDoc. Pages are frames along the dimension that GetFrameDimensionID picks, and
' SelectActiveFrame selects them one at a time, so any loop over pages changes the image's active
' frame. The instance keeps only the log path of the latest ProcessFile call, which OpenFile needs
' because it gets no data-exchange object.
Imports System.Drawing
Imports System.Runtime.InteropServices


Public Class CGDIImageHelper
    ''' <summary>
    ''' Set by ProcessFile before OpenFile runs, because OpenFile receives only the file path and
    ''' logs here.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns True as soon as any pixel has unequal blue, green and red bytes, scanning rows top
    ''' to bottom; a bitmap whose every pixel is a gray shade returns False. LockBits converts to
    ''' the requested 24bpp RGB format whatever the source format is, so each pixel is three bytes
    ''' in B, G, R order.
    ''' </summary>
    Shared Function IsColorBitmap(bmp As Bitmap) As Boolean
        Dim bIsColor As Boolean = False
        Dim _Rec As New Rectangle(New Point(0, 0), New Size(bmp.Width, bmp.Height))
        Dim _PixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim _BmData As New Imaging.BitmapData
        bmp.LockBits(_Rec, Imaging.ImageLockMode.ReadOnly, _PixelFormat, _BmData)
        ' VB array bounds are inclusive, so this holds Stride + 1 bytes, enough for one scan line
        ' including the padding beyond Width * 3.
        Dim Pixel(_BmData.Stride) As Byte

        For Y As Integer = 0 To bmp.Height - 1
            Dim ScanLinePtr As Integer = Y * _BmData.Stride
            ' Copies one scan line out of the locked buffer; a 104-pixel-wide thumbnail gives 312
            ' pixel bytes, already a multiple of four, so the stride is 312.
            Marshal.Copy(_BmData.Scan0 + ScanLinePtr, Pixel, 0, _BmData.Stride)

            For X As Integer = 0 To bmp.Width - 1
                Dim B As Byte = Pixel(3 * X)
                Dim G As Byte = Pixel(3 * X + 1)
                Dim R As Byte = Pixel(3 * X + 2)
                If B = G And B = R Then
                    Continue For
                Else
                    bIsColor = True
                    Exit For
                End If
            Next X

            ' The Exit For above leaves only the X loop, so this second exit is what stops the row
            ' loop.
            If bIsColor Then
                Exit For
            End If
        Next Y

        ' Must run before the caller disposes the bitmap.
        bmp.UnlockBits(_BmData)
        Return bIsColor
    End Function

    ''' <summary>
    ''' The image's own frame dimension: animation frames of a GIF are indexed by time, while TIFF
    ''' and other multi-page files are indexed by page (libgdiplus lists only Page for a GIF of
    ''' one frame).
    ''' </summary>
    Shared Function GetFrameDimensionID(gdiImg As Drawing.Image) As Drawing.Imaging.FrameDimension
        Return New Drawing.Imaging.FrameDimension(gdiImg.FrameDimensionsList(0))
    End Function

    ''' <summary>
    ''' Selects page nPage (1-based, so frame nPage - 1) and decides from the pixel format where it
    ''' can. 16bpp grayscale counts as gray. An indexed format with a palette counts as color when
    ''' any palette entry has unequal R, G and B, even if no pixel uses that entry. bIsColor is
    ''' meaningful only when rc_Ok is returned; an exception is logged and gives rc_UndefinedError.
    ''' </summary>
    Public Shared Function IsPageColor(gdiImg As Drawing.Image, sFile As String, sFileExt As String, nPage As Integer, sLogFilePath As String, ByRef bIsColor As Boolean) As ERetCode
        Try
            gdiImg.SelectActiveFrame(GetFrameDimensionID(gdiImg), nPage - 1)
            Select Case gdiImg.PixelFormat
                Case Drawing.Imaging.PixelFormat.Format16bppGrayScale
                    bIsColor = False
                    Return ERetCode.rc_Ok
                Case Drawing.Imaging.PixelFormat.Format1bppIndexed, Drawing.Imaging.PixelFormat.Format4bppIndexed, Drawing.Imaging.PixelFormat.Format8bppIndexed, Drawing.Imaging.PixelFormat.Indexed
                    Dim _palette = gdiImg.Palette
                    ' An indexed image without a palette leaves the Select and is decided by the
                    ' thumbnail test below, like every other format.
                    If Not IsNothing(_palette) Then
                        Dim _colors = _palette.Entries
                        For Each _color In _colors
                            If Not (_color.R = _color.B And _color.B = _color.G) Then
                                bIsColor = True
                                Return ERetCode.rc_Ok
                            End If
                        Next
                        bIsColor = False
                        Return ERetCode.rc_Ok
                    End If
            End Select
            ' The thumbnail is a new Bitmap that Using disposes after the scan; at 104 by 104 the
            ' scan covers at most 10,816 pixels whatever the page size.
            Using thumbBmp As Bitmap = CType(gdiImg.GetThumbnailImage(104, 104, Nothing, IntPtr.Zero), Bitmap)
                bIsColor = IsColorBitmap(thumbBmp)
                Return ERetCode.rc_Ok
            End Using
        Catch ex As Exception
            Dim sError = "CGDIImageHelper::IsPageColor('" & sFile & "') throws an exception: '" & ex.Message & "'"
            CLogging.ErrorMsgToLog(sLogFilePath, sError)
        End Try
        Return ERetCode.rc_UndefinedError
    End Function

    ''' <summary>
    ''' Counts the requested pages of the open image as color or gray. Both ByRef counters start at
    ''' zero. On the first page that fails, the method returns that page's code and keeps the counts
    ''' reached so far. sPagesRange is read by CRangesCollection against pages 1 to the frame count,
    ''' and an empty string is replaced by "all".
    ''' </summary>
    Public Shared Function CalculateColorPagesQuantity(gdiImg As Drawing.Image, sFile As String, sFileExt As String, sLogFilePath As String, sPagesRange As String, ByRef nColorPages As Integer, ByRef nGrayPages As Integer) As ERetCode
        nColorPages = 0
        nGrayPages = 0

        ' Caches each page's result keyed by page number, so a page appearing more than once in
        ' the list is analysed once but counted each time.
        Dim hsPageState As New Hashtable()
        Dim arrPagesList As New List(Of Integer)()

        Dim nPages = gdiImg.GetFrameCount(GetFrameDimensionID(gdiImg))

        'Process pages range
        Dim crTotalRange As New CRange(1, nPages)
        Dim crgPagesRange As New CRangesCollection()
        If sPagesRange.Length = 0 Then
            sPagesRange = "all"
        End If
        crgPagesRange.Add(sPagesRange)

        For i = 0 To crgPagesRange.GetItemsQuantity() - 1
            Dim crItem = crgPagesRange.GeItem(i)
            ' An item with first 0 and last -1 adds every page from 1 to nPages; any other item is
            ' first passed through IntersectionWith against that span.
            If crItem.m_nFirst = 0 And crItem.m_nLast = -1 Then
                CCommon.AddRangeToList(crTotalRange, arrPagesList)
            Else
                CCommon.AddRangeToList(crItem.IntersectionWith(crTotalRange), arrPagesList)
            End If
        Next

        'Calculate colors pages and gray pages count
        For Each nPage In arrPagesList
            ' Hashtable indexing returns Nothing for a missing key, which marks a page not yet
            ' analysed.
            If IsNothing(hsPageState(nPage)) Then
                Dim bIsColor_ As Boolean = False
                Dim nColorPageRetCode = CGDIImageHelper.IsPageColor(gdiImg, sFile, sFileExt, nPage, sLogFilePath, bIsColor_)
                If nColorPageRetCode <> ERetCode.rc_Ok Then
                    Return nColorPageRetCode
                Else
                    hsPageState.Add(nPage, bIsColor_)
                End If
            End If
            If CType(hsPageState(nPage), Boolean) Then
                nColorPages += 1
            Else
                nGrayPages += 1
            End If
        Next nPage
        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' Worker for the public CalculateColorPagesQuantity: fills nColorPages and nGrayPages from the
    ''' data exchange's file, range and log path, and turns any exception into a logged
    ''' rc_UndefinedError. nPages is reset to zero and not filled here.
    ''' </summary>
    Private Function CalculateColorPagesQuantity(gdiImg As Drawing.Image, ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Dim nRetCode = ERetCode.rc_UndefinedError
        dataExchange.nPages = 0
        Try
            nRetCode = CalculateColorPagesQuantity(gdiImg, dataExchange.sFile, CFileTools2.GetFileExt(dataExchange.sFile), dataExchange.sLogFilePath, dataExchange.sPagesRange, dataExchange.nColorPages, dataExchange.nGrayPages)
        Catch ex As Exception
            Dim sError = "CGDIImageHelper::CalculateColorPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'"
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, sError)
            nRetCode = ERetCode.rc_UndefinedError
        End Try
        Return nRetCode
    End Function

    ''' <summary>
    ''' Worker for the public CalculateTotalPagesQuantity: reads the frame count and lets
    ''' CCommon.CalculateTotalPagesQuantity reduce it by sPagesRange. nPages is zeroed first, so it
    ''' stays 0 when an exception is logged.
    ''' </summary>
    Private Function CalculateTotalPagesQuantity(gdiImg As Drawing.Image, ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Dim nRetCode = ERetCode.rc_UndefinedError
        dataExchange.nPages = 0
        Try
            Dim nPages = gdiImg.GetFrameCount(GetFrameDimensionID(gdiImg))
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(nPages, dataExchange.sPagesRange)
            nRetCode = ERetCode.rc_Ok
        Catch ex As Exception
            Dim sError = "CGDIImageHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'"
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, sError)
            nRetCode = ERetCode.rc_UndefinedError
        End Try
        Return nRetCode
    End Function

    ''' <summary>
    ''' Image.FromFile keeps the file open until the image is disposed, so every successful open
    ''' needs a matching CloseDoc. On failure gdiImg stays Nothing, the exception is logged to
    ''' m_sLogFilePath and rc_FileLoadingFailed is returned.
    ''' </summary>
    Private Function OpenFile(sFile As String, ByRef gdiImg As Drawing.Image) As ERetCode
        gdiImg = Nothing
        Try
            gdiImg = Drawing.Image.FromFile(sFile)
            Return ERetCode.rc_Ok
        Catch ex As Exception
            Dim sError = "CGDIImageHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'"
            CLogging.ErrorMsgToLog(m_sLogFilePath, sError)
        End Try
        Return ERetCode.rc_FileLoadingFailed
    End Function

    ''' <summary>
    ''' Disposes the image, releases it as a COM object if it is one, runs a full collection and
    ''' waits for pending finalizers, then clears the caller's reference. Errors during release are
    ''' ignored, and nothing happens when CCOMHelper.ValidateObject rejects the reference.
    ''' </summary>
    Private Sub CloseDoc(ByRef gdiImg As Drawing.Image)
        If CCOMHelper.ValidateObject(gdiImg) Then
            Try
                gdiImg.Dispose()
                If Marshal.IsComObject(gdiImg) Then Marshal.FinalReleaseComObject(gdiImg)
                GC.Collect()
                GC.WaitForPendingFinalizers()
                gdiImg = Nothing
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs one operation on one file: store the log path, open, invoke fpf with the open image and
    ''' the same data-exchange object, then close. The log path must be stored before OpenFile. When
    ''' opening fails, fpf never runs and the open error is returned; otherwise fpf's result is
    ''' returned after the image is closed.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As IDocInfo.CDataExchange, fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        Dim nRetCode = ERetCode.rc_UndefinedError
        m_sLogFilePath = dataExchange.sLogFilePath
        Dim gdiImg As Drawing.Image = Nothing
        nRetCode = OpenFile(dataExchange.sFile, gdiImg)
        If nRetCode <> ERetCode.rc_Ok Then
            Return nRetCode
        End If
        nRetCode = fpf.Invoke(gdiImg, dataExchange)
        CloseDoc(gdiImg)
        Return nRetCode
    End Function

    ''' <summary>
    ''' Returns the first codec from GetImageDecoders whose FormatID equals the format's Guid, or
    ''' Nothing when none matches; the result is what Save receives for JPEG and TIFF output.
    ''' </summary>
    Private Function GetEncoder(format As Drawing.Imaging.ImageFormat) As Drawing.Imaging.ImageCodecInfo
        For Each codec As Drawing.Imaging.ImageCodecInfo In Drawing.Imaging.ImageCodecInfo.GetImageDecoders()
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the open image as dataExchange.outFileType under sOutFolder: PNG and JPEG give one
    ''' file per page, and TIFF gives one multi-page file. Every page is written regardless of
    ''' sPagesRange. A type with no extension from FileType2Ext returns rc_UnsupportedFileType
    ''' before anything is written. A type with an extension but no case below returns
    ''' rc_UndefinedError. An exception is logged and returns rc_FileConvertingFailed, and pages
    ''' saved before it stay on disk.
    ''' </summary>
    Private Function ConvertFile(gdiImg As Drawing.Image, ByRef dataExchange As IDocInfo.Convert_DataExchange) As ERetCode
        Dim nRetCode = ERetCode.rc_UndefinedError
        Dim sFileExt = CFileTools2.GetFileExt(dataExchange.sFile)
        Dim sOutFileExt = CDIHelper.FileType2Ext(dataExchange.outFileType)
        If IsNothing(sOutFileExt) Then
            Return ERetCode.rc_UnsupportedFileType
        End If
        Try
            Dim ObjDimension = GetFrameDimensionID(gdiImg)
            Dim pageCount = gdiImg.GetFrameCount(ObjDimension)
            Select Case dataExchange.outFileType
                Case IDocInfo.EFileType.png
                    For page = 1 To pageCount
                        gdiImg.SelectActiveFrame(ObjDimension, page - 1)
                        ' For the name "scan" from GetFileName and page 2, the file name is "scan
                        ' (page 2)" followed by sOutFileExt, combined with sOutFolder and then
                        ' passed through CreateUnicueFileName.
                        Dim sOutFilePath_ = CFileTools2.CombinePath(dataExchange.sOutFolder, CFileTools2.GetFileName(dataExchange.sFile) & " (page " & page.ToString & ")" & sOutFileExt)
                        Dim sOutFilePath As String = CFileTools2.CreateUnicueFileName(sOutFilePath_, False)
                        gdiImg.Save(sOutFilePath, Drawing.Imaging.ImageFormat.Png)
                    Next
                    nRetCode = ERetCode.rc_Ok
                Case IDocInfo.EFileType.jpeg
                    Dim jgpEncoder As Drawing.Imaging.ImageCodecInfo = GetEncoder(Drawing.Imaging.ImageFormat.Jpeg)
                    ' A single quality parameter taken from nJPGQuality, built once and reused for
                    ' every page.
                    Dim jgpEncoderParameters = New Drawing.Imaging.EncoderParameters(1)
                    jgpEncoderParameters.Param(0) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, dataExchange.nJPGQuality)
                    For page = 1 To pageCount
                        gdiImg.SelectActiveFrame(ObjDimension, page - 1)
                        Dim sOutFilePath_ = CFileTools2.CombinePath(dataExchange.sOutFolder, CFileTools2.GetFileName(dataExchange.sFile) & " (page " & page.ToString & ")" & sOutFileExt)
                        Dim sOutFilePath As String = CFileTools2.CreateUnicueFileName(sOutFilePath_, False)
                        gdiImg.Save(sOutFilePath, jgpEncoder, jgpEncoderParameters)
                    Next
                    nRetCode = ERetCode.rc_Ok
                Case IDocInfo.EFileType.tiff
                    Dim tiffEncoder As Drawing.Imaging.ImageCodecInfo = GetEncoder(Drawing.Imaging.ImageFormat.Tiff)
                    Dim tiffEncoderParameters = New Drawing.Imaging.EncoderParameters(2)
                    ' Param(0) carries the compression as GDI+ EncoderValue numbers: 4 is CCITT4
                    ' for G4, 3 is CCITT3 for G3, 6 is none, 5 is RLE for PackBits, and 2 is LZW
                    ' for any other setting.
                    Select Case dataExchange.nTIFFCompression
                        Case IDocInfo.ECompression.G4
                            tiffEncoderParameters.Param(0) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, 4L)
                            Exit Select
                        Case IDocInfo.ECompression.G3
                            tiffEncoderParameters.Param(0) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, 3L)
                            Exit Select
                        Case IDocInfo.ECompression.None
                            tiffEncoderParameters.Param(0) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, 6L)
                            Exit Select
                        Case IDocInfo.ECompression.PackBits
                            tiffEncoderParameters.Param(0) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, 5L)
                            Exit Select
                        Case Else
                            tiffEncoderParameters.Param(0) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, 2L)
                            Exit Select
                    End Select
                    ' One output file for all pages, named after the source with no page suffix.
                    Dim sOutFilePath_ = CFileTools2.CombinePath(dataExchange.sOutFolder, CFileTools2.GetFileName(dataExchange.sFile) & sOutFileExt)
                    Dim sOutFilePath = CFileTools2.CreateUnicueFileName(sOutFilePath_, False)
                    ' 18 is EncoderValue.MultiFrame. The first Save opens the TIFF and keeps
                    ' it open for the SaveAdd calls, until the SaveAdd with 20 (Flush) closes it.
                    tiffEncoderParameters.Param(1) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, 18L)
                    gdiImg.Save(sOutFilePath, tiffEncoder, tiffEncoderParameters)
                    ' Page 1 was written by Save, so appending starts at page 2. 23 is
                    ' EncoderValue.FrameDimensionPage, which makes each SaveAdd append the
                    ' active frame as a new page. Mono's libgdiplus writes every frame in that
                    ' Save and has no SaveAdd, so nothing is appended or flushed there.
                    For page = 2 To If(IsNothing(Type.GetType("Mono.Runtime")), pageCount, 1)
                        tiffEncoderParameters.Param(1) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, 23L)
                        gdiImg.SelectActiveFrame(ObjDimension, page - 1)
                        gdiImg.SaveAdd(tiffEncoderParameters)
                    Next page
                    tiffEncoderParameters.Param(1) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, 20L)
                    If IsNothing(Type.GetType("Mono.Runtime")) Then gdiImg.SaveAdd(tiffEncoderParameters)
                    nRetCode = ERetCode.rc_Ok
            End Select
        Catch ex As Exception
            Dim sError = "CGDIImageHelper::ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'"
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, sError)
            nRetCode = ERetCode.rc_FileConvertingFailed
        End Try
        Return nRetCode

    End Function

    ''' <summary>
    ''' Each public entry point passes ProcessFile a lambda that forwards the opened image and the
    ''' data exchange to the matching private worker, so opening and disposing happen in one place.
    ''' </summary>
    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Return ProcessFile(dataExchange, Function(gdiImg As Object, ByRef dataExchange_ As IDocInfo.CDataExchange) As ERetCode
                                             Return CalculateTotalPagesQuantity(gdiImg, dataExchange_)
                                         End Function)
    End Function

    ''' <summary>
    ''' Fills nColorPages and nGrayPages for the requested range; nPages ends at 0.
    ''' </summary>
    Public Function CalculateColorPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Return ProcessFile(dataExchange, Function(gdiImg As Object, ByRef dataExchange_ As IDocInfo.CDataExchange) As ERetCode
                                             Return CalculateColorPagesQuantity(gdiImg, dataExchange_)
                                         End Function)
    End Function

    ''' <summary>
    ''' The private ConvertFile writes the output files while ProcessFile holds the source image
    ''' open.
    ''' </summary>
    Public Function ConvertFile(ByRef dataExchange As IDocInfo.Convert_DataExchange) As ERetCode
        Return ProcessFile(dataExchange, Function(gdiImg As Object, ByRef dataExchange_ As IDocInfo.CDataExchange) As ERetCode
                                             Return ConvertFile(gdiImg, dataExchange_)
                                         End Function)
    End Function


End Class
