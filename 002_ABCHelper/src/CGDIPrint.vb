' Prints one loaded document through a GDI+ PrintDocument. DoWork first applies the command
' settings to the printer and page: copies, collation, paper size, orientation, duplex and paper
' source. It then has CMTProcessing render every page with CGDIRenderingWorker into a
' CListOfRenderedPages, and only after that starts the print job. The PrintDocument calls
' PrintPage once per sheet. PrintPage draws the current rendered page file, adds the optional
' overlays, and moves the list cursor forward. DoWork returns the processed-page count and
' restores the previous default printer.
Imports System.Drawing
Imports System.Drawing.Printing
Imports WebSupergoo.ABCpdf10

Public Class CGDIPrint
    '
    Public m_Data As CABCHelperData = Nothing                  'GLOBAL DATA
    '
    Private m_renderingPageSettings As CRenderingPageSettings = Nothing
    ''' <summary>
    ''' Filled by DoWork before printing starts; its m_nActualItemPos is the cursor that PrintPage
    ''' reads and advances, one item per sheet.
    ''' </summary>
    Private m_listOfRenderedPages As CListOfRenderedPages = Nothing
    ''' <summary>
    ''' Grows by the copy count for each page that was actually drawn and is set to 0 when printing
    ''' fails or nothing was rendered; DoWork does not clear it on entry.
    ''' </summary>
    Private m_nProcessedPagesCounter As Integer = 0
    '
    Public Sub New(ByRef data As CABCHelperData)
        m_Data = data
    End Sub
    '
    Public Shared Sub AddPageNumber(ByVal g As Graphics, ByVal nPage As Integer, ByVal nPageQty As Integer, ByVal sDocName As String, ByVal pn As CPageNumber, ByVal outRect As RectangleF)
        ' Expands the %...% placeholders in the template, measures the resulting text with the
        ' page-number font, and places it in outRect according to the horizontal and vertical
        ' positions.
        Dim fmt As New System.Drawing.StringFormat
        fmt.Alignment = StringAlignment.Near
        fmt.LineAlignment = StringAlignment.Near
        Dim tnow As DateTime = DateTime.Now
        ' The replacements run one after another on the same string, so text inserted by an
        ' earlier placeholder is also scanned by the later ones.
        Dim sPNo As String = pn.m_sTemplate.Replace("%PAGENO%", nPage.ToString)
        sPNo = sPNo.Replace("%SFNAME%", CFileTools2.GetFileName(sDocName))
        sPNo = sPNo.Replace("%SFEXT%", CFileTools2.GetFileExt(sDocName))
        sPNo = sPNo.Replace("%PRNTIME%", tnow.TimeOfDay.ToString("hh\:mm\:ss"))
        sPNo = sPNo.Replace("%PRNDATE%", tnow.Date.ToShortDateString())
        sPNo = sPNo.Replace("%PAGESQTY%", nPageQty.ToString)
        sPNo = sPNo.Replace("%SFPATH%", sDocName)
        Dim fnt As New Font(pn.m_sFontName, pn.m_nFontSize)
        Dim stringsize As SizeF = g.MeasureString(sPNo, fnt)
        ' Centre example: outRect.Left 50, Width 500, text width 100 gives 50 + (500 - 100) / 2 =
        ' 250; a position value outside the cases below leaves the coordinate at 0.
        Dim nPosX As Integer = 0
        Select Case pn.m_nHorPosition
            Case Position.left
                nPosX = outRect.Left
            Case Position.center
                nPosX = (outRect.Left + (outRect.Width - stringsize.Width) / 2)
            Case Position.right
                nPosX = (outRect.Left + (outRect.Width - stringsize.Width))
        End Select
        Dim nPosY As Integer = 0
        Select Case pn.m_nVertPosition
            Case Position.top
                nPosY = outRect.Top
            Case Position.center
                nPosY = (outRect.Top + (outRect.Height - stringsize.Height) / 2)
            Case Position.bottom
                nPosY = (outRect.Top + (outRect.Height - stringsize.Height))
        End Select
        ' The font and format are created here and disposed here; the brush belongs to pn and is
        ' left alone.
        g.DrawString(sPNo, fnt, pn.m_FontBrush, New PointF(nPosX, nPosY), fmt)
        fnt.Dispose()
        fmt.Dispose()
    End Sub
    '
    Public Shared Sub DrawCutMarks(ByVal g As Graphics, ByVal p As System.Drawing.Pen, ByVal outRect As RectangleF)
        ' Each corner gets two 21-unit ticks that start 9 units outside the rectangle; e.g. with X
        ' = 100 the left tick runs from 70 to 91.
        Const coOffset As Single = 9
        Const coLen As Single = 21
        g.DrawLine(p, outRect.X - coOffset - coLen, outRect.Y, outRect.X - coOffset, outRect.Y)
        g.DrawLine(p, outRect.X - coOffset - coLen, outRect.Y + outRect.Height, outRect.X - coOffset, outRect.Y + outRect.Height)

        g.DrawLine(p, outRect.X + outRect.Width + coOffset + coLen, outRect.Y, outRect.X + outRect.Width + coOffset, outRect.Y)
        g.DrawLine(p, outRect.X + outRect.Width + coOffset + coLen, outRect.Y + outRect.Height, outRect.X + outRect.Width + coOffset, outRect.Y + outRect.Height)

        g.DrawLine(p, outRect.X, outRect.Y - coOffset - coLen, outRect.X, outRect.Y - coOffset)
        g.DrawLine(p, outRect.X, outRect.Y + outRect.Height + coOffset + coLen, outRect.X, outRect.Y + outRect.Height + coOffset)

        g.DrawLine(p, outRect.X + outRect.Width, outRect.Y - coOffset - coLen, outRect.X + outRect.Width, outRect.Y - coOffset)
        g.DrawLine(p, outRect.X + outRect.Width, outRect.Y + outRect.Height + coOffset + coLen, outRect.X + outRect.Width, outRect.Y + outRect.Height + coOffset)
    End Sub
    '
    Public Sub PrintPage(ByVal sender As Object, ByVal ev As PrintPageEventArgs)
        ' Called by PrintDocument for each sheet; the rendered page is chosen by the list cursor,
        ' not by anything in ev.
        Dim rpd As CRenderedPageData = m_listOfRenderedPages.GetItem(m_listOfRenderedPages.m_nActualItemPos)
        '
        If IsNothing(rpd) Then
            m_Data.ErrorMsgToLog("PrintPage() failed, because rpd = Nothing")
            ' Cancelling stops the whole print job, not just this sheet.
            ev.Cancel = True
            Exit Sub
        End If
        '
        Dim bOK As Boolean = False
        Dim g As System.Drawing.Graphics = ev.Graphics()
        ' In Display units the page coordinates match the values the rendering worker computed
        ' into m_outRect and m_pageRect.
        g.PageUnit = GraphicsUnit.Display

        Dim gTransform As System.Drawing.Drawing2D.Matrix = Nothing
        '
        If Not IsNothing(rpd.m_Transform) Then
            ' The original transform is kept so that it can be restored at the end; the page
            ' matrix is disposed and cleared so it is applied only once.
            gTransform = g.Transform
            g.MultiplyTransform(rpd.m_Transform)
            rpd.m_Transform.Dispose()
            rpd.m_Transform = Nothing
        End If
        '
        g.SetClip(rpd.m_outRect)
        Dim gdiPage As Object = Nothing

        ' Drawing is clipped to m_outRect by the call above; a page with no m_sPagePath (its
        ' render failed) or with a format other than EMF or PNG draws nothing and leaves bOK
        ' False.
        Try
            If Not IsNothing(rpd.m_sPagePath) Then
                Select Case rpd.m_nFileFmt
                    Case FileFormat.EMF
                        gdiPage = New CMetaFileObject(rpd.m_sPagePath)
                    Case FileFormat.PNG
                        gdiPage = New CBitmapObject(rpd.m_sPagePath)
                End Select

                If Not IsNothing(gdiPage) Then
                    ' gdiPage is typed Object, so GetImage and Dispose are resolved at run time.
                    Dim gdiItem As Object = gdiPage.GetImage()
                    If Not IsNothing(gdiItem) Then
                        g.DrawImage(gdiItem, rpd.m_outRect)
                        bOK = True
                    End If
                End If

            End If
        Catch ex As Exception
            m_Data.ErrorMsgToLog("PrintPage() error: 'g.DrawImage(gdiPage.GetImage(), theRect)' failed on '" & CFileTools2.GetFileNameExt(rpd.m_sPagePath) & "' Exception message: " & ex.Message)
        End Try
        '
        Try
            ' Disposing runs in its own Try, so a failure here is only logged and the clip reset
            ' and cursor advance still happen.
            If Not IsNothing(gdiPage) Then
                gdiPage.Dispose()
                gdiPage = Nothing
            End If
        Catch ex As Exception
            m_Data.ErrorMsgToLog("PrintPage() error: 'gdiPage.Dispose()' failed on '" & CFileTools2.GetFileNameExt(rpd.m_sPagePath) & "' Exception message: " & ex.Message)
        End Try
        '
        g.ResetClip()
        '
        If bOK Then
            ' The clip was reset just above, so a page number placed in m_pageRect is not cut off
            ' by m_outRect; the overlays still use the page transform. The counter is raised only
            ' here, e.g. with 2 copies and 3 drawn pages it ends at 6.
            Try
                'Print pagenumber (produce some pixels to be printed)
                If m_Data.m_cmdSet.m_PageNumber.m_nFontSize > 0 Then
                    AddPageNumber(g, rpd.m_nPageNum, m_Data.m_hlpVars.m_nPagesQty, m_Data.m_cmdSet.m_sSrcDocFile, m_Data.m_cmdSet.m_PageNumber, rpd.m_pageRect)
                End If
                'Display print area if need
                If CBool(m_Data.m_cmdSet.m_bDisplayPrintArea) = True Then
                    g.DrawRectangle(Pens.Red, rpd.m_outRect.X, rpd.m_outRect.Y, rpd.m_outRect.Width, rpd.m_outRect.Height)
                End If
                'Print cutMarks if need
                If m_Data.m_cmdSet.m_bPrintCutMarks = True Then
                    DrawCutMarks(g, Pens.Black, rpd.m_outRect)
                End If
                '
                m_nProcessedPagesCounter += m_Data.m_cmdSet.m_nCopiesToPrint
            Catch ex As Exception
                m_Data.ErrorMsgToLog("PrintPage() error: 'AddPageNumber()' or 'g.DrawRectangle()' failed on '" & CFileTools2.GetFileNameExt(rpd.m_sPagePath) & "' Exception message: " & ex.Message)
            End Try
        End If
        '
        '
        If Not IsNothing(gTransform) Then
            ' Restores the transform saved before the page matrix was applied.
            g.Transform = gTransform
            gTransform.Dispose()
            gTransform = Nothing
        End If
        '
        If m_listOfRenderedPages.m_nActualItemPos < (m_listOfRenderedPages.GetItemsCount() - 1) Then
            ' With 3 items the cursor moves 0→1→2; on item 2 HasMorePages becomes False and the
            ' job ends.
            m_listOfRenderedPages.m_nActualItemPos += 1
            ev.HasMorePages = True
        Else
            ev.HasMorePages = False
        End If
    End Sub
    '
    Public Function DoWork(ByRef abcItem As CABCListItem, ByRef listOfPages As CListOfPages) As Integer
        ' Order matters: the printer settings must be in place before CRenderingPageSettings
        ' captures DefaultPageSettings, and the rendered list must exist before pd.Print raises
        ' PrintPage.
        m_Data.SpannedMsgToLog("CGDIPrint::DoWork() entry point")
        '
        Dim pd As System.Drawing.Printing.PrintDocument = m_Data.m_hlpVars.m_PD
        Dim sOldPrinterName As String = m_Data.m_hlpVars.m_sOldPrinterName
        pd.PrintController = New System.Drawing.Printing.StandardPrintController
        pd.DocumentName = CFileTools2.GetFileNameExt(abcItem.m_sLoadedFilePath)
        pd.PrinterSettings.Copies = m_Data.m_cmdSet.m_nCopiesToPrint
        pd.PrinterSettings.Collate = m_Data.m_cmdSet.m_bCollatePrintedCopies
        If Not (m_Data.m_cmdSet.m_nPaperSizeID = -1) Then
            For Each iPS As System.Drawing.Printing.PaperSize In pd.PrinterSettings.PaperSizes
                ' The ID is matched against RawKind; with no match the printer's current paper
                ' size stays, and -1 skips the search.
                If iPS.RawKind = m_Data.m_cmdSet.m_nPaperSizeID Then
                    pd.DefaultPageSettings.PaperSize = iPS
                    Exit For
                End If
            Next
        End If
        '
        Select Case m_Data.m_cmdSet.m_nPageOrientation
            ' Any other orientation value leaves the printer default unchanged.
            Case EPageOrientation.Portright
                pd.DefaultPageSettings.Landscape = False
            Case EPageOrientation.Landscape
                pd.DefaultPageSettings.Landscape = True
        End Select
        '
        If pd.PrinterSettings.CanDuplex Then
            ' Duplex is set only on printers that report duplex support.
            pd.PrinterSettings.Duplex = m_Data.m_cmdSet.m_nDuplexMode
        End If
        m_Data.m_hlpVars.SetPageSource(m_Data.m_cmdSet.m_nPaperSourceTray, abcItem.m_PapSize)
        '
        m_renderingPageSettings = New CRenderingPageSettings(pd.DefaultPageSettings)
        Dim pph As New System.Drawing.Printing.PrintPageEventHandler(AddressOf PrintPage)
        AddHandler pd.PrintPage, pph
        '
        Dim renderingProcessor As New CMTProcessing(m_Data, m_renderingPageSettings)
        ' All pages are rendered to files before printing starts; an empty list skips printing and
        ' logs an error.
        m_listOfRenderedPages = renderingProcessor.CallMTProcessing(Of CGDIRenderingWorker)(abcItem, listOfPages)
        If (m_listOfRenderedPages.GetItemsCount() > 0) Then
            Try
                ' Print raises PrintPage repeatedly until HasMorePages is False, and returns only
                ' after that.
                pd.Print()
            Catch ex As Exception
                m_Data.ErrorMsgToLog("DoWork() error: document processing in '" & abcItem.m_sSrcFilePath & "'. Exception message: " & ex.Message)
                m_nProcessedPagesCounter = 0
            End Try
        Else
            m_Data.ErrorMsgToLog("DoWork() error: CallMTProcessing() failed for '" & abcItem.m_sSrcFilePath & "'")
            m_nProcessedPagesCounter = 0
        End If
        '
        RemoveHandler pd.PrintPage, pph
        ' recovery default printer
        CUtilites.SetDefaultPrinter(sOldPrinterName)
        ' The default printer is restored on both the success and the failure paths before the
        ' count is returned.
        Return (m_nProcessedPagesCounter)
    End Function
End Class
