' Holds shared helpers for ABCpdf documents and printing: unit conversions, placing a source page
' on a printer page, adjusting render DPI to reach a requested output size, rotating pages,
' building output file names from templates, and stamping watermark images with optional link
' annotations. The page routines read settings from data.m_cmdSet. StampPage also shares an
' image-object table through data.m_hlpVars, so an image file loaded for one page is reused on
' later pages. The stamping code expects abcDoc.Rect to hold the page area when it is called,
' which RotatePage sets up by resetting Rect to the CropBox.
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Printing
Imports System.IO
Imports System.Runtime.InteropServices
Imports WebSupergoo.ABCpdf10

Public Class CUtilites

    ''' <summary>
    ''' Declares the Win32 SetDefaultPrinter export from Winspool.drv; the Unicode charset makes the
    ''' marshaller pass the name as a wide string.
    ''' </summary>
    <DllImport("Winspool.drv", CharSet:=CharSet.Unicode)>
    Public Shared Function SetDefaultPrinter(ByVal printerName As String) As Boolean
    End Function

    Public Shared Function GetNumberOfLogicalProcessors() As Integer
        Dim processorCounter As Integer = 0
        ' Adds up NumberOfLogicalProcessors from every Win32_ComputerSystem instance that WMI
        ' returns. The property comes back as Object and is converted implicitly, and the result
        ' is 0 if the query returns no instance.
        For Each proc As System.Management.ManagementBaseObject In New System.Management.ManagementObjectSearcher("Select * from Win32_ComputerSystem").Get()
            processorCounter += proc("NumberOfLogicalProcessors")
        Next
        Return processorCounter
    End Function
    Public Shared Function GetMaxThreadsQty()
        ' Doubles the logical processor count and passes 1 as the floor argument to CMath.Maximum,
        ' so 4 logical processors give 8. The function has no declared return type, so it returns
        ' Object.
        Return CMath.Maximum(1, GetNumberOfLogicalProcessors() * 2)
    End Function

    ''' <summary>
    ''' Convert abc units to point
    ''' </summary>
    ''' <param name="src"> value in abc units</param>
    ''' <returns>value in points</returns>
    Public Shared Function ABC2Point(ByVal src As Double) As Double
        ' Multiplies by 100/72, so 72 becomes 100; Point2ABC reverses this.
        Return src * 100.0 / 72.0
    End Function


    ''' <summary>
    ''' Convert point to abc units
    ''' </summary>
    ''' <param name="src">value in points</param>
    ''' <returns>value in abc units</returns>
    Public Shared Function Point2ABC(ByVal src As Double) As Double
        ' Multiplies by 72/100, so 100 becomes 72; src is a Double, so no integer division takes
        ' place.
        Return src * 72 / 100
    End Function

    ''' <summary>
    ''' Convert framework units to point
    ''' </summary>
    ''' <param name="src">value in framework units</param>
    ''' <returns>value in points</returns>
    Public Shared Function Framework2Point(ByVal src As Double) As Double
        ' Multiplies by 100/96, so 96 becomes 100.
        Return src * 100.0 / 96.0
    End Function

    ''' <summary>
    ''' Convert mm to points
    ''' </summary>
    ''' <param name="src">value in mm</param>
    ''' <returns>value in point</returns>
    Public Shared Function MM2Point(ByVal src As Double) As Double
        ' Dividing by 0.254 maps 25.4 to 100, the same 100-per-inch scale that ABC2Point gives
        ' from 72-per-inch values.
        Return src / 0.254
    End Function
    Public Shared Function Inches2ABC(ByVal src As Double) As Double
        ' Multiplies by 72 per inch, so 1.5 gives 108.
        Return src * 72
    End Function

    Public Shared Function GetPageRotation(ByRef abcDoc As Doc) As Integer
        ' Reads the Rotate entry of the document's current page.
        Return abcDoc.GetInfoInt(abcDoc.Page, "Rotate")
    End Function


    Public Shared Function DivRemainder(ByVal a As Integer, ByVal b As Integer) As Integer
        If b = 0 Then Return 0

        ' VB's "/" is floating-point division, and assigning the quotient to an Integer rounds it
        ' (ties go to even) instead of truncating, so the result falls between -b/2 and b/2.
        ' Examples with b=360: 270 gives f=0.75, i=1, result -90; 450 gives 90; 180 gives f=0.5,
        ' i=0, result 180; 540 gives f=1.5, i=2, result -180.
        Dim f As Double = a / b
        Dim i As Integer = f
        Return (f - i) * b
    End Function

    ''' <summary>
    ''' Returns the rotation angle, the scaled page rectangle with its origin, and the drawable area
    ''' at 0,0. These values come from the source page size, the printer page size and margins, and
    ''' the auto-rotate, scale, centering and preprocessing options.
    ''' </summary>
    Public Shared Function GetPrnPageMetrix(ByVal srcPageWidth As Double, _
                                            ByVal srcPageHeight As Double, _
                                            ByVal prnPageMarginXLeft As Double, _
                                            ByVal prnPageMarginYTop As Double, _
                                            ByVal prnPageMarginXRight As Double, _
                                            ByVal prnPageMarginYBottom As Double, _
                                            ByVal prnPageWidth As Double, _
                                            ByVal prnPageHeight As Double, _
                                            ByVal bAutoRotate As Boolean, _
                                            ByVal nScaleMode As Integer, _
                                            ByVal bCenter As Boolean, _
                                            ByVal nPageProcMode As PagePreprocessingMode, _
                                            ByVal abcRotationInfo As Integer) As CPageMetrix

        ' The drawable area is the printer page minus both margins on each axis.
        Dim drwAreaWidth = prnPageWidth - (prnPageMarginXLeft + prnPageMarginXRight)
        Dim drwAreaHeight = prnPageHeight - (prnPageMarginYTop + prnPageMarginYBottom)
        ' Normalizes the rotation, so a Rotate value of 270 becomes -90 and 450 becomes 90.
        Dim pageRotationAngle As Double = DivRemainder(abcRotationInfo, 360)
        ' Marks a quarter-turn source page; without auto-rotate, such a page is fitted with its
        ' width against the area height.
        Dim src90Rotated = (90.0 = pageRotationAngle) Or (-90.0 = pageRotationAngle) Or (270.0 = pageRotationAngle) Or (-270.0 = pageRotationAngle)

        ' Swap values and margins to rotate printing area
        If bAutoRotate And Not srcPageWidth = srcPageHeight And Not drwAreaWidth = drwAreaHeight And Not ((srcPageWidth > srcPageHeight) = (drwAreaWidth > drwAreaHeight)) Then
            ' Reached only with auto-rotate on, when neither the source nor the area is square and
            ' their orientations differ (for example a 600x800 source on a 1000x700 area). The
            ' printer page, the drawable area and the margins are then swapped, pairing left with
            ' top and right with bottom.
            Dim tmp As Double

            tmp = prnPageWidth
            prnPageWidth = prnPageHeight
            prnPageHeight = tmp

            tmp = prnPageMarginXLeft
            prnPageMarginXLeft = prnPageMarginYTop
            prnPageMarginYTop = tmp

            tmp = drwAreaWidth
            drwAreaWidth = drwAreaHeight
            drwAreaHeight = tmp

            tmp = prnPageMarginXRight
            prnPageMarginXRight = prnPageMarginYBottom
            prnPageMarginYBottom = tmp


            ' Folds the angle into (-180, 180] and then forces a quarter turn: a positive angle
            ' becomes 90 and anything else becomes -90, so 0 gives -90 and -180 gives 90.
            If pageRotationAngle <= -180.0 Then
                pageRotationAngle += 360.0
            ElseIf pageRotationAngle > +180.0 Then
                pageRotationAngle -= 360.0
            End If


            If pageRotationAngle > 0 Then
                pageRotationAngle = 90
            Else
                pageRotationAngle = -90
            End If

        Else
            ' When no orientation swap happened, auto-rotate discards a quarter turn (90 becomes
            ' 0) and keeps only a half turn of ±180.
            If bAutoRotate Then
                If Not pageRotationAngle = +180.0 And Not pageRotationAngle = -180.0 Then
                    pageRotationAngle = 0
                End If
            End If
        End If

        Dim pageOriginOnPrintableAreaTop As Double
        Dim pageOriginOnPrintableAreaLeft As Double

        ' A negative nScaleMode is a fixed percentage, 0 only shrinks pages that are too large, 1
        ' always fits and may enlarge, and 3 fills the area and may overflow one side. Any other
        ' value leaves the size unchanged.
        Select Case nScaleMode
            Case Is < 0

                ' -150 gives a factor of 1.5, so a 400x600 page becomes 600x900.
                Dim scale = Math.Abs(nScaleMode) / 100.0
                srcPageWidth *= scale
                srcPageHeight *= scale

            Case 0
                If Not bAutoRotate And src90Rotated Then
                    ' Fit page on rotated page

                    If srcPageWidth > drwAreaHeight Or srcPageHeight > drwAreaWidth Then
                        ' For a quarter-turn page, the width is measured against the area height.
                        ' A 600x800 page on a 700x500 area gives r1=500/600=0.833 and
                        ' r2=700/800=0.875, so the page becomes 500x666.7.
                        Dim r1 As Double = drwAreaHeight / srcPageWidth
                        Dim r2 As Double = drwAreaWidth / srcPageHeight
                        Dim r = Math.Min(r1, r2)
                        srcPageWidth *= r
                        srcPageHeight *= r
                    End If
                Else
                    If srcPageWidth > drwAreaWidth Or srcPageHeight > drwAreaHeight Then
                        ' Taking the smaller ratio keeps the aspect ratio and fits both sides. A
                        ' 1200x800 page on a 1000x700 area gives r=min(0.833, 0.875), so the page
                        ' becomes 1000x666.7.
                        Dim r1 As Double = drwAreaWidth / srcPageWidth
                        Dim r2 As Double = drwAreaHeight / srcPageHeight
                        Dim r = Math.Min(r1, r2)
                        srcPageWidth *= r
                        srcPageHeight *= r
                    End If
                End If

            Case 1
                ' Fit printing area

                If Not bAutoRotate And src90Rotated Then
                    ' Fit page on rotated page

                    Dim r1 As Double = drwAreaHeight / srcPageWidth
                    ' Same ratios as mode 0, but without the size check, so a smaller page is
                    ' enlarged until one side meets the area.
                    Dim r2 As Double = drwAreaWidth / srcPageHeight
                    Dim r = Math.Min(r1, r2)
                    srcPageWidth *= r
                    srcPageHeight *= r
                Else
                    Dim r1 As Double = drwAreaWidth / srcPageWidth
                    Dim r2 As Double = drwAreaHeight / srcPageHeight
                    Dim r = Math.Min(r1, r2)
                    srcPageWidth *= r
                    srcPageHeight *= r
                End If

            Case 3
                ' Fill printing area

                If Not bAutoRotate And src90Rotated Then
                    'if srcPage 90 rotated it means that page rowth <-> printingAreaHeight
                    Dim r1 As Double = drwAreaHeight / srcPageWidth
                    Dim r2 As Double = drwAreaWidth / srcPageHeight

                    ' The larger ratio makes the page cover the whole area while one side
                    ' overflows. A 500x500 page on a 700x1000 area (height by width) gives
                    ' r=max(1.4, 2)=2, so the page becomes 1000x1000.
                    Dim r = Math.Max(r1, r2)

                    srcPageWidth *= r
                    srcPageHeight *= r
                Else
                    'if srcPage is not 90 rotated assume srcPage.rowth <-> printingAreaWidth

                    Dim r1 As Double = drwAreaWidth / srcPageWidth
                    Dim r2 As Double = drwAreaHeight / srcPageHeight

                    Dim r = Math.Max(r1, r2)

                    srcPageWidth *= r
                    srcPageHeight *= r
                End If
        End Select

        ' Without centering, the page is placed at the origin of the printable area.
        pageOriginOnPrintableAreaLeft = 0
        pageOriginOnPrintableAreaTop = 0
        If bCenter Then
            If Not bAutoRotate And src90Rotated Then
                ' For a quarter-turn page without auto-rotate, each axis is centered against the
                ' other page dimension: top uses the printer width against the page height, and
                ' left uses the printer height against the page width.
                pageOriginOnPrintableAreaTop = (prnPageWidth - srcPageHeight) / 2
                pageOriginOnPrintableAreaLeft = (prnPageHeight - srcPageWidth) / 2
            Else
                pageOriginOnPrintableAreaLeft = (prnPageWidth - srcPageWidth) / 2
                pageOriginOnPrintableAreaTop = (prnPageHeight - srcPageHeight) / 2
            End If
            Select Case nPageProcMode
                Case PagePreprocessingMode.XPS
                    ' In XPS mode, half of the summed margins is added; margins of 20 and 40 shift
                    ' the origin by 30.
                    pageOriginOnPrintableAreaLeft += (prnPageMarginXLeft + prnPageMarginXRight) / 2
                    pageOriginOnPrintableAreaTop += (prnPageMarginYTop + prnPageMarginYBottom) / 2
                Case Else
                    If Not bAutoRotate And src90Rotated Then
                        ' In every other mode, half of the summed margins is subtracted instead; a
                        ' rotated page takes the left and right margins off its top.
                        pageOriginOnPrintableAreaTop -= (prnPageMarginXLeft + prnPageMarginXRight) / 2
                        pageOriginOnPrintableAreaLeft -= (prnPageMarginYTop + prnPageMarginYBottom) / 2
                    Else
                        pageOriginOnPrintableAreaLeft -= (prnPageMarginXLeft + prnPageMarginXRight) / 2
                        pageOriginOnPrintableAreaTop -= (prnPageMarginYTop + prnPageMarginYBottom) / 2
                    End If
            End Select
        End If

        ' The second rectangle is the drawable area, swapped when auto-rotate changed the
        ' orientation.
        Return New CPageMetrix( _
                pageRotationAngle, _
                New RectangleF( _
                            pageOriginOnPrintableAreaLeft, _
                            pageOriginOnPrintableAreaTop, _
                            srcPageWidth, _
                            srcPageHeight), _
                New RectangleF(0, 0, drwAreaWidth, drwAreaHeight))
    End Function
    Public Shared Sub CalculateDPIToScale( _
        ByVal srcWidth As Double, _
        ByVal srcHeight As Double, _
        ByVal dstWidth As Double, _
        ByVal dstHeight As Double, _
        ByVal bKeepProportins As Boolean, _
        ByVal nScaleMode As Integer, _
        ByRef dpiX As Double, _
        ByRef dpiY As Double)

        ' A side given as 0 follows the other side's ratio: width 500 for 1000x800 gives height 400.
        If dstWidth = 0 Then dstWidth = dstHeight * srcWidth / srcHeight
        If dstHeight = 0 Then dstHeight = dstWidth * srcHeight / srcWidth
        ' The smaller of the two ratios keeps the proportions. Scale mode 0 caps the ratio at 1,
        ' so the output is never enlarged. A 1000x800 source with a 500x500 target gives r=0.5,
        ' which yields 500x400.
        If bKeepProportins Then
            Dim r1 As Double = dstHeight / srcHeight
            Dim r As Object = CMath.Minimum(dstWidth / srcWidth, r1)
            If nScaleMode = 0 And r > 1 Then
                r = 1
            End If
            dstHeight = r * srcHeight
            dstWidth = r * srcWidth
        End If

        ' Both DPI values are scaled by the final size ratio; with a ratio of 0.5, 200 dpi becomes
        ' 100. If both targets are 0, both DPI values become 0, which ScalePage avoids by
        ' returning earlier.
        dpiX *= (dstWidth / srcWidth)
        dpiY *= (dstHeight / srcHeight)
    End Sub

    Public Shared Sub ScalePage(ByRef abcDoc As Doc, ByRef data As CABCHelperData)
        ' With no target width or height given, the command's resolutions are simply applied as
        ' the render DPI.
        If 0.0 = data.m_cmdSet.m_fNewHeight And 0.0 = data.m_cmdSet.m_fNewWidth Then
            abcDoc.Rendering.DotsPerInchX = data.m_cmdSet.m_nHRes
            abcDoc.Rendering.DotsPerInchY = data.m_cmdSet.m_nVRes
            Exit Sub
        End If

        ' Reads the current page object so its Rotation decides which media-box side maps to which
        ' output axis.
        Dim page = TryCast(abcDoc.ObjectSoup(abcDoc.Page), Objects.Page)

        Dim srcWidth As Double = 0
        Dim srcHeight As Double = 0

        Dim pageRotationInfo = page.Rotation


        ' The source size in pixels is the DPI times the side in inches. A media box width of 612
        ' gives 850 from ABC2Point, which is 8.5 inches and therefore 1700 pixels at 200 dpi. A 90
        ' or 270 rotation swaps the axes.
        If pageRotationInfo = 90 OrElse pageRotationInfo = 270 Then
            'portrait
            srcWidth = abcDoc.Rendering.DotsPerInchY * ABC2Point(abcDoc.MediaBox.Height) / 100.0
            srcHeight = abcDoc.Rendering.DotsPerInchX * ABC2Point(abcDoc.MediaBox.Width) / 100.0
        Else
            'landscape
            srcWidth = abcDoc.Rendering.DotsPerInchX * ABC2Point(abcDoc.MediaBox.Width) / 100.0
            srcHeight = abcDoc.Rendering.DotsPerInchY * ABC2Point(abcDoc.MediaBox.Height) / 100.0
        End If

        ' The DotsPerInch properties are passed ByRef, so VB copies the scaled values back into
        ' abcDoc.Rendering when the call returns.
        CalculateDPIToScale _
        ( _
                srcWidth, _
                srcHeight, _
                data.m_cmdSet.m_fNewWidth, _
                data.m_cmdSet.m_fNewHeight, _
                data.m_cmdSet.m_bKeepProportins, _
                data.m_cmdSet.m_nScaleMode, _
                abcDoc.Rendering.DotsPerInchX, _
                abcDoc.Rendering.DotsPerInchY _
        )
    End Sub
    Public Shared Sub RotatePage(ByRef abcDoc As Doc, ByRef data As CABCHelperData)
        Dim newPageRotationInfoAngle As Integer = 0
        Dim page = TryCast(abcDoc.ObjectSoup(abcDoc.Page), Objects.Page)
        ' The auto modes store 270 when the page has the wrong orientation; otherwise Exit Select
        ' leaves 0, which clears any existing rotation. Other values add the requested angle to
        ' the current rotation without wrapping, so 90 on a page at 270 stores 360.
        Select Case data.m_cmdSet.m_nRotationAngle
            Case AutorotationMode.AutoPortright
                If abcDoc.MediaBox.Width > abcDoc.MediaBox.Height Then
                    newPageRotationInfoAngle = 270
                Else
                    Exit Select
                End If
            Case AutorotationMode.AutoLandscape
                If abcDoc.MediaBox.Width < abcDoc.MediaBox.Height Then
                    newPageRotationInfoAngle = 270
                Else
                    Exit Select
                End If
            Case Else
                newPageRotationInfoAngle = data.m_cmdSet.m_nRotationAngle + page.Rotation
        End Select

        page.Rotation = newPageRotationInfoAngle
        ' Resets the drawing rectangle to the crop box so that later stamping starts from the
        ' visible page area.
        abcDoc.Rect.SetRect(abcDoc.CropBox)
    End Sub

    Public Shared Function GenerateOutFileName( _
            ByVal sTemplate As String, _
            ByVal sSrcFilePath As String, _
            ByVal nPageNumber As Integer, _
            ByRef data As CABCHelperData, _
            ByVal bUnique As Boolean) As String

        '%DFNAME%-%DFNAME%-%PAGENO%.%DFEXT%


        Dim sRes As String = sTemplate.Replace("%SFNAME%", CFileTools2.GetFileName(sSrcFilePath))
        ' Placeholders are replaced in sequence and case-sensitively, so any placeholder text
        ' inside an earlier substituted value is also replaced by the later calls.
        sRes = sRes.Replace("%DFNAME%", CFileTools2.GetFileName(data.m_cmdSet.m_sOutputFileName))
        sRes = sRes.Replace("%PAGENO%", nPageNumber.ToString)
        sRes = sRes.Replace("%DFEXT%", CFileTools2.GetFileTypeExt(data.m_cmdSet.m_nOutputFMT))
        sRes = sRes.Replace("%HDIRNAME%", data.m_hlpVars.m_sHelperFolder)
        sRes = sRes.Replace("%ODIRNAME%", data.m_cmdSet.m_sOutputFolderPath)
        sRes = sRes.Replace("%SFNAME%", CFileTools2.GetFileName(sSrcFilePath))

        ' Only when bUnique is set is the finished name passed through
        ' CFileTools2.CreateUnicueFileName.
        If bUnique Then
            sRes = CFileTools2.CreateUnicueFileName(sRes, False)
        End If
        Return sRes
    End Function
    Public Shared Sub WatermarkOnPage(ByRef abcDoc As Doc, ByRef data As CABCHelperData)
        'WMVertPos:bottom;WMHorPos:right;WMOffsetSize:5;WMBGAlpha:128;WMBGColor:FF00FF;Image:watermark.jpg
        'formats: VertPos:(top|center|bottom); HorPos:(left|center|right)
        'pg 
        'Page range for watermarking (For example, the following parameter says: put watermack on all even pages; 
        'the first page is page 1).
        '/pg:2-1e


        If Not IsNothing(data.m_cmdSet.m_Watermarks) Then
            ' Stamps each watermark whose page range contains the current page number, in list
            ' order, so later stamps are drawn over earlier ones. Nothing is drawn when the list
            ' is Nothing.
            For Each wm In data.m_cmdSet.m_Watermarks
                If wm.m_PagesRange.IsItemInCollection(abcDoc.PageNumber) Then
                    StampPage(abcDoc, wm, data)
                End If
            Next
        End If
    End Sub

    Public Shared Function AddLinkToUri(abcDoc As Doc, rect As XRect, uri As String) As Integer
        ' Creates a link annotation with an empty URI, appends its reference to the page's Annots
        ' array, and takes its rectangle from the document's current Rect. The URI is then set as
        ' a text string, and the new object ID is returned.
        Dim oid = abcDoc.AddObject("<< /Type /Annot /Subtype /Link /A << /Type /Action /S /URI /URI () >> /Border [0 0 0] >>")
        abcDoc.SetInfo(abcDoc.Page, "/Annots*[]:Ref", oid)
        abcDoc.SetInfo(oid, "/Rect:Rect", abcDoc.Rect.String)
        abcDoc.SetInfo(oid, "/A/URI:Text", uri)
        Return oid
    End Function

    Public Shared Sub StampPage(ByRef abcDoc As Doc, ByRef wm As CWatermark, ByRef data As CABCHelperData)

        Dim im As New XImage

        ' On a load failure, the image is disposed, the error code is recorded in data, and a new
        ' exception carries the file name and cause.
        Try
            im.SetFile(wm.m_sImageFile)
        Catch ex As Exception
            im.Dispose()
            data.m_hlpVars.m_nErrorCode = iRetcode.irc_StampFileLoadingFailed
            Throw New Exception("Unable to load stamp image from file: '" + wm.m_sImageFile + "'. Exception message: '" + ex.Message + "'")
        End Try


        Dim imgWidth As Integer = 0
        Dim imgHeight As Integer = 0

        ' Mode 0 shrinks only: a 1200x600 image on a 600x800 crop box gives scale max(2, 0.75,
        ' 1)=2, so the image becomes 600x300. Mode 1 uses the same ratio without the floor of 1,
        ' so it can enlarge. The sizes are Integer, so the assignments round.
        Select Case wm.m_nScaleMode

            Case 0 ' scale on demand
                Dim hscale As Double
                Dim wscale As Double
                Dim scale As Double
                wscale = (im.BoundingBox.Width() / abcDoc.CropBox.Width)
                hscale = (im.BoundingBox.Height() / abcDoc.CropBox.Height)
                scale = Math.Max(Math.Max(wscale, hscale), 1)
                imgWidth = im.BoundingBox.Width() / scale
                imgHeight = im.BoundingBox.Height() / scale


            Case 1 ' Fit Page
                Dim hscale As Double
                Dim wscale As Double
                Dim scale As Double
                wscale = (im.BoundingBox.Width() / abcDoc.CropBox.Width)
                hscale = (im.BoundingBox.Height() / abcDoc.CropBox.Height)
                scale = Math.Max(wscale, hscale)
                imgWidth = im.BoundingBox.Width() / scale
                imgHeight = im.BoundingBox.Height() / scale

            Case Is < 0 ' fixed size
                Dim sizeRatio As Double

                Dim swidth, sheight As Double

                ' The side that is relatively larger is set to a percentage of the crop box. With
                ' -50 on a 600-wide crop box, the width becomes 300 and the height follows the
                ' image's aspect ratio.
                sizeRatio = Math.Abs(wm.m_nScaleMode) / 100
                swidth = im.BoundingBox.Width() / abcDoc.CropBox.Width
                sheight = im.BoundingBox.Height() / abcDoc.CropBox.Height
                If swidth > sheight Then
                    imgWidth = abcDoc.CropBox.Width * sizeRatio
                    imgHeight = imgWidth * im.BoundingBox.Height / im.BoundingBox.Width
                Else
                    imgHeight = abcDoc.CropBox.Height * sizeRatio
                    imgWidth = imgHeight * im.BoundingBox.Width / im.BoundingBox.Height
                End If

            Case Else ' original size
                imgWidth = im.BoundingBox.Width
                imgHeight = im.BoundingBox.Height
        End Select

        ' A negative picture mode scales the result again; -50 halves both sides.
        If wm.m_nScalePicMode < 0 Then
            imgWidth *= Math.Abs(wm.m_nScalePicMode / 100)
            imgHeight *= Math.Abs(wm.m_nScalePicMode / 100)
        End If

        ' Saves the rectangle as a string and restores it at the end, so each stamp starts from
        ' the same page rectangle.
        Dim sPageRectInfo = abcDoc.Rect.String

        ' The Y axis points up, so moving down means lowering Top. Top keeps the rectangle's top.
        ' Center lowers it by half the free height, so an 800-high rectangle with a 300-high image
        ' moves down 250. Bottom and any other value lower it by the full free height.
        Select Case wm.m_nVertPosition
            Case Position.top
            Case Position.center
                abcDoc.Rect.Top -= ((abcDoc.Rect.Height - imgHeight) / 2.0)
            Case Else
                abcDoc.Rect.Top -= (abcDoc.Rect.Height - imgHeight)
        End Select

        ' Right and center move Left by all or half of the free width; left and any other value
        ' place the left edge at 0.
        Select Case wm.m_nHorPosition
            Case Position.right
                abcDoc.Rect.Left += (abcDoc.Rect.Width - imgWidth)

            Case Position.center
                abcDoc.Rect.Left += ((abcDoc.Rect.Width - imgWidth) / 2.0)

            Case Else
                abcDoc.Rect.Left = 0
        End Select

        Dim horOffset As Double = 0
        Dim vertOffset As Double = 0
        Select Case wm.m_nOffsetMeasure
            Case SizeMeasure.Percents
                ' Percentage offsets are relative to the crop box; 10 on a 600-wide box is 60.
                horOffset = abcDoc.CropBox.Width * wm.m_nHorOffset / 100.0
                vertOffset = abcDoc.CropBox.Height * wm.m_nVertOffset / 100.0
            Case Else
                ' Otherwise, offsets are pixels at the render DPI, converted to inches and then to
                ' 72 per inch; 150 at 150 dpi is 72.
                horOffset = Inches2ABC(wm.m_nHorOffset / abcDoc.Rendering.DotsPerInch)
                vertOffset = Inches2ABC(wm.m_nVertOffset / abcDoc.Rendering.DotsPerInch)
        End Select

        ' A positive horizontal offset moves right, and a positive vertical offset moves down.
        abcDoc.Rect.Left += horOffset
        abcDoc.Rect.Top -= vertOffset

        abcDoc.Rect.Right = abcDoc.Rect.Left + imgWidth
        abcDoc.Rect.Bottom = abcDoc.Rect.Top - imgHeight

        ' Alpha is set before the optional fill, so the background rectangle is drawn with that
        ' transparency.
        abcDoc.Color.Alpha = wm.m_nBGAlpha
        If wm.m_bFillBackground Then
            abcDoc.Color.String = wm.m_nBGColor.String
            abcDoc.FillRect()
        End If

        Dim bUseAlphaChannel = EWMMethod.Alphablend = wm.m_nEWMMethod
        ' The table keys image object IDs by file path and lives in data. The first page that uses
        ' a file embeds the image, and later pages add a copy of that stored object, so the image
        ' data is written only once. bUseAlphaChannel therefore affects only the first embedding.
        If IsNothing(data.m_hlpVars.m_WMObjectsTable) Then
            data.m_hlpVars.m_WMObjectsTable = New Hashtable()
            data.m_hlpVars.m_WMObjectsTable.Add(wm.m_sImageFile, abcDoc.AddImageObject(im, bUseAlphaChannel))
        Else
            Dim oid = data.m_hlpVars.m_WMObjectsTable(wm.m_sImageFile)
            If IsNothing(oid) Then
                data.m_hlpVars.m_WMObjectsTable.Add(wm.m_sImageFile, abcDoc.AddImageObject(im, bUseAlphaChannel))
            Else
                abcDoc.AddImageCopy(oid)
            End If
        End If

        ' An empty URL means no link; otherwise the link covers the stamp, because Rect still
        ' holds the stamp rectangle.
        If "" <> wm.m_sURL Then
            AddLinkToUri(abcDoc, abcDoc.Rect, wm.m_sURL)
        End If

        abcDoc.Rect.String = sPageRectInfo

        ' Clears the loaded image data after the image has been placed.
        im.Clear()
    End Sub

End Class
