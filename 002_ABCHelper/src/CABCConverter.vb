Imports System.IO

Imports WebSupergoo.ABCpdf10
Imports WebSupergoo.ABCpdf10.Operations
Imports WebSupergoo.ABCpdf10.Objects
Imports WebSupergoo.ABCpdf10.Names

''' <summary>
''' Does converting files by abcDoc
''' </summary>
Public Class CABCConverter
    Public m_Data As CABCHelperData = Nothing

    Public Sub New(ByRef data As CABCHelperData)
        m_Data = data
    End Sub

    ''' <summary>
    ''' Conversion separated by multipage setting. Return 0 on failure or unsupported format
    ''' </summary>
    ''' <returns>Result of the chosen conversion.</returns>
    Public Function DoWork(ByRef abcItem As CABCListItem, ByRef listOfPages As CListOfPages) As Integer

        ' The report list is created here on first use because SaveABC, ConvertNoThreading and
        ' ConvertMultithread all add to it without checking for Nothing.
        If IsNothing(m_Data.m_hlpVars.m_saOutFilesList) Then m_Data.m_hlpVars.m_saOutFilesList = New List(Of String)
        ' EMF, JPEG and PNG are always rendered in parallel, TIFF only when split into single
        ' pages, and PDF, PDF/A and XPS always in a single thread. Any other format returns 0
        ' without writing anything.
        Select Case m_Data.m_cmdSet.m_nOutputFMT
            Case FileFormat.EMF, FileFormat.JPEG, FileFormat.PNG
                Return ConvertMultithread(abcItem, listOfPages)
            Case FileFormat.TIFF
                If Multipage.split = m_Data.m_cmdSet.m_nMultipage Then
                    Return ConvertMultithread(abcItem, listOfPages)
                Else
                    Return ConvertNoThreading(abcItem, listOfPages)
                End If
            Case FileFormat.Pdf, FileFormat.PdfA1b, FileFormat.PdfA1a, FileFormat.XPS
                Return ConvertNoThreading(abcItem, listOfPages)
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Saves whole file, uses parameters to save. Makes folder if not exists.
    ''' </summary>
    ''' <param name="sOutFile">It overrides if exists. Overwiting file option solved in GenerateOutFileName().</param>
    ''' <returns>Number of saved pages.</returns>
    Public Function SaveABC(ByRef pdf As Doc, sOutFile As String, bSaveToReport As Boolean) As Integer
        SaveABC = 0
        Dim bSucces As Boolean = False
        Dim ppg As Integer

        ' makes folder if not exists 
        Dim dir As String = CFileTools2.GetFileDirectory(sOutFile)
        CFileTools2.CreateFolder(dir)

        ' Save file '
        Select Case m_Data.m_cmdSet.m_nOutputFMT
            Case FileFormat.Pdf, FileFormat.PdfA1b, FileFormat.PdfA1a
                ' rotate pages if is set '
                For ppg = 1 To pdf.PageCount
                    pdf.PageNumber = ppg
                    ' The rect is reset to the media box on every page before the page helpers
                    ' run, since page sizes can differ within one document.
                    pdf.Rect.String = pdf.MediaBox.String
                    ABCHelper.CUtilites.RotatePage(pdf, m_Data)
                    ABCHelper.CUtilites.WatermarkOnPage(pdf, m_Data)
                Next

                ' secure output file'
                If m_Data.m_cmdSet.m_sOutPassword.Length > 0 Then
                    pdf.Encryption.Type = 4
                    pdf.Encryption.SetCryptMethods(CType(3, CryptMethodType))
                    pdf.Encryption.OwnerPassword = m_Data.m_cmdSet.m_sOutPassword
                    pdf.Encryption.Password = m_Data.m_cmdSet.m_sOutPassword
                    pdf.Save(sOutFile)
                    bSucces = True

                Else
                    Using op As New PdfConformityOperation
                        ' Convert and compact it '
                        op.Conformance = m_Data.m_cmdSet.m_nOutputFMT

                        '-------- Convert color -> Grayscale, RGB, CMYK ---------------------------------'
                        '' recolor pages '
                        If m_Data.m_cmdSet.m_nCS <> -1 Then
                            Dim csType As Objects.ColorSpaceType = 0
                            Select Case m_Data.m_cmdSet.m_nCS
                                Case CType(1, XRendering.ColorSpaceType)
                                    csType = CType(1, Objects.ColorSpaceType)
                                Case CType(2, XRendering.ColorSpaceType)
                                    csType = CType(4, Objects.ColorSpaceType)
                                Case Else
                                    csType = CType(3, Objects.ColorSpaceType)
                            End Select
                            ' Recoloring runs before compaction, so compaction works on the
                            ' recolored images.
                            For ppg = 1 To pdf.PageCount
                                pdf.PageNumber = ppg
                                MyOp.Recolor(pdf, pdf.ObjectSoup(pdf.Page), csType)
                            Next
                        End If

                        '-------- Compact, auto choose compresion for the pages. --------------------' 
                        If m_Data.m_cmdSet.m_bCompactingFiles Then
                            Using op2 As New ReduceSizeOperation(pdf)
                                op2.Compact(True)
                            End Using
                        End If

                        op.Save(pdf, sOutFile)
                        ' Success depends only on the conformance operation reporting no errors.
                        ' Each error is logged on its own line, and a failed file is not added to
                        ' the report.
                        bSucces = op.Errors.Count = 0
                        If Not bSucces Then
                            m_Data.ErrorMsgToLog("SaveABC(...) Errors: ")
                            For i As Integer = 0 To op.Errors.Count - 1
                                m_Data.SpannedMsgToLog(op.Errors(i))
                            Next
                        End If
                    End Using
                End If

                If bSucces And bSaveToReport Then m_Data.m_hlpVars.m_saOutFilesList.Add(sOutFile)

            Case FileFormat.XPS
                ' rotate pages if is set '
                For ppg = 1 To pdf.PageCount
                    pdf.PageNumber = ppg
                    pdf.Rect.String = pdf.MediaBox.String
                    ABCHelper.CUtilites.RotatePage(pdf, m_Data)
                    ABCHelper.CUtilites.WatermarkOnPage(pdf, m_Data)
                Next
                pdf.Save(sOutFile)
                If bSaveToReport Then m_Data.m_hlpVars.m_saOutFilesList.Add(sOutFile)
                bSucces = True

            Case FileFormat.TIFF
                With pdf.Rendering
                    For ppg = 1 To pdf.PageCount
                        pdf.PageNumber = ppg

                        ' The first page starts the file and later pages are appended to it, which
                        ' gives one multi-page TIFF.
                        .SaveAppend = ppg > 1

                        '***** parameters regarding the selected output format *********
                        .DotsPerInchX = m_Data.m_cmdSet.m_nHRes
                        .DotsPerInchY = m_Data.m_cmdSet.m_nVRes

                        ' Rendering settings are applied again for every page before that page is
                        ' saved.
                        If m_Data.m_cmdSet.m_nCS = -1 Then
                            .ColorSpace = CType(0, XRendering.ColorSpaceType)
                        Else
                            .ColorSpace = m_Data.m_cmdSet.m_nCS
                        End If

                        .SaveAlpha = m_Data.m_cmdSet.m_bKeepAlphaChannel

                        .BitsPerChannel = m_Data.m_cmdSet.m_nBPC
                        .SaveCompression = m_Data.m_cmdSet.m_nCompression

                        ' wanted page layout '
                        pdf.Rect.String = pdf.MediaBox.String

                        '--- rotate page if is set ---'
                        ABCHelper.CUtilites.RotatePage(pdf, m_Data)

                        '--- resize, scale page if is set ---'
                        ABCHelper.CUtilites.ScalePage(pdf, m_Data)

                        ABCHelper.CUtilites.WatermarkOnPage(pdf, m_Data)

                        .Save(sOutFile)     ' TIFF
                        bSucces = True

                        ' The TIFF is one file, so it is reported once, on its first page.
                        If 1 = ppg And bSaveToReport Then m_Data.m_hlpVars.m_saOutFilesList.Add(sOutFile)

                    Next
                End With
        End Select

        ' An empty document returns 0. For TIFF nothing is written; for PDF and XPS a file may
        ' still be saved.
        If bSucces Then Return pdf.PageCount Else Return 0
    End Function

    ''' <summary>
    ''' Convert and save items for not multihtreading sessions. 
    ''' </summary>
    ''' <returns>Number of saved pages.</returns>
    Public Function ConvertNoThreading(ByRef abcItem As CABCListItem, ByRef listOfPages As CListOfPages) As Integer
        Dim nResult As Integer = 0

        Select Case m_Data.m_cmdSet.m_nMultipage

            Case Multipage.split
                ' make each page to new PDF file'
                Dim nRootPagesObj As Integer = abcItem.m_abcDoc.GetInfoInt(abcItem.m_abcDoc.Root, "Pages")
                ' The rotation is read once from the root Pages node because pages can inherit it
                ' from there.
                Dim nRootRotate As Integer = abcItem.m_abcDoc.GetInfoInt(nRootPagesObj, "/Rotate")

                For i As Integer = 0 To listOfPages.GetItemsCount - 1
                    abcItem.m_abcDoc.PageNumber = listOfPages.GetItem(i)
                    Dim abcDocSplited As Doc = New Doc
                    abcDocSplited.Rect.String = abcItem.m_abcDoc.MediaBox.String
                    abcDocSplited.MediaBox.String = abcItem.m_abcDoc.MediaBox.String
                    abcDocSplited.AddPage()
                    abcDocSplited.AddImageDoc(abcItem.m_abcDoc, abcItem.m_abcDoc.PageNumber, abcDocSplited.Rect)


                    ' restore root page rotation, if was for newly added page set
                    Dim nActPageRotation As Integer = abcItem.m_abcDoc.GetInfoInt(abcItem.m_abcDoc.Page, "/Rotate")
                    ' The inherited rotation is set first so that the page's own /Rotate, written
                    ' after it, takes precedence.
                    If nRootRotate <> 0 Then abcDocSplited.SetInfo(abcDocSplited.Page, "/Rotate", nRootRotate)

                    ' restore page rotation, if was for newly added page set
                    If nActPageRotation <> 0 Then abcDocSplited.SetInfo(abcDocSplited.Page, "/Rotate", nActPageRotation)


                    ' Save as single page '
                    Dim sOutFile As String = ABCHelper.CUtilites.GenerateOutFileName("%ODIRNAME%\p%PAGENO%%DFEXT%", abcItem.m_sSrcFilePath, abcItem.m_abcDoc.PageNumber, m_Data, Not m_Data.m_cmdSet.m_bOwervriteExistingFile)
                    ' Each split file holds one page, so this adds 1 for every page saved.
                    nResult += SaveABC(abcDocSplited, sOutFile, True)

                    abcDocSplited.Clear()
                Next

            Case Multipage.asis
                ' make out file with the same name if doc is multipage'
                Dim sOutFile As String = ABCHelper.CUtilites.GenerateOutFileName("%ODIRNAME%\%DFNAME%%DFEXT%", abcItem.m_sSrcFilePath, 0, m_Data, Not m_Data.m_cmdSet.m_bOwervriteExistingFile)
                CABCFilesProcessor.RemapPagesByList(abcItem.m_abcDoc, listOfPages)
                nResult += SaveABC(abcItem.m_abcDoc, sOutFile, True)

            Case Multipage.append
                ' make out file with the same name if doc is multipage'
                Dim sOutFile As String = ABCHelper.CUtilites.GenerateOutFileName("%ODIRNAME%\%DFNAME%%DFEXT%", abcItem.m_sSrcFilePath, 0, m_Data, False)      ' sets without subfolder structure
                ' Overwriting removes an earlier output only before the first source of this run
                ' is appended, that is while the report list is still empty.
                If m_Data.m_cmdSet.m_bOwervriteExistingFile And (m_Data.m_hlpVars.m_saOutFilesList.Count = 0) Then
                    Dim bOk As Boolean = CFileTools2.RemoveFile(sOutFile)
                    If Not bOk Then
                        ' If an existing output cannot be removed while overwriting is on, nothing
                        ' is written.
                        Return 0    ' potential error
                    End If
                End If

                Dim abcFileReader As CABCFileReader = New CABCFileReader(m_Data)
                Dim abcDocOut As Doc = abcFileReader.ReadFile(sOutFile)
                ' A missing or unreadable output file starts a new document.
                If IsNothing(abcDocOut) Then
                    abcDocOut = New Doc
                End If
                CABCFilesProcessor.RemapPagesByList(abcItem.m_abcDoc, listOfPages)
                abcDocOut.Append(abcItem.m_abcDoc)

                ' The result is saved to a temporary file in the helper folder and then moved over
                ' the output, so a failed save leaves the existing output untouched.
                Dim sOutTmpFile As String = CFileTools2.CreateUnicueFileName(CFileTools2.CombinePath(m_Data.m_hlpVars.m_sHelperFolder, CFileTools2.GetFileNameExt(sOutFile)), True)
                nResult += SaveABC(abcDocOut, sOutTmpFile, False)
                abcDocOut.Clear()
                If nResult > 0 Then
                    ' SaveABC made only the helper folder, so the output folder is made here.
                    CFileTools2.CreateFolder(CFileTools2.GetFileDirectory(sOutFile))
                    If Not CFileTools2.MoveFile(sOutTmpFile, sOutFile) Then
                        nResult = 0
                    End If
                    ' Many sources append to one output, so the file is reported only while the
                    ' report list is still empty.
                    If nResult > 0 And (m_Data.m_hlpVars.m_saOutFilesList.Count = 0) Then m_Data.m_hlpVars.m_saOutFilesList.Add(sOutFile)
                End If
        End Select

        Return nResult
    End Function

    ''' <summary>
    ''' Multithreading convert. Save if is called saving accesing the same document
    ''' </summary>
    ''' <returns>Number of out files in the report list.</returns>
    Public Function ConvertMultithread(ByRef abcItem As CABCListItem, ByRef listOfPages As CListOfPages) As Integer
        ' multithread processing
        Dim mtProc As CMTProcessing = New CMTProcessing(m_Data, Nothing)
        Dim listRenderedPages As CListOfRenderedPages = mtProc.CallMTProcessing(Of CFileRenderingWorker)(abcItem, listOfPages)
        If listRenderedPages.GetItemsCount <= 0 Then
            Return 0
        End If

        ' add files to report 
        For i As Integer = 0 To listRenderedPages.GetItemsCount - 1
            Dim rdPage As CRenderedPageData = listRenderedPages.GetItem(i)
            m_Data.m_hlpVars.m_saOutFilesList.Add(rdPage.m_sPagePath)
        Next
        ' This returns the total size of the report list, including entries from earlier calls,
        ' not only the pages rendered here.
        Return m_Data.m_hlpVars.m_saOutFilesList.Count
    End Function

    Private Class MyOp
        ''' <summary>
        ''' This holds the compression of the last image seen in Recoloring until Recolored runs. It
        ''' is shared by all callers.
        ''' </summary>
        Public Shared m_CompressionType As CompressionType

        ''' <summary>
        ''' Convert colors of the page to the given color space
        ''' </summary>
        Public Shared Sub Recolor(ByVal doc As Doc, ByVal page As Page, ByVal cs As ColorSpaceType)
            Dim op As New RecolorOperation
            op.DestinationColorSpace = New ColorSpace(doc.ObjectSoup, cs)
            ' Annotations are recolored too, so they match the page content.
            op.ConvertAnnotations = True
            AddHandler op.ProcessingObject, AddressOf Recoloring
            AddHandler op.ProcessedObject, AddressOf Recolored
            op.Recolor(page)
        End Sub

        ''' <summary>
        ''' remember the src colorspace and compression, cancel when source is CMYK
        ''' </summary>
        Public Shared Sub Recoloring(ByVal sender As Object, ByVal e As ProcessingObjectEventArgs)
            Dim img As PixMap = TryCast(e.Object, PixMap)
            If Not IsNothing(img) Then
                m_CompressionType = CType(e.Object, StreamObject).Compression  ' presave the compression type
                Dim srcColorSpaceType As ColorSpaceType = img.ColorSpaceType
                ' Images whose source color space type is 4 are cancelled and not recolored.
                If srcColorSpaceType = CType(4, ColorSpaceType) Then e.Cancel = True
                e.Tag = srcColorSpaceType
            End If
        End Sub

        ''' <summary>
        ''' Call Compress method after original object.Compress. For jpg repeat compression for higher level of loses, for Jpx higher loseless.
        ''' </summary>
        Public Shared Sub Recolored(ByVal sender As Object, ByVal e As ProcessedObjectEventArgs)
            If e.Successful Then
                Dim img As PixMap = TryCast(e.Object, PixMap)
                If Not IsNothing(img) Then
                    ' The image is recompressed according to its original compression: type 5
                    ' becomes JPEG at quality 75, type 6 becomes JPX at 30, and anything else uses
                    ' the default compression.
                    Select Case m_CompressionType
                        Case CType(5, CompressionType) ' e.g. CDR to PDF
                            img.CompressJpeg(75)
                        Case CType(6, CompressionType)
                            img.CompressJpx(30)
                        Case Else
                            img.Compress()
                    End Select
                End If
            End If

        End Sub
    End Class

End Class
