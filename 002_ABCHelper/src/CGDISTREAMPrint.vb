' Prints selected pages of an ABCpdf document through System.Drawing.Printing. DoWork configures
' the shared PrintDocument: copies, collation, paper size, orientation, duplex and tray. It
' attaches PrintPage and calls Print, which raises PrintPage once per page. Each PrintPage call
' takes the next page number from the CListOfPages, sets ABCpdf rendering options and can flatten
' transparency. It then calls RenderPage2Stream to compute placement and rotation and to render
' the page as EMF or PNG, and draws the result into the printer Graphics. The fields set in DoWork
' and PrintPage are read by RenderPage2Stream and DOCPage2GDIStream, so those two only work inside
' a PrintPage call.
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Drawing.Text
Imports System.Drawing.Printing
Imports System.Printing
Imports WebSupergoo.ABCpdf10
Imports WebSupergoo.ABCpdf10.Operations

Public Class CGDISTREAMPrint

    Public m_Data As CABCHelperData = Nothing
    Private m_renderingPageSettings As CRenderingPageSettings = Nothing
    Private m_listOfPages As CListOfPages = Nothing
    ''' <summary>
    ''' Grows by the copy count for each page that is actually drawn. DoWork returns it, and it is
    ''' reset to 0 when Print throws or the page list is empty.
    ''' </summary>
    Private m_nProcessedPagesCounter As Integer = 0
    Private m_abcItem As CABCListItem = Nothing
    ''' <summary>
    ''' Crop box of the page being printed, set in PrintPage. RenderPage2Stream derives the source
    ''' page size from it.
    ''' </summary>
    Private m_CropBox As XRect = Nothing
    ''' <summary>
    ''' Page rotation read in PrintPage and passed to CUtilites.GetPrnPageMetrix.
    ''' </summary>
    Private m_ABCRotationInfo As Integer = 0
    ''' <summary>
    ''' Document page number currently printed, used for the page-number stamp and in error
    ''' messages.
    ''' </summary>
    Public m_nPageNum As Integer = 0

    Public Sub New(ByRef data As CABCHelperData)
        Me.m_Data = data
    End Sub

    Public Function DoWork(ByRef abcItem As CABCListItem, ByRef listOfPages As CListOfPages) As Integer
        m_Data.SpannedMsgToLog("CGDISTREAMPrint::DoWork() entry point")
        Dim PD As PrintDocument = m_Data.m_hlpVars.m_PD
        Dim sOldPrinterName As String = m_Data.m_hlpVars.m_sOldPrinterName
        ' StandardPrintController sends pages to the printer without showing a progress dialog.
        PD.PrintController = New StandardPrintController
        PD.DocumentName = CFileTools2.GetFileNameExt(abcItem.m_sLoadedFilePath)
        PD.PrinterSettings.Copies = CShort(Me.m_Data.m_cmdSet.m_nCopiesToPrint)
        PD.PrinterSettings.Collate = Me.m_Data.m_cmdSet.m_bCollatePrintedCopies
        Dim bColorSupporting As Boolean = PD.PrinterSettings.SupportsColor
        ' set the size of paper
        If Me.m_Data.m_cmdSet.m_nPaperSizeID <> -1 Then
            Dim ps As PaperSize
            ' Picks the first paper size whose RawKind equals the requested ID. If none matches,
            ' the printer's default paper stays; an ID of -1 skips the search.
            For Each ps In PD.PrinterSettings.PaperSizes
                If ps.RawKind = Me.m_Data.m_cmdSet.m_nPaperSizeID Then
                    PD.DefaultPageSettings.PaperSize = ps
                    Exit For
                End If
            Next ps
        End If
        ' set the orientation of paper
        Select Case (Me.m_Data.m_cmdSet.m_nPageOrientation)
            Case EPageOrientation.Portright
                PD.DefaultPageSettings.Landscape = False
            Case EPageOrientation.Landscape
                PD.DefaultPageSettings.Landscape = True
        End Select

        If PD.PrinterSettings.CanDuplex Then
            ' Assigned only when the printer reports duplex support; the duplex mode setting is
            ' used directly as the Duplex value.
            PD.PrinterSettings.Duplex = Me.m_Data.m_cmdSet.m_nDuplexMode
        End If

        Me.m_Data.m_hlpVars.SetPageSource(Me.m_Data.m_cmdSet.m_nPaperSourceTray, abcItem.m_PapSize)

        ' Margins, printable size and resolution are captured after the paper and orientation
        ' changes above, so PrintPage sees the final settings.
        m_renderingPageSettings = New CRenderingPageSettings(PD.DefaultPageSettings)

        Dim PPEH As PrintPageEventHandler = New PrintPageEventHandler(AddressOf Me.PrintPage)

        ' The handler is attached for this call only and removed after printing. Repeated DoWork
        ' calls on the shared PrintDocument therefore do not stack handlers.
        AddHandler PD.PrintPage, PPEH

        If listOfPages.GetItemsCount > 0 Then
            Try
                ' These fields must be set before Print, because PrintPage reads them.
                m_abcItem = abcItem
                m_listOfPages = listOfPages
                ' Print blocks and raises PrintPage repeatedly until a call sets HasMorePages to
                ' False.
                PD.Print()
            Catch ex As Exception
                m_Data.ErrorMsgToLog("DoWork() error: document processing in '" & abcItem.m_sSrcFilePath & "'. Exception message: " & ex.Message)
                ' On an exception the count is discarded, so zero pages are reported even if some
                ' were already sent.
                m_nProcessedPagesCounter = 0
            End Try
        Else
            m_Data.ErrorMsgToLog("DoWork() error: CallMTProcessing() failed for '" & abcItem.m_sSrcFilePath & "'")
            m_nProcessedPagesCounter = 0
        End If

        RemoveHandler PD.PrintPage, PPEH

        ' Restores the default printer name saved in m_hlpVars.
        CUtilites.SetDefaultPrinter(sOldPrinterName)

        Return m_nProcessedPagesCounter
    End Function

    ''' <summary>
    ''' Renders whatever page PrintPage has selected in the document. Any format other than EMF
    ''' yields PNG. Returns Nothing when the renderer gives no data or throws.
    ''' </summary>
    Public Function DOCPage2GDIStream(ByVal fmt As FileFormat) As IO.MemoryStream
        Dim ba As Byte() = Nothing
        Try
            Select Case fmt
                Case FileFormat.EMF
                    ba = m_abcItem.m_abcDoc.Rendering.GetData(".emf")
                Case Else
                    ba = m_abcItem.m_abcDoc.Rendering.GetData(".png")
            End Select
            If IsNothing(ba) Then Return Nothing
            Return New IO.MemoryStream(ba)
        Catch ex As Exception
            m_Data.ErrorMsgToLog("DOCPage2GDIStream() error: m_abcItem.m_abcDoc.Rendering.GetData() failed for page " & m_nPageNum.ToString & ". Exception message: " & ex.Message)
            Return Nothing
        End Try
    End Function

    Public Function RenderPage2Stream() As CRenderedPageDataStream

        Dim rpd As CRenderedPageDataStream = New CRenderedPageDataStream

        ' The crop box size is converted from ABC units to points.
        Dim pageWidth As Double = CUtilites.ABC2Point(m_CropBox.Width)
        Dim pageHeight As Double = CUtilites.ABC2Point(m_CropBox.Height)

        ' Returns the rotation angle, the source rectangle and the printable destination
        ' rectangle. These reflect the page size, hard margins, auto-rotate, scale mode and
        ' centering settings.
        Dim pm As CPageMetrix = CUtilites.GetPrnPageMetrix(pageWidth, pageHeight, _
                                          m_renderingPageSettings.dHardMarginXLeft, m_renderingPageSettings.dHardMarginYTop, m_renderingPageSettings.dHardMarginXRight, m_renderingPageSettings.dHardMarginYBottom, _
                                          m_renderingPageSettings.dWidth, m_renderingPageSettings.dHeight, _
                                          m_Data.m_cmdSet.m_bAutoRotate, _
                                          m_Data.m_cmdSet.m_nScaleMode, _
                                          m_Data.m_cmdSet.m_bCenter, _
                                          PagePreprocessingMode.GDI, m_ABCRotationInfo)

        Dim rot As Double = pm.m_RotAngle
        Dim RSrcRect As RectangleF = pm.m_docRect
        Dim RDstRect As RectangleF = pm.m_pageRect
        ' The horizontal and vertical offsets are set in millimetres and converted to points
        ' before shifting the output rectangle.
        RSrcRect.X += CUtilites.MM2Point(Me.m_Data.m_cmdSet.m_nHorOffset)
        RSrcRect.Y += CUtilites.MM2Point(Me.m_Data.m_cmdSet.m_nVerOffset)
        Dim LeftTopPoint As PointF = New PointF(RSrcRect.X, RSrcRect.Y)
        pageWidth = RSrcRect.Width
        pageHeight = RSrcRect.Height
        ' Each matrix rotates about the output rectangle while keeping its coordinate range. For
        ' 180 degrees x becomes (2*X + W) - x; with X=20 and W=400 the offset is 440, so x=20 maps
        ' to 420 and x=420 maps to 20. For 90 degrees x becomes (2*Y + H) - y, so the rectangle's
        ' vertical span lands on the same numeric range across.
        Select Case rot
            Case 0.0
                ' no rotation is needed
            Case 90.0
                rpd.m_Transform = New Matrix(0.0, 1.0, -1.0, 0.0, CSng(2 * LeftTopPoint.Y + pageHeight), 0.0F)
            Case -90.0
                rpd.m_Transform = New Matrix(0.0, -1.0, 1.0, 0.0, 0.0F, CSng(2 * LeftTopPoint.X + pageWidth))
            Case 180.0, -180.0
                rpd.m_Transform = New Matrix(-1.0, 0.0, 0.0, -1.0, CSng(2 * LeftTopPoint.X + pageWidth), CSng(2 * LeftTopPoint.Y + pageHeight))
        End Select

        ' A setting of 1 or more prints the page as a PNG bitmap, and 0 prints vector EMF. Values
        ' above 1 also cap the DPI in PrintPage.
        If m_Data.m_cmdSet.m_nPrintAsImage >= 1 Then
            rpd.m_nFileFmt = FileFormat.PNG
        Else
            rpd.m_nFileFmt = FileFormat.EMF
        End If

        rpd.m_PageStream = DOCPage2GDIStream(rpd.m_nFileFmt)

        ' On failure the object is still returned, with no stream, rectangles or rendered flag, so
        ' PrintPage draws nothing for this page.
        If IsNothing(rpd.m_PageStream) Then
            m_Data.ErrorMsgToLog("DoRenderPage() failed!")
        Else
            rpd.m_pageRect = RDstRect
            rpd.m_outRect = RSrcRect
            rpd.m_nPageNum = m_nPageNum
            rpd.m_bRendered = True
        End If

        Return rpd

    End Function

    Public Sub PrintPage(ByVal sender As Object, ByVal ev As PrintPageEventArgs)

        ' Increment the number of pages printed.
        m_nPageNum = m_listOfPages.GetItem(m_listOfPages.m_nActualItemPos)
        m_abcItem.m_abcDoc.PageNumber = m_nPageNum

        ' A separate XRect is parsed from the crop box's string form, independent of the
        ' document's CropBox object.
        m_CropBox = New WebSupergoo.ABCpdf10.XRect(m_abcItem.m_abcDoc.CropBox.ToString)

        m_ABCRotationInfo = CUtilites.GetPageRotation(m_abcItem.m_abcDoc)

        ' Uses the higher of the printer's X and Y resolution and falls back to 300 below 72.
        ' Example: a 600x600 printer with PrintAsImage 200 renders at 200 DPI; with PrintAsImage 1
        ' it renders a PNG at 600.
        Dim nrez As Integer = CMath.Maximum(m_renderingPageSettings.nResolutionX, m_renderingPageSettings.nResolutionY)
        If nrez < 72 Then
            nrez = 300
        End If

        If Me.m_Data.m_cmdSet.m_nPrintAsImage > 1 Then
            nrez = CMath.Minimum(Me.m_Data.m_cmdSet.m_nPrintAsImage, nrez)
        End If

        m_abcItem.m_abcDoc.Rendering.DotsPerInch = nrez

        ' Automatic rotation is off because rotation is applied through the transform matrix built
        ' in RenderPage2Stream.
        m_abcItem.m_abcDoc.Rendering.AutoRotate = False
        ' Passes the target printer name to the renderer under the EmfDeviceName info key.
        m_abcItem.m_abcDoc.SetInfo(0, "EmfDeviceName", m_Data.m_cmdSet.m_sPrinterName)

        ' A color space setting of -1 is mapped to enumeration value 0; other values are passed
        ' through.
        If -1 = CInt(m_Data.m_cmdSet.m_nCS) Then
            m_abcItem.m_abcDoc.Rendering.ColorSpace = CType(0, XRendering.ColorSpaceType)
        Else
            m_abcItem.m_abcDoc.Rendering.ColorSpace = m_Data.m_cmdSet.m_nCS
        End If

        m_abcItem.m_abcDoc.Rendering.BitsPerChannel = CInt(m_Data.m_cmdSet.m_nBPC)

        ' Setting both Rect and CropBox to the crop box makes the render cover exactly that area.
        m_abcItem.m_abcDoc.Rect.SetRect(m_CropBox)

        m_abcItem.m_abcDoc.CropBox.SetRect(m_CropBox)

        Dim bSetDefaultSendBG As Boolean = m_Data.m_cmdSet.m_bOverPrint
        If m_Data.m_cmdSet.m_bFlattenPage Then
            ' Transparency on the current page is flattened at the same DPI and color space used
            ' for rendering.
            Dim xPage As WebSupergoo.ABCpdf10.Objects.Page = CType(m_abcItem.m_abcDoc.ObjectSoup(m_abcItem.m_abcDoc.Page), WebSupergoo.ABCpdf10.Objects.Page)
            Dim fo As New FlattenTransparencyOperation
            fo.DotsPerInch = m_abcItem.m_abcDoc.Rendering.DotsPerInch

            If -1 = CInt(m_Data.m_cmdSet.m_nCS) Then
                fo.ColorSpace = CType(0, XRendering.ColorSpaceType)
            Else
                fo.ColorSpace = m_Data.m_cmdSet.m_nCS
            End If

            fo.Flatten(xPage)
        End If

        'Render the page:
        Dim rpd As CRenderedPageDataStream = RenderPage2Stream()
        If IsNothing(rpd) Then
            m_Data.ErrorMsgToLog("PrintPage() failed, because rpd = Nothing")
            ev.Cancel = True
            Return
        End If

        Dim bAnyRenderingDone As Boolean = False
        'Render the page:
        Dim g As Graphics = ev.Graphics
        ' The page unit is set before the transform and clip, which use the coordinates produced
        ' by GetPrnPageMetrix.
        g.PageUnit = GraphicsUnit.Display

        ' save the original graphics state
        Dim gs As Drawing2D.Matrix = Nothing

        If Not IsNothing(rpd.m_Transform) Then
            ' The original transform is kept so it can be restored after drawing. The rotation
            ' matrix is disposed once it has been multiplied in.
            gs = g.Transform
            g.MultiplyTransform(rpd.m_Transform)
            rpd.m_Transform.Dispose()
            rpd.m_Transform = Nothing
        End If

        ' Clipping to the output rectangle cuts off anything drawn outside it.
        g.SetClip(rpd.m_outRect)

        Dim gdiPage As Object = Nothing
        Try
            If Not IsNothing(rpd.m_PageStream) Then
                Select Case rpd.m_nFileFmt
                    Case FileFormat.EMF
                        ' gdiPage is declared as Object, so GetImage and Dispose below are
                        ' late-bound calls on CMetaFileObject or CBitmapObject.
                        gdiPage = New CMetaFileObject(rpd.m_PageStream)
                    Case FileFormat.PNG
                        gdiPage = New CBitmapObject(rpd.m_PageStream)
                End Select
                rpd.m_PageStream.Dispose()
                If Not IsNothing(gdiPage) Then
                    Dim objImage As Object = gdiPage.GetImage
                    If Not IsNothing(objImage) Then
                        g.DrawImage(objImage, rpd.m_outRect)
                        bAnyRenderingDone = True
                    End If
                End If
            End If
        Catch ex As Exception
            m_Data.ErrorMsgToLog("PrintPage() error: 'g.DrawImage(gdiPage.GetImage(), theRect)' failed. Exception message: " & ex.Message)
        End Try

        ' Dispose the cached GDI+ object, as we don't need it anymore
        ' This code explicitly disposes the GDI+ object. You can avoid 
        ' this call without any memory leaks. GDI+ will dispose gdiPage 
        ' when it is clear that we don't need it anymore
        Try
            If Not IsNothing(gdiPage) Then
                gdiPage.Dispose()
                gdiPage = Nothing
            End If
        Catch ex As Exception
            m_Data.ErrorMsgToLog("PrintPage() error: 'gdiPage.Dispose()' failed. Exception message: " & ex.Message)
        End Try

        ' The clip is cleared before the page number and cut marks are drawn, so they can fall
        ' outside the output rectangle.
        g.ResetClip()

        If bAnyRenderingDone = True Then
            'add pagenumber here
            Try
                If m_Data.m_cmdSet.m_PageNumber.m_nFontSize > 0 Then
                    CGDIPrint.AddPageNumber(g, rpd.m_nPageNum, m_Data.m_hlpVars.m_nPagesQty, m_Data.m_cmdSet.m_sSrcDocFile, m_Data.m_cmdSet.m_PageNumber, rpd.m_pageRect)
                End If
                If Me.m_Data.m_cmdSet.m_bDisplayPrintArea Then
                    g.DrawRectangle(Pens.Red, rpd.m_outRect.X, rpd.m_outRect.Y, rpd.m_outRect.Width, rpd.m_outRect.Height)
                End If
                If Me.m_Data.m_cmdSet.m_bPrintCutMarks Then
                    CGDIPrint.DrawCutMarks(g, Pens.Black, rpd.m_outRect)
                End If
                ' Counts copies rather than sheets, so 3 drawn pages with 2 copies add 6.
                m_nProcessedPagesCounter += m_Data.m_cmdSet.m_nCopiesToPrint
            Catch ex As Exception
                m_Data.ErrorMsgToLog("PrintPage() error: 'AddPageNumber()' or 'g.DrawRectangle()' failed. Exception message: " & ex.Message)
            End Try
        End If

        ' restore the original graphics state
        If Not IsNothing(gs) Then
            ' Restores the saved transform before the next page event.
            g.Transform = gs
            gs.Dispose()
            gs = Nothing
        End If

        ' Check for the next page
        If m_listOfPages.m_nActualItemPos < m_listOfPages.GetItemsCount - 1 Then
            m_listOfPages.m_nActualItemPos += 1
            ' If more lines exist, print another page.
            ev.HasMorePages = True
        Else
            ev.HasMorePages = False
        End If

    End Sub

    ''' <summary>
    ''' Carries one rendered page from RenderPage2Stream to PrintPage: the image stream, its format,
    ''' the optional rotation matrix, and the output and page rectangles.
    ''' </summary>
    Public Class CRenderedPageDataStream

        Public m_PageStream As System.IO.Stream = Nothing
        Public m_Transform As Drawing2D.Matrix = Nothing
        Public m_outRect As RectangleF
        Public m_nPageNum As Integer = 0
        Public m_bRendered = False
        Public m_nFileFmt As FileFormat = FileFormat.UNKNOWN
        Public m_pageRect As RectangleF

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The stream reference is shared, but the matrix is cloned, so disposing one object's
        ''' transform leaves the other's intact.
        ''' </summary>
        Public Sub New(ByRef rpd As CRenderedPageDataStream)
            m_PageStream = rpd.m_PageStream
            m_outRect = rpd.m_outRect
            m_nPageNum = rpd.m_nPageNum
            m_bRendered = rpd.m_bRendered
            m_nFileFmt = rpd.m_nFileFmt
            m_pageRect = rpd.m_pageRect
            If Not IsNothing(rpd.m_Transform) Then
                m_Transform = rpd.m_Transform.Clone
            End If
        End Sub

    End Class

End Class
