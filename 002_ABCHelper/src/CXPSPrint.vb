' Prints selected pages of a loaded PDF document to a Windows print queue by way of an XPS file.
' DoWork drives the flow: it resolves the queue and builds a print ticket from the queue's
' capabilities and the command settings. It then picks the tray and media size, and renders each
' listed page into a new document laid out for the paper's printable area. That document is saved
' as XPS, optionally rewritten with the WPF XPS writer, and submitted as a job.
' m_nProcessedPagesCounter is reset and filled by CreatePreprocessedXPS and read by DoWork for its
' return value.
Imports System.Drawing
Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging

Public Class CXPSPrint

    Public m_Data As CABCHelperData = Nothing
    Private m_nProcessedPagesCounter As Int32 = 0

    Sub New(ByRef data As CABCHelperData)

        m_Data = data

    End Sub

    ''' <summary>
    ''' An empty name gives the local default queue. Otherwise the text after the last backslash is
    ''' the queue and the text before it is the server. For example, "\\srv\HP" gives nIdx 5,
    ''' printer "\HP" trimmed to "HP", and server "\\srv". A name with no backslash, or with one
    ''' only at index 0, is looked up whole on the local server.
    ''' </summary>
    Function GetPrintQueueObject(sPrinter As String) As PrintQueue

        If sPrinter.Length = 0 Then
            Dim LocalPrintServer As New LocalPrintServer
            Return LocalPrintServer.GetDefaultPrintQueue
        End If

        Dim sPrinterName As String = Nothing
        Dim sServerName As String = ""

        Dim nIdx As Int32 = sPrinter.LastIndexOf("\")

        If nIdx > 0 Then
            sPrinterName = sPrinter.Substring(nIdx)
            sServerName = sPrinter.Substring(0, sPrinter.Length - sPrinterName.Length)
            sPrinterName = sPrinterName.Trim("\".ToCharArray)
            sServerName = sServerName.TrimEnd("\".ToCharArray)
        End If

        If sServerName.Length = 0 Then
            Dim LocalPrintServer As New LocalPrintServer
            Return LocalPrintServer.GetPrintQueue(sPrinter)
        End If

        Dim ps As New PrintServer(sServerName)
        Return ps.GetPrintQueue(sPrinterName)
    End Function

    ''' <summary>
    ''' Requires at least one media size in the capabilities, because entry 0 is the starting best
    ''' match. Comparing short side to short side and long side to long side makes the match ignore
    ''' orientation. A candidate replaces the best match only when both differences are strictly
    ''' smaller. For example, a 595x842 document against a first entry of 612x792 gives differences
    ''' of 17 and 50, and a later 595x842 entry gives 0 and 0, so that entry wins. An entry that is
    ''' better on one side but worse on the other never replaces the best match.
    ''' </summary>
    Function DeterminatePageFormat(w As Integer, h As Integer, ByRef cap As PrintCapabilities) As PageMediaSize

        Dim bestMatch As PageMediaSize = cap.PageMediaSizeCapability(0)
        Dim docMin As Object = CMath.Minimum(w, h)
        Dim docMax As Object = CMath.Maximum(w, h)

        Dim pgMin As Object = CMath.Minimum(bestMatch.Width, bestMatch.Height)
        Dim pgMax As Object = CMath.Maximum(bestMatch.Width, bestMatch.Height)

        ' Converts the media sizes with Framework2Point so they can be compared with the document
        ' sides derived from ABC2Point.
        pgMin = CUtilites.Framework2Point(pgMin)
        pgMax = CUtilites.Framework2Point(pgMax)

        Dim diffmin As Object = System.Math.Abs(docMin - pgMin)
        Dim diffmax As Object = System.Math.Abs(docMax - pgMax)

        For Each pms As PageMediaSize In cap.PageMediaSizeCapability
            pgMin = CMath.Minimum(pms.Width, pms.Height)
            pgMax = CMath.Maximum(pms.Width, pms.Height)

            pgMin = CUtilites.Framework2Point(pgMin)
            pgMax = CUtilites.Framework2Point(pgMax)
            Dim curDiffMin As Object = System.Math.Abs(docMin - pgMin)
            Dim curDiffMax As Object = System.Math.Abs(docMax - pgMax)
            If (curDiffMin < diffmin) And (curDiffMax < diffmax) Then
                diffmin = curDiffMin
                diffmax = curDiffMax
                bestMatch = pms
            End If
        Next
        Return bestMatch
    End Function

    ''' <summary>
    ''' Only the autoselect mode changes the ticket. It uses the crop box of whichever page is
    ''' current on the document, so one media size applies to the whole job. The other modes only
    ''' log, and the ticket keeps its existing tray and size.
    ''' </summary>
    Sub SetPageSource(ByRef abcItem As CABCListItem, ByRef prnTicket As PrintTicket, ByRef prnCap As PrintCapabilities)

        Select Case m_Data.m_cmdSet.m_nPaperSourceTray
            Case ESpecPaperSourceId.spsChoosePaperSourceByDocPageSize
                m_Data.SpannedMsgToLog("SetPageSource(): @autoselect mode")
                prnTicket.InputBin = InputBin.AutoSelect

                Dim dW As Double = CUtilites.ABC2Point(abcItem.m_abcDoc.CropBox.Width)
                Dim dH As Double = CUtilites.ABC2Point(abcItem.m_abcDoc.CropBox.Height)
                Dim pageFormat As PageMediaSize = DeterminatePageFormat(CInt(dW), CInt(dH), prnCap)
                If Not IsNothing(pageFormat) Then
                    prnTicket.PageMediaSize = pageFormat
                End If

            Case ESpecPaperSourceId.spsDefaultPaperSource
                m_Data.SpannedMsgToLog("SetPageSource(): @prndefault mode")
            Case Else
                m_Data.SpannedMsgToLog("SetPageSource(): user-default tray mode")

        End Select

    End Sub

    ''' <summary>
    ''' Stamps the annotations of the document's current page into its content, so they are part of
    ''' what AddImageDoc draws. Any exception, such as a current page object that is not a Page,
    ''' makes the method return False instead of propagating.
    ''' </summary>
    Public Shared Function StampPageAnnotations(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc) As Boolean
        Try
            Dim annotsOnPage As WebSupergoo.ABCpdf10.Objects.Annotation() = DirectCast(abcDoc.ObjectSoup(abcDoc.Page), WebSupergoo.ABCpdf10.Objects.Page).GetAnnotations

            For Each annot As WebSupergoo.ABCpdf10.Objects.Annotation In annotsOnPage
                annot.Stamp()
            Next

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Rewrites an XPS file through XpsDocumentWriter into a new, uniquely named
    ''' "&lt;name&gt;-ms.xps" file beside the source. The source file is left in place. Returns
    ''' Nothing if opening or writing fails.
    ''' </summary>
    Public Function XPS2MSXPS(srcFile As String) As String
        Dim sourceDocument As XpsDocument = Nothing
        Dim targetDocument As XpsDocument = Nothing

        Dim targetFileName As String = Nothing
        Try
            sourceDocument = New XpsDocument(srcFile, IO.FileAccess.Read)

            Dim path As String = CFileTools2.CombinePath(CFileTools2.GetFileDirectory(srcFile), CFileTools2.GetFileName(srcFile) & "-ms.xps")
            targetFileName = CFileTools2.CreateUnicueFileName(path, False)

            targetDocument = New XpsDocument(targetFileName, IO.FileAccess.Write)
            Dim xpsWriter As XpsDocumentWriter = XpsDocument.CreateXpsDocumentWriter(targetDocument)
            xpsWriter.Write(sourceDocument.GetFixedDocumentSequence)
        Catch ex As Exception
            targetFileName = Nothing
            m_Data.ErrorMsgToLog("XPS2MSXPS(): Failed on file: '" & srcFile & "'. Exception message: " & ex.Message)
        End Try

        ' Closing runs in its own Try so the documents opened before a failure in the first block
        ' are still closed, and a close error is only logged.
        Try
            If Not IsNothing(sourceDocument) Then
                sourceDocument.Close()
                sourceDocument = Nothing
            End If

            If Not IsNothing(targetDocument) Then
                targetDocument.Close()
                targetDocument = Nothing
            End If

        Catch ex As Exception
            m_Data.ErrorMsgToLog("XPS2MSXPS(): Failed on closing documents'. Exception message: " & ex.Message)
        End Try

        Return targetFileName

    End Function

    'padding is in points!

    Function CreatePreprocessedXPS(ByRef abcItem As CABCListItem, _
                                   ByRef listOfPages As CListOfPages, _
                                   prnTicket As PrintTicket, _
                                   prnCap As PrintCapabilities) As String

        ' The counter restarts for every call, so DoWork reports only this job's count.
        m_nProcessedPagesCounter = 0

        Dim paddings As PageImageableArea = prnCap.PageImageableArea
        'now for non-standard page formats
        Dim paddingLeftStd As Double = 0
        Dim paddingTopStd As Double = 0
        Dim paddingRightStd As Double = 0
        Dim paddingBottomStd As Double = 0

        Dim paperWidth = 0R
        Dim paperHeight = 0R

        ' The printable area is reported in portrait terms. In landscape the paper sides swap, so
        ' the height offset and extent give the horizontal paddings and the width ones the
        ' vertical paddings, and the origin offsets become the right and bottom paddings. Example
        ' in portrait: width 595, origin 4 and extent 587 give a right padding of 595 - 587 - 4 = 4.
        If (prnTicket.PageOrientation = PageOrientation.Portrait) Or _
            (prnTicket.PageOrientation = PageOrientation.ReversePortrait) Then
            paperWidth = CUtilites.Framework2Point(prnTicket.PageMediaSize.Width.Value)
            paperHeight = CUtilites.Framework2Point(prnTicket.PageMediaSize.Height.Value)

            ' paddings should be calculated with respect to portrait layout only
            ' Note: assume top, left, bottom, right - all equal [and set to 1.416667mm in XPSDrv file]
            paddingLeftStd = CUtilites.Framework2Point(paddings.OriginWidth)
            paddingRightStd = paperWidth - CUtilites.Framework2Point(paddings.ExtentWidth) - paddingLeftStd

            paddingTopStd = CUtilites.Framework2Point(paddings.OriginHeight)
            paddingBottomStd = paperHeight - CUtilites.Framework2Point(paddings.ExtentHeight) - paddingTopStd
            ' padding now set for a portrait layout
            '****************************************************************************
        Else
            ' Landscape layout
            paperWidth = CUtilites.Framework2Point(prnTicket.PageMediaSize.Height.Value)
            paperHeight = CUtilites.Framework2Point(prnTicket.PageMediaSize.Width.Value)

            paddingRightStd = CUtilites.Framework2Point(paddings.OriginHeight)
            paddingLeftStd = paperWidth - CUtilites.Framework2Point(paddings.ExtentHeight) - paddingRightStd

            paddingBottomStd = CUtilites.Framework2Point(paddings.OriginWidth)
            paddingTopStd = paperHeight - CUtilites.Framework2Point(paddings.ExtentWidth) - paddingBottomStd
        End If

        Dim targetDoc As New WebSupergoo.ABCpdf10.Doc
        ' Each listed page is drawn into a new page sized to the paper. The page sits inside the
        ' rectangle computed by GetPrnPageMetrix, shifted by the user offsets and rotated as the
        ' metrics require.
        For i As Int32 = 0 To listOfPages.GetItemsCount - 1

            abcItem.m_abcDoc.PageNumber = listOfPages.GetItem(i)

            ' Annotations are stamped only when rendering would draw them, so the imported page
            ' shows them. A failure is logged and the page is still added.
            If abcItem.m_abcDoc.Rendering.DrawAnnotations Then
                If Not StampPageAnnotations(abcItem.m_abcDoc) Then m_Data.ErrorMsgToLog("CreatePreprocessedXPS(): StampPageAnnotations() failed on page " & abcItem.m_abcDoc.PageNumber.ToString)
            End If

            Dim rcCrop As WebSupergoo.ABCpdf10.XRect = abcItem.m_abcDoc.CropBox

            Dim pwidth As Double = CUtilites.ABC2Point(rcCrop.Width)
            Dim pheight As Double = CUtilites.ABC2Point(rcCrop.Height)

            Dim dm As CPageMetrix = CUtilites.GetPrnPageMetrix(pwidth, pheight, paddingLeftStd, paddingTopStd, paddingRightStd, paddingBottomStd, paperWidth, paperHeight, CBool(m_Data.m_cmdSet.m_bAutoRotate), m_Data.m_cmdSet.m_nScaleMode, CBool(m_Data.m_cmdSet.m_bCenter), PagePreprocessingMode.XPS, CUtilites.GetPageRotation(abcItem.m_abcDoc))

            ' The distance between the top left corner of the rectangle and the left or right edge. 
            ' points!

            Dim rotAngle As Double = dm.m_RotAngle
            Dim dr As RectangleF = dm.m_docRect
            ' remember - the drawRect will auto adjust the rect wrt rotation

            dr.X += CUtilites.MM2Point(m_Data.m_cmdSet.m_nHorOffset)
            dr.Y += CUtilites.MM2Point(m_Data.m_cmdSet.m_nVerOffset)
            Dim pt As PointF = New PointF(dr.X, dr.Y)

            pwidth = dr.Width
            pheight = dr.Height

            ' The transform is saved before any rotation is set and restored after the page. Angle
            ' 0 sets nothing, so without the restore a rotation used for one page would carry over
            ' to the next one.
            Dim xf As WebSupergoo.ABCpdf10.XTransform = targetDoc.Transform.Clone

            Select Case rotAngle
                Case 90
                    targetDoc.Transform.SetTransform(0, 1, -1, 0, CUtilites.Point2ABC((2 * pt.Y) + pheight), 0)
                Case -90
                    targetDoc.Transform.SetTransform(0, -1, 1, 0, 0, CUtilites.Point2ABC((2 * pt.X) + pwidth))
                Case 180, -180
                    targetDoc.Transform.SetTransform(-1, 0, 0, -1, CUtilites.Point2ABC((2 * pt.X) + pwidth), CUtilites.Point2ABC((2 * pt.Y) + pheight))
            End Select

            ' Set the page to be the required size.
            targetDoc.MediaBox.SetRect(CUtilites.Point2ABC(paddingLeftStd), CUtilites.Point2ABC(paddingTopStd), CUtilites.Point2ABC(paperWidth), CUtilites.Point2ABC(paperHeight))
            targetDoc.Rect.SetRect(CUtilites.Point2ABC(dr.X), CUtilites.Point2ABC(dr.Y), CUtilites.Point2ABC(dr.Width), CUtilites.Point2ABC(dr.Height))
            targetDoc.Page = targetDoc.AddPage()
            ' Draws the current source page into targetDoc.Rect under the rotation transform set
            ' above.
            targetDoc.AddImageDoc(abcItem.m_abcDoc, abcItem.m_abcDoc.PageNumber, Nothing, False)

            'optional. for debug mode
            If CBool(m_Data.m_cmdSet.m_bDisplayPrintArea) = True Then
                targetDoc.Color.Red = 255
                targetDoc.FrameRect(True)
            End If

            ' set the Cropbox to AreaRect.
            ' pheight * 2 needed for rotation.

            targetDoc.CropBox.SetRect(CUtilites.Point2ABC(dr.X), CUtilites.Point2ABC(dr.Y), CUtilites.Point2ABC(dr.Width), CUtilites.Point2ABC(dr.Height))
            If Not (IsNothing(xf)) Then
                targetDoc.Transform.SetTransform(xf)
                xf.Dispose()
            End If
            ' Counts every copy, so 3 pages with 2 copies give 6.
            m_nProcessedPagesCounter += m_Data.m_cmdSet.m_nCopiesToPrint
        Next

        ' The XPS file goes to the helper folder, named after the loaded file with ".xps" added
        ' and made unique.
        Dim retXPS_Path As String = CFileTools2.CombinePath(m_Data.m_hlpVars.m_sHelperFolder, CFileTools2.GetFileName(abcItem.m_sLoadedFilePath) & ".xps")
        retXPS_Path = CFileTools2.CreateUnicueFileName(retXPS_Path, True)

        targetDoc.SaveOptions.SaveQuality = 100
        targetDoc.SaveOptions.EmbeddedGraphics = CType(2, WebSupergoo.ABCpdf10.XSaveOptions.EmbeddedGraphicsType)
        targetDoc.SaveOptions.FontSubstitution = CType(1, WebSupergoo.ABCpdf10.XSaveOptions.FontSubstitutionType)
        targetDoc.SaveOptions.Linearize = True
        targetDoc.SaveOptions.Remap = True

        targetDoc.Save(retXPS_Path)
        targetDoc.Dispose()
        targetDoc = Nothing

        ' After the conversion the returned path is the converted file, or Nothing if the
        ' conversion failed.
        If CBool(m_Data.m_cmdSet.m_bXPS2MSXPS) Then
            retXPS_Path = XPS2MSXPS(retXPS_Path)
        End If

        If String.IsNullOrEmpty(retXPS_Path) Then
            m_Data.ErrorMsgToLog("CreatePreprocessedXPS() failed!")
        End If

        Return retXPS_Path
    End Function

    ''' <summary>
    ''' Returns 0 on any failure. Otherwise it returns the copy-weighted page count from
    ''' CreatePreprocessedXPS after the job is queued. The queue is disposed on every return path
    ''' after it is obtained.
    ''' </summary>
    Function DoWork(ByRef abcItem As CABCListItem, ByRef listOfPages As CListOfPages) As Int32

        m_Data.SpannedMsgToLog("CXPSPrint::DoWork() entry point")

        Dim retXPS_Path As String

        Dim pq As PrintQueue = GetPrintQueueObject(m_Data.m_cmdSet.m_sPrinterName)

        If IsNothing(pq) Then
            m_Data.ErrorMsgToLog("DoWork(): GetPrintQueueObject() failed")
            Return 0
        End If

        Dim prnTicket As PrintTicket = Nothing

        ' The current job ticket is tried first and the queue default second. Both failures leave
        ' prnTicket Nothing and end the call.
        Try
            prnTicket = pq.CurrentJobSettings.CurrentPrintTicket
        Catch ex As Exception
            m_Data.ErrorMsgToLog("DoWork(): 'pq.CurrentJobSettings.CurrentPrintTicket' failed. Exception message: " & ex.Message)
            Try
                prnTicket = pq.DefaultPrintTicket
            Catch ex2 As Exception
                m_Data.ErrorMsgToLog("DoWork(): 'pq.DefaultPrintTicket' failed. Exception message: " & ex2.Message)
            End Try
        End Try

        If IsNothing(prnTicket) Then
            m_Data.ErrorMsgToLog("DoWork(): CurrentPrintTicket call failed")
            pq.Dispose()
            Return 0
        End If

        Dim prnCap As PrintCapabilities = pq.GetPrintCapabilities(prnTicket)

        If IsNothing(prnCap) Then
            m_Data.ErrorMsgToLog("DoWork(): GetPrintCapabilities() failed")
            pq.Dispose()
            Return 0
        End If

        ' Each option below is written to the ticket only if the capabilities list it. An
        ' unsupported or PrinterDefault setting leaves the ticket's existing value.
        prnTicket.CopyCount = m_Data.m_cmdSet.m_nCopiesToPrint
        '****************************************************************
        ' 0 - not collated, 1 - collated

        If m_Data.m_cmdSet.m_bCollatePrintedCopies Then
            If prnCap.CollationCapability.Contains(Collation.Collated) Then
                prnTicket.Collation = Collation.Collated
            End If
        Else
            If prnCap.CollationCapability.Contains(Collation.Uncollated) Then
                prnTicket.Collation = Collation.Uncollated
            End If
        End If

        ' Horizontal maps to long-edge and Vertical to short-edge binding. PrinterDefault matches
        ' no Case.
        Select Case m_Data.m_cmdSet.m_nDuplexMode
            Case DuplexMode.Horizontal
                If prnCap.DuplexingCapability.Contains(Duplexing.TwoSidedLongEdge) Then
                    prnTicket.Duplexing = Duplexing.TwoSidedLongEdge
                End If
            Case DuplexMode.Vertical
                If prnCap.DuplexingCapability.Contains(Duplexing.TwoSidedShortEdge) Then
                    prnTicket.Duplexing = Duplexing.TwoSidedShortEdge
                End If
            Case DuplexMode.Simplex
                If prnCap.DuplexingCapability.Contains(Duplexing.OneSided) Then
                    prnTicket.Duplexing = Duplexing.OneSided
                End If
        End Select

        Select Case m_Data.m_cmdSet.m_nPageOrientation
            ' Value,                Description
            ' PageOrientation.Landscape	                        90
            ' PageOrientation.Portrait                          0 
            ' PageOrientation.ReverseLandscape                   270
            ' PageOrientation.ReversePortrait                   180

            Case EPageOrientation.Portright ' Portrait
                If prnCap.PageOrientationCapability.Contains(PageOrientation.Portrait) Then
                    prnTicket.PageOrientation = PageOrientation.Portrait
                End If

            Case EPageOrientation.Landscape ' Landscape
                If prnCap.PageOrientationCapability.Contains(PageOrientation.Landscape) Then
                    prnTicket.PageOrientation = PageOrientation.Landscape
                End If
        End Select

        If prnCap.StaplingCapability.Count = 0 Then
            m_Data.SpannedMsgToLog("***>> prnCap.StaplingCapability list is empty!")
        Else
            m_Data.SpannedMsgToLog("***>> prnCap.StaplingCapability values:")
            For Each currElement As System.Printing.Stapling In prnCap.StaplingCapability
                m_Data.SpannedMsgToLog(currElement.ToString)
            Next
            m_Data.SpannedMsgToLog("<<*******")
        End If

        ' The setting is cast to System.Printing.Stapling by its number, so the local Stapling
        ' enum's values must line up with that enum's.
        If Stapling.PrinterDefault <> m_Data.m_cmdSet.m_nStaplingMode Then
            If prnCap.StaplingCapability.Contains(CType(m_Data.m_cmdSet.m_nStaplingMode, System.Printing.Stapling)) Then
                prnTicket.Stapling = CType(m_Data.m_cmdSet.m_nStaplingMode, System.Printing.Stapling)
            End If
        End If

        ' ***********************************
        SetPageSource(abcItem, prnTicket, prnCap)
        ' ***********************************
        retXPS_Path = CreatePreprocessedXPS(abcItem, listOfPages, prnTicket, prnCap)
        ' SetPageSource and the orientation step must run before CreatePreprocessedXPS, which
        ' reads the ticket's media size and orientation to derive the paper size and paddings.
        If Not String.IsNullOrEmpty(retXPS_Path) Then

            ' The job is named after the loaded file's name with its extension. A Nothing job info
            ' counts as failure.
            If IsNothing(pq.AddJob(CFileTools2.GetFileNameExt(abcItem.m_sLoadedFilePath), retXPS_Path, False)) Then
                pq.Dispose()
                Return 0
            End If
            pq.Dispose()
            Return m_nProcessedPagesCounter
        End If
        pq.Dispose()
        Return 0
    End Function
End Class
