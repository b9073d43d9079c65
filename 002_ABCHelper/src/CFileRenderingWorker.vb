' Renders one page of an ABCpdf Doc held by a CABCListItem to an image file. SetData must run
' first. It stores the settings and applies them to the document's rendering options. It rotates,
' scales and watermarks the page, can flatten transparency, adds a fresh CRenderedPageData to the
' shared list and builds a RenderOperation over the document. DoRenderPage then names the output
' file and saves through DOCPage2File. It fills in that list entry and disposes the render
' operation. ScaleBitmap and SaveBitmap resize and write GDI+ bitmaps from the same command
' settings.
Imports WebSupergoo.ABCpdf10
Imports WebSupergoo.ABCpdf10.Objects
Imports WebSupergoo.ABCpdf10.Operations

Imports System
Imports System.Drawing
Imports System.Drawing.Printing

Public Class CFileRenderingWorker
	Inherits CRenderingWorker

    ''' <summary>
    ''' Path of the source document, copied from the list item in SetData and used by DoRenderPage
    ''' to build the output name.
    ''' </summary>
    Private m_sLoadedFilePath As String = Nothing
    ''' <summary>
    ''' Built at the end of SetData and disposed and cleared by DoRenderPage, so every DoRenderPage
    ''' needs its own preceding SetData.
    ''' </summary>
    Private m_RenderOperation As RenderOperation = Nothing
	''' <summary>
	''' The entry SetData adds to the shared list; DoRenderPage fills it in place, so the list sees
	''' the result without a second Add.
	''' </summary>
	Private m_renderedPageData As CRenderedPageData = Nothing

    Sub New()
		MyBase.New()
	End Sub

	''' <summary>
	''' Order matters here: the page number is set before any rendering option or page edit so they
	''' act on nPage, and the RenderOperation is built last so it sees the rotated, scaled,
	''' watermarked and flattened page.
	''' </summary>
	Public Overrides Sub SetData(ByRef abcItem As CABCListItem, ByVal nPage As Integer, ByRef data As CABCHelperData, ByRef rps As CRenderingPageSettings, ByRef listOfRenderedPages As CListOfRenderedPages)
        m_sLoadedFilePath = abcItem.m_sLoadedFilePath
        m_nPageNum = nPage
		m_Data = New CABCHelperData(data)
		m_RPS = rps
		m_listOfRenderedPages = listOfRenderedPages
		'Rendering
		abcItem.m_abcDoc.PageNumber = m_nPageNum
		abcItem.m_abcDoc.Rendering.SaveAppend = False
		abcItem.m_abcDoc.Rendering.DotsPerInchX = m_Data.m_cmdSet.m_nHRes
		abcItem.m_abcDoc.Rendering.DotsPerInchY = m_Data.m_cmdSet.m_nVRes
		' A colour space of -1 in the command set forces a fixed value; any other value leaves the
		' document's current rendering colour space untouched here.
		If m_Data.m_cmdSet.m_nCS = -1 Then
			abcItem.m_abcDoc.Rendering.ColorSpace = CType(0, XRendering.ColorSpaceType)
		End If
		abcItem.m_abcDoc.Rendering.SaveAlpha = m_Data.m_cmdSet.m_bKeepAlphaChannel
		abcItem.m_abcDoc.Rendering.BitsPerChannel = m_Data.m_cmdSet.m_nBPC
		abcItem.m_abcDoc.Rendering.SaveCompression = m_Data.m_cmdSet.m_nCompression

        ' The drawing rect is reset to the whole media box before rotating and scaling, so those
        ' steps start from the full page rather than from a rect left by earlier work on the
        ' document.
        abcItem.m_abcDoc.Rect.String = abcItem.m_abcDoc.MediaBox.String
		CUtilites.RotatePage(abcItem.m_abcDoc, m_Data)
		CUtilites.ScalePage(abcItem.m_abcDoc, m_Data)
		'Watermarking
		CUtilites.WatermarkOnPage(abcItem.m_abcDoc, m_Data)
		If m_Data.m_cmdSet.m_bVectorizeText Then
			abcItem.m_abcDoc.SetInfo(0, "RenderTextAsText", "0")
		Else
			abcItem.m_abcDoc.SetInfo(0, "RenderTextAsText", "1")
		End If
		If m_Data.m_cmdSet.m_bFlattenPage Then
            ' Flattening works on the current page object looked up by its ID, at the rendering
            ' resolution set above; the colour space follows the same -1 rule as the rendering
            ' settings, otherwise the command set's value is used.
            Dim oPage As Page = abcItem.m_abcDoc.ObjectSoup(abcItem.m_abcDoc.Page)
            Dim flatterer As New FlattenTransparencyOperation
			flatterer.DotsPerInch = abcItem.m_abcDoc.Rendering.DotsPerInch
			If m_Data.m_cmdSet.m_nCS = -1 Then
				flatterer.ColorSpace = CType(0, XRendering.ColorSpaceType)
			Else
				flatterer.ColorSpace = m_Data.m_cmdSet.m_nCS
			End If
			flatterer.Flatten(oPage)
		End If

		' The entry is in the list before rendering starts, so a page whose save fails still
		' appears there, just without its path and rendered flag.
		m_renderedPageData = New CRenderedPageData
		m_listOfRenderedPages.Add(m_renderedPageData)

        m_RenderOperation = New RenderOperation(abcItem.m_abcDoc)

	End Sub	' SetData

    Public Overrides Sub DoRenderPage()
        ' The last argument is the negation of the overwrite flag, so it is True when existing
        ' files must be kept.
        Dim sOutFile As String = CUtilites.GenerateOutFileName("%ODIRNAME%\%DFNAME% p%PAGENO%%DFEXT%", m_sLoadedFilePath, m_nPageNum, m_Data, Not m_Data.m_cmdSet.m_bOwervriteExistingFile)
        Try
            m_renderedPageData.m_sPagePath = DOCPage2File(sOutFile)
            ' DOCPage2File gives Nothing for a failed EMF save or an output format it does not
            ' handle; the entry then keeps no page number or rendered flag from this call.
            If IsNothing(m_renderedPageData.m_sPagePath) Then
                m_Data.ErrorMsgToLog("DoRenderPage() failed!")
            Else
                m_renderedPageData.m_nPageNum = m_nPageNum
                m_renderedPageData.m_bRendered = True
            End If
        Finally
            ' The render operation is released on success, on logged failure and when saving
            ' throws, so the next render needs a fresh SetData.
            m_RenderOperation.Dispose()
            m_RenderOperation = Nothing
        End Try
    End Sub	' DoRenderPage

	''' <summary>
	''' Target size comes from the command set as pixels or as percents of the source; any other
	''' measure leaves both at 0 and returns the source unchanged. A zero side is derived from the
	''' other by the source aspect ratio: 400x200 with width 100 and height 0 gives 100x50. With
	''' both sides set and proportions kept, both use the smaller ratio: 400x200 to 100x100 gives
	''' 0.25, so 100x50. When a new bitmap is made, the source is disposed and the ByRef argument
	''' set to Nothing.
	''' </summary>
	Public Function ScaleBitmap(ByRef srcBmp As Bitmap) As Bitmap
		If IsNothing(srcBmp) Then
			Return Nothing
		End If
		Dim newBmp As Bitmap = Nothing
		Dim nWidth As Integer = 0
		Dim nHeight As Integer = 0
		Select Case m_Data.m_cmdSet.m_nNewSizeMeasure
			Case SizeMeasure.Pixels
				nWidth = Math.Round(m_Data.m_cmdSet.m_fNewWidth)
				nHeight = Math.Round(m_Data.m_cmdSet.m_fNewHeight)
			Case SizeMeasure.Percents
				nWidth = Math.Round(m_Data.m_cmdSet.m_fNewWidth * srcBmp.Width / 100.0F)
				nHeight = Math.Round(m_Data.m_cmdSet.m_fNewHeight * srcBmp.Height / 100.0F)
		End Select
		If nWidth = 0 And nHeight = 0 Then
			newBmp = srcBmp
		Else
			If nWidth = 0 Or nHeight = 0 Then
				If nWidth = 0 Then
					nWidth = Math.Round(nHeight * srcBmp.Width / srcBmp.Height)
				End If
				If nHeight = 0 Then
					nHeight = Math.Round(nWidth * srcBmp.Height / srcBmp.Width)
				End If
			Else
				If m_Data.m_cmdSet.m_bKeepProportins Then
                    Dim scaleF = CMath.Minimum((nWidth / srcBmp.Width), (nHeight / srcBmp.Height))
					nHeight = scaleF * srcBmp.Height
					nWidth = scaleF * srcBmp.Width
				End If
			End If
			newBmp = srcBmp.GetThumbnailImage(nWidth, nHeight, Nothing, IntPtr.Zero)
			srcBmp.Dispose()
			srcBmp = Nothing
		End If
		Return newBmp
	End Function

	''' <summary>
	''' Linear search of the installed GDI+ codecs for the one whose FormatID equals the format's
	''' Guid; Nothing when none matches.
	''' </summary>
	Private Function GetEncoder(format As Imaging.ImageFormat) As Imaging.ImageCodecInfo
		Dim codecs As Imaging.ImageCodecInfo() = Imaging.ImageCodecInfo.GetImageDecoders()
		Dim codec As System.Drawing.Imaging.ImageCodecInfo
		For Each codec In codecs
			If codec.FormatID = format.Guid Then
				Return codec
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' The format is taken from m_Data.m_cmdSet.m_nOutputFMT. JPEG uses the configured quality, PNG
	''' uses defaults, and TIFF maps the command set's compression to a GDI+ value, with any
	''' unmatched value giving LZW. Any other format writes nothing and returns False.
	''' </summary>
	Public Function SaveBitmap(ByRef bmp As Bitmap, ByRef sFilePath As String, nOutputFMT As FileFormat) As Boolean
		Select Case m_Data.m_cmdSet.m_nOutputFMT
			Case FileFormat.JPEG
				Dim jpgEncoder As Imaging.ImageCodecInfo = GetEncoder(System.Drawing.Imaging.ImageFormat.Jpeg)
				Dim myEncoderParameters As New Imaging.EncoderParameters(1)
				myEncoderParameters.Param(0) = New Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, CLng(m_Data.m_cmdSet.m_nJPGQuality))
				bmp.Save(sFilePath, jpgEncoder, myEncoderParameters)
				Return True
			Case FileFormat.PNG
				bmp.Save(sFilePath, System.Drawing.Imaging.ImageFormat.Png)
				Return True
			Case FileFormat.TIFF
				Dim tifEncoder As Imaging.ImageCodecInfo = GetEncoder(System.Drawing.Imaging.ImageFormat.Tiff)
				Dim encParams As New Imaging.EncoderParameters(1)
				Select Case m_Data.m_cmdSet.m_nCompression
					Case CType(4, XRendering.Compression)
						encParams.Param(0) = New Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(Imaging.EncoderValue.CompressionCCITT4))
					Case CType(3, XRendering.Compression)
						encParams.Param(0) = New Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(Imaging.EncoderValue.CompressionCCITT3))
					Case CType(0, XRendering.Compression)
						encParams.Param(0) = New Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(Imaging.EncoderValue.CompressionNone))
					Case CType(32773, XRendering.Compression)
						encParams.Param(0) = New Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(Imaging.EncoderValue.CompressionRle))
					Case Else
						encParams.Param(0) = New Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(Imaging.EncoderValue.CompressionLZW))
				End Select
				bmp.Save(sFilePath, tifEncoder, encParams)
				Return True
			Case Else
				Return False
		End Select
	End Function	' SaveBitmap

	''' <summary>
	''' When overwriting is off, the name is first made unique without creating a file, so the
	''' result may carry a " (n)" suffix; the target folder is then created. TIFF, JPEG and PNG save
	''' errors propagate to the caller, EMF save errors are logged and give Nothing, and any other
	''' format also gives Nothing.
	''' </summary>
	Public Function DOCPage2File(ByVal sOutFile As String) As String
		If Not m_Data.m_cmdSet.m_bOwervriteExistingFile Then
            sOutFile = CFileTools2.CreateUnicueFileName(sOutFile, False)
        End If
        Dim sDir As String = CFileTools2.GetFileDirectory(sOutFile)
        CFileTools2.CreateFolder(sDir)
        Select Case m_Data.m_cmdSet.m_nOutputFMT
            Case FileFormat.TIFF, FileFormat.JPEG, FileFormat.PNG
                Me.m_RenderOperation.Save(sOutFile)
                Return sOutFile
            Case FileFormat.EMF
                Try
                    Me.m_RenderOperation.Save(sOutFile)
                    Return sOutFile
                Catch ex As Exception
                    m_Data.ErrorMsgToLog("DOCPage2GDIFile() error: m_RenderOperation.Save() failed on '" & sOutFile & "'. Exception message: " & ex.Message)
                End Try
        End Select

        Return Nothing
    End Function	' DOCPage2File

End Class	' CFileRenderingWorker
