' Renders one PDF page, using ABCpdf, into an EMF or PNG file for CGDIPrint. SetData runs first:
' it selects the page, captures its crop box and rotation, configures resolution, colour space and
' optional transparency flattening, and appends an empty CRenderedPageData to the shared list.
' DoRenderPage then computes where the page lands on the paper, builds any rotation matrix, and
' saves the file. It fills the list entry only when the save succeeds.
Imports System.Drawing
Imports WebSupergoo.ABCpdf10
Imports WebSupergoo.ABCpdf10.Objects
Imports WebSupergoo.ABCpdf10.Operations
Imports WebSupergoo.ABCpdf10.XRendering
Imports System.Drawing.Printing

Public Class CGDIRenderingWorker
    Inherits CRenderingWorker
    '
    Private m_sLoadedFilePath As String = Nothing
    ''' <summary>
    ''' A copy of the page's crop box, taken in SetData and used later by DoRenderPage for the page
    ''' size.
    ''' </summary>
    Private m_CropBox As WebSupergoo.ABCpdf10.XRect = Nothing
    Private m_ABCRotationInfo As Integer = 0
    ''' <summary>
    ''' Created at the end of SetData and disposed at the end of DoRenderPage, so each SetData
    ''' supports a single render.
    ''' </summary>
    Private m_RenderOperation As WebSupergoo.ABCpdf10.Operations.RenderOperation = Nothing
    Private m_renderedPageData As CRenderedPageData = Nothing
    '
    Public Sub New()

    End Sub
    '
    Public Overrides Sub SetData(ByRef abcItem As CABCListItem, ByVal nPage As Integer, ByRef data As CABCHelperData, ByRef rps As CRenderingPageSettings, ByRef listOfRenderedPages As CListOfRenderedPages)
        ' Selecting the page number on the shared document must happen before the crop box,
        ' rotation and flattening below read that page.
        m_sLoadedFilePath = abcItem.m_sLoadedFilePath
        m_nPageNum = nPage
        m_Data = New CABCHelperData(data)
        m_RPS = rps
        m_listOfRenderedPages = listOfRenderedPages
        abcItem.m_abcDoc.PageNumber = m_nPageNum
        ' Building a new XRect from the string gives a value separate from the document's CropBox
        ' object.
        m_CropBox = New WebSupergoo.ABCpdf10.XRect(abcItem.m_abcDoc.CropBox.ToString())
        m_ABCRotationInfo = CUtilites.GetPageRotation(abcItem.m_abcDoc)
        ' Example: a 600×600 printer with m_nPrintAsImage 150 renders at 150 dpi; with
        ' m_nPrintAsImage 0 or 1 it renders at 600; a reported resolution below 72 falls back to
        ' 300.
        Dim dpi As Integer = CMath.Maximum(rps.nResolutionX, rps.nResolutionY)
        If dpi < 72 Then dpi = 300
        If m_Data.m_cmdSet.m_nPrintAsImage > 1 Then
            dpi = CMath.Minimum(m_Data.m_cmdSet.m_nPrintAsImage, dpi)
        End If
        abcItem.m_abcDoc.Rendering.DotsPerInch = dpi
        abcItem.m_abcDoc.Rendering.AutoRotate = False
        abcItem.m_abcDoc.SetInfo(0, "EmfDeviceName", m_Data.m_cmdSet.m_sPrinterName)
        ' -1 in m_nCS selects ColorSpaceType.None; any other value is passed to ABCpdf as the
        ' colour space.
        If -1 = m_Data.m_cmdSet.m_nCS Then
            abcItem.m_abcDoc.Rendering.ColorSpace = WebSupergoo.ABCpdf10.XRendering.ColorSpaceType.None
        Else
            abcItem.m_abcDoc.Rendering.ColorSpace = m_Data.m_cmdSet.m_nCS
        End If
        abcItem.m_abcDoc.Rendering.BitsPerChannel = m_Data.m_cmdSet.m_nBPC
        ' Setting Rect and CropBox to the crop box makes the render cover exactly the crop area.
        abcItem.m_abcDoc.Rect.SetRect(m_CropBox)
        abcItem.m_abcDoc.CropBox.SetRect(m_CropBox)
        ' Flattening uses the same dpi and colour-space rule as the rendering above.
        If m_Data.m_cmdSet.m_bFlattenPage Then
            Dim curPage As WebSupergoo.ABCpdf10.Objects.Page = CType(abcItem.m_abcDoc.ObjectSoup(abcItem.m_abcDoc.Page), WebSupergoo.ABCpdf10.Objects.Page)
            Dim ft As New WebSupergoo.ABCpdf10.Operations.FlattenTransparencyOperation
            ft.DotsPerInch = abcItem.m_abcDoc.Rendering.DotsPerInch
            If -1 = m_Data.m_cmdSet.m_nCS Then
                ft.ColorSpace = WebSupergoo.ABCpdf10.XRendering.ColorSpaceType.None
            Else
                ft.ColorSpace = m_Data.m_cmdSet.m_nCS
            End If
            ft.Flatten(curPage)
        End If
        ' The entry is added before rendering, so the list keeps an entry for every page set up
        ' here even if rendering later fails; in that case m_bRendered is left unset.
        m_renderedPageData = New CRenderedPageData()
        m_listOfRenderedPages.Add(m_renderedPageData)
        ' The RenderOperation is created only after every rendering setting above has been applied
        ' to the document.
        m_RenderOperation = New RenderOperation(abcItem.m_abcDoc)
    End Sub
    '
    Public Function DOCPage2GDIFile(ByVal fmt As FileFormat) As String
        ' The file name is built from the loaded file's name and the page number, with the
        ' extension for fmt; on a save failure the error is logged and Nothing is returned.
        Dim sGDIFilePath As String = CUtilites.GenerateOutFileName("%HDIRNAME%\%SFNAME%-p%PAGENO%" + CFileTools2.GetFileTypeExt(fmt), m_sLoadedFilePath, m_nPageNum, m_Data, True)
        Try
            m_RenderOperation.Save(sGDIFilePath)
            Return (sGDIFilePath)
        Catch ex As Exception
            m_Data.ErrorMsgToLog("DOCPage2GDIFile() error: m_ABCDoc.Rendering.Save() failed on '" & CFileTools2.GetFileNameExt(m_sLoadedFilePath) & "' for page " & m_nPageNum.ToString() & ". Exception message: " & ex.Message)
            Return (Nothing)
        End Try
    End Function
    '
    Public Overrides Sub DoRenderPage()
        '
        Dim dWidth As Double = CUtilites.ABC2Point(m_CropBox.Width)
        Dim dHeight As Double = CUtilites.ABC2Point(m_CropBox.Height)
        ' Gives the rotation angle, the rectangle the page image is drawn into (docRect) and the
        ' page area (pageRect), in points, from the crop box, the printer margins and printable
        ' size, and the scaling options.
        Dim pageMetr As CPageMetrix = CUtilites.GetPrnPageMetrix(dWidth, dHeight, m_RPS.dHardMarginXLeft, m_RPS.dHardMarginYTop, m_RPS.dHardMarginXRight, m_RPS.dHardMarginYBottom, m_RPS.dWidth, m_RPS.dHeight, m_Data.m_cmdSet.m_bAutoRotate, m_Data.m_cmdSet.m_nScaleMode, m_Data.m_cmdSet.m_bCenter, PagePreprocessingMode.GDI, m_ABCRotationInfo)
        '
        Dim dRotAngle As Double = pageMetr.m_RotAngle
        Dim docRect As RectangleF = pageMetr.m_docRect
        Dim pageRect As RectangleF = pageMetr.m_pageRect
        ' The user offsets are in millimetres and are converted to points before they shift
        ' docRect.
        docRect.X += CUtilites.MM2Point(m_Data.m_cmdSet.m_nHorOffset)
        docRect.Y += CUtilites.MM2Point(m_Data.m_cmdSet.m_nVerOffset)
        Dim offset As New PointF(docRect.X, docRect.Y)
        dWidth = docRect.Width
        dHeight = docRect.Height
        '
        If dRotAngle <> 0 Then
            Select Case dRotAngle
                Case 90
                    ' The matrices turn the image within docRect. For example, at 180° with X 10
                    ' and width 100 the mapping x → 210 - x sends 10 to 110 and 110 to 10. Other
                    ' angles leave no transform.
                    m_renderedPageData.m_Transform = New System.Drawing.Drawing2D.Matrix(0, 1, -1, 0, 2 * offset.Y + dHeight, 0)
                Case -90
                    m_renderedPageData.m_Transform = New System.Drawing.Drawing2D.Matrix(0, -1, 1, 0, 0, 2 * offset.X + dWidth)
                Case 180, -180
                    m_renderedPageData.m_Transform = New System.Drawing.Drawing2D.Matrix(-1, 0, 0, -1, 2 * offset.X + dWidth, 2 * offset.Y + dHeight)
            End Select
        End If
        '
        If m_Data.m_cmdSet.m_nPrintAsImage >= 1 Then
            ' Any m_nPrintAsImage of 1 or more selects PNG; 0 or less selects EMF.
            m_renderedPageData.m_nFileFmt = FileFormat.PNG
        Else
            m_renderedPageData.m_nFileFmt = FileFormat.EMF
        End If
        '
        m_renderedPageData.m_sPagePath = DOCPage2GDIFile(m_renderedPageData.m_nFileFmt)
        ' On failure only the log entry is written; PrintPage then finds no m_sPagePath and draws
        ' nothing for this entry.
        If IsNothing(m_renderedPageData.m_sPagePath) Then
            m_Data.ErrorMsgToLog("DoRenderPage() failed!")
        Else
            m_renderedPageData.m_pageRect = pageRect
            m_renderedPageData.m_outRect = docRect
            m_renderedPageData.m_nPageNum = m_nPageNum
            m_renderedPageData.m_bRendered = True
        End If
        '
        m_RenderOperation.Dispose()
        ' The operation is released whether or not the save succeeded.
        m_RenderOperation = Nothing
    End Sub
End Class
