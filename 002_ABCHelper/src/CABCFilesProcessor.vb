' Loads document files with ABCpdf into a list of items, then prints or converts each item
' according to the command settings held in m_Data. LoadFileToList reads a processable copy of a
' file and may split it by paper size into new Docs through AddDocToList. It also loads selected
' embedded attachments into the same list by calling itself. ProcessListOfFiles drives the run,
' either file by file or, in single-job mode, by merging every item into one Doc. ProcessDocument
' resolves the page ranges, sets rendering options and dispatches to print or convert; page
' counters and error codes in m_Data.m_hlpVars are shared state updated along the way.
Option Explicit On

Imports System.Drawing.Printing
Imports WebSupergoo.ABCpdf10
Imports WebSupergoo.ABCpdf10.Objects


''' <summary>
''' Extends the file reader with list building and processing; the m_Data passed to the constructor
''' is used by every method here.
''' </summary>
Public Class CABCFilesProcessor
    Inherits ABCHelper.CABCFileReader

#Region "Constructor"

    Public Sub New(ByRef data As ABCHelper.CABCHelperData)
        MyBase.New(data)
    End Sub

#End Region

#Region "Service functions"

    ''' <summary>
    ''' Turns the command's page ranges into an ordered list of 1-based page numbers, or Nothing
    ''' when there are no ranges or none hits the document.
    ''' </summary>
    Public Function GetPagesListFromRanges(ByRef abcDoc As Doc, Optional bAllPages As Boolean = False) As List(Of Integer)

        ' A split copy holds only the selected pages, so it takes all of them.
        If bAllPages Then Return Enumerable.Range(1, abcDoc.PageCount).ToList
        ' Ranges are read from the shared command settings, so every caller filters against the
        ' same ranges.
        Dim nRangesCount As Integer = m_Data.m_cmdSet.m_PagesRange.GetItemsQuantity

        If nRangesCount < 1 Then
            Return Nothing
        End If

        Dim listOfPages As New List(Of Integer)
        For i As Integer = 0 To (nRangesCount - 1)
            Dim curRange As New CRange(m_Data.m_cmdSet.m_PagesRange.GeItem(i))
            ' An endpoint of -1 stands for the last page. On a 10-page document, a range from 3 to
            ' -1 becomes 3 to 10.
            If curRange.m_nFirst = -1 Then
                curRange.m_nFirst = abcDoc.PageCount
            End If
            If curRange.m_nLast = -1 Then
                curRange.m_nLast = abcDoc.PageCount
            End If
            ' Clipping to 1..PageCount drops out-of-document pages; a range lying wholly outside
            ' gives Nothing and is skipped. With 10 pages, 8-15 yields 8, 9 and 10.
            Dim clippedRange As CRange = curRange.IntersectionWith(New CRange(1, abcDoc.PageCount))
            If Not IsNothing(clippedRange) Then
                ' Pages are added in range order without removing duplicates, so overlapping
                ' ranges list a page twice.
                For n As Integer = clippedRange.m_nFirst To clippedRange.m_nLast
                    listOfPages.Add(n)
                Next
            End If
        Next

        If listOfPages.Count < 1 Then
            Return Nothing
        End If
        Return listOfPages
    End Function

    ''' <summary>
    ''' Reorders or subsets the document's pages to match the list, joined as space-separated
    ''' numbers, for example "3 5 7 ". The return value is always True.
    ''' </summary>
    Public Shared Function RemapPagesByList(ByRef abcDoc As Doc, listOfPages As CListOfPages) As Boolean

        Dim strList As String = ""
        For i As Integer = 0 To listOfPages.GetItemsCount - 1
            strList = strList & listOfPages.GetItem(i).ToString & " "
        Next
        abcDoc.RemapPages(strList)

        Return True
    End Function

    ''' <summary>
    ''' Copies nPages pages starting at nStartPageNum from srcDoc onto new pages appended to dstDoc,
    ''' keeping each page's size and rotation.
    ''' </summary>
    Public Sub AppendDocPages(ByRef srcDoc As Doc, nStartPageNum As Integer, nPages As Integer, ByRef dstDoc As Doc)

        ' Save original "/Rotate" value first
        Dim idRoot As Integer = srcDoc.GetInfoInt(srcDoc.Root, "Pages")
        ' A rotation set on the page tree root applies to every page, but adding a page as an
        ' image does not carry it over, so it is read here and reapplied below.
        Dim nParentRotate As Integer = srcDoc.GetInfoInt(idRoot, "/Rotate")

        Dim nPage As Integer = 0
        For nPage = nStartPageNum To (nStartPageNum + nPages - 1)
            srcDoc.PageNumber = nPage
            ' Annotations are stamped into the page content first, so they appear in the copied
            ' image; a failed stamp is logged and the page is still copied.
            If m_Data.m_cmdSet.m_bPrintAnnotations Then
                If Not CXPSPrint.StampPageAnnotations(srcDoc) Then m_Data.ErrorMsgToLog("AppendDocPages(): StampPageAnnotations() failed on page " & nPage.ToString)
            End If
            ' The destination rect and media box are set before AddPage, so the new page and the
            ' drawing area both match the source page size.
            dstDoc.Rect.String = srcDoc.MediaBox.String
            dstDoc.MediaBox.String = srcDoc.MediaBox.String
            dstDoc.Page = dstDoc.AddPage
            dstDoc.AddImageDoc(srcDoc, srcDoc.PageNumber, dstDoc.Rect, False)
            Dim nRotate As Integer = srcDoc.GetInfoInt(srcDoc.Page, "/Rotate")
            If nParentRotate <> 0 Then dstDoc.SetInfo(dstDoc.Page, "/Rotate", nParentRotate)
            ' A page's own /Rotate is applied after the inherited one and overrides it.
            If nRotate <> 0 Then dstDoc.SetInfo(dstDoc.Page, "/Rotate", nRotate)
        Next

    End Sub

    ''' <summary>
    ''' Adds abcDoc itself, or page-size groups copied from it, to abcList. It returns True only
    ''' when new copies were added, which tells the caller that abcDoc is no longer referenced and
    ''' may be freed.
    ''' </summary>
    Public Function AddDocToList(ByRef abcDoc As Doc, sFile As String, sDoc2Proc As String, ByRef abcList As List(Of CABCListItem)) As Boolean

        ' Splitting is needed only when the tray is chosen by page size and a print document
        ' exists; in every other case the whole file is one item.
        If ((m_Data.m_cmdSet.m_nPaperSourceTray <> ESpecPaperSourceId.spsChoosePaperSourceByDocPageSize) Or IsNothing(m_Data.m_hlpVars.m_PD)) Then
            ' We need to process each document page as separate document
            ' only in case of PERPAGESOURCE mode; otherwise each document file
            ' will be processed as single document
            abcList.Add(New CABCListItem(abcDoc, sFile, sDoc2Proc, Nothing))
            Return False
        End If

        ' Split "abcDoc" to parts by pages according to paperformats
        Dim pagesList As List(Of Integer) = GetPagesListFromRanges(abcDoc)
        ' Nothing is added in this case, so the caller frees abcDoc.
        If IsNothing(pagesList) Then
            m_Data.ErrorMsgToLog("ProcessDocument() failed: No pages in range!")
            Return False
        End If
        Dim listOfPages As New CListOfPages(pagesList)
        ' With a single selected page, the original document is kept, and only its name is given
        ' the paper name; because abcDoc is listed, False is returned.
        If listOfPages.GetItemsCount < 2 Then
            ' The page must be current so that CropBox reports that page's size.
            abcDoc.PageNumber = listOfPages.GetItem(0)
            Dim PS As PaperSize = Nothing
            Try
                PS = m_Data.m_hlpVars.DeterminatePageFormat(CInt(CUtilites.ABC2Point(abcDoc.CropBox.Width)), CInt(CUtilites.ABC2Point(abcDoc.CropBox.Height)))
            Catch ex As Exception
                m_Data.ErrorMsgToLog("DeterminatePageFormat() failed. Exception message: " & ex.Message)
                ' A failure to determine the format is recorded in the shared error code, and the
                ' file is not listed.
                m_Data.m_hlpVars.m_nErrorCode = iRetcode.irc_Uncknown
                Return False
            End Try
            Dim sDoc2Proc2 As String = CFileTools2.GetFileName(sFile) & " (" & PS.PaperName & " page)" & CFileTools2.GetFileExt(sFile)
            sDoc2Proc2 = CFileTools2.ClearFileName(sDoc2Proc2)
            abcList.Add(New CABCListItem(abcDoc, sFile, sDoc2Proc2, PS))
            Return False
        End If

        ' Each split document holds only the selected pages, renumbered from 1, so its item takes
        ' all of them. For example, pages 5-6 of a 10-page file become a two-page document, where
        ' "5-6" would select nothing.
        Dim abcDoc2 As Doc = Nothing
        Dim PSprev As PaperSize = Nothing
        ' Consecutive pages of the same paper kind (RawKind) go into one new Doc, and each change
        ' of kind starts another. For example, pages A4, A4, Letter, A4 give three documents: two
        ' A4 pages, one Letter page and one A4 page.
        For nPage As Integer = 0 To (listOfPages.GetItemsCount - 1)
            abcDoc.PageNumber = listOfPages.GetItem(nPage)
            If (nPage = 0) Then
                PSprev = m_Data.m_hlpVars.DeterminatePageFormat(CInt(CUtilites.ABC2Point(abcDoc.CropBox.Width)), CInt(CUtilites.ABC2Point(abcDoc.CropBox.Height)))
                abcDoc2 = New Doc
                Dim sDoc2Proc2 As String = CFileTools2.GetFileName(sFile) & " (" & PSprev.PaperName & " pages)" & CFileTools2.GetFileExt(sFile)
                sDoc2Proc2 = CFileTools2.ClearFileName(sDoc2Proc2)
                abcList.Add(New CABCListItem(abcDoc2, sFile, sDoc2Proc2, PSprev) With {.m_bAllPages = True})
            Else
                Dim PS As PaperSize = m_Data.m_hlpVars.DeterminatePageFormat(CInt(CUtilites.ABC2Point(abcDoc.CropBox.Width)), CInt(CUtilites.ABC2Point(abcDoc.CropBox.Height)))
                ' Only the previous page's kind is compared, so a format that recurs after a
                ' different one gets a separate document.
                If (PSprev.RawKind <> PS.RawKind) Then
                    abcDoc2 = New Doc
                    Dim sDoc2Proc2 As String = CFileTools2.GetFileName(sFile) & " (" & PS.PaperName & " pages)" & CFileTools2.GetFileExt(sFile)
                    sDoc2Proc2 = CFileTools2.ClearFileName(sDoc2Proc2)
                    abcList.Add(New CABCListItem(abcDoc2, sFile, sDoc2Proc2, PS) With {.m_bAllPages = True})
                    PSprev = PS
                End If
            End If
            ' Each page is appended to whichever Doc is current, which is the one most recently
            ' added to abcList.
            AppendDocPages(abcDoc, abcDoc.PageNumber, 1, abcDoc2)
        Next

        Return True
    End Function

#End Region

#Region "Business processing functions"

    ''' <summary>
    ''' Lists the file, and optionally its embedded attachments, as CABCListItem entries in abcList.
    ''' It returns True when the list is not empty.
    ''' </summary>
    Public Function LoadFileToList(ByRef sFile As String, ByRef abcList As List(Of CABCListItem)) As Boolean

        If Not CFileTools2.IsFileExists(sFile) Then
            m_Data.ErrorMsgToLog("LoadFileToList() error: '" & sFile & "' is not found!")
            Return False
        End If

        ' Case 1: It is any non-convertible format - load the file WITH copy ('sDoc2Proc'
        '         is path to copied file)
        ' Case 2: It is convertible format - file will be converted to the intermediate ready
        '         to be load PDF-file, and 'sDoc2Proc' will contains path to this intermediate XPD-file
        Dim sDoc2Proc As String = CFileTools2.GetProcessableDocumentFile(sFile, m_Data.m_hlpVars.m_sHelperFolder, 1)
        Dim abcDoc As Doc = ReadFile(sDoc2Proc)
        If IsNothing(abcDoc) Then
            Return False
        End If

        ' A file with attachments is treated as a portfolio: its own pages are listed only if the
        ' cover is to be printed.
        Dim abcEmbeddedFiles As IDictionary(Of String, FileSpecification) = abcDoc.ObjectSoup.Catalog.GetEmbeddedFiles
        Dim bMainDocAddedToList As Boolean = False
        If ((abcEmbeddedFiles.Count = 0) Or m_Data.m_cmdSet.m_bPrintPortfolioCover) Then
            bMainDocAddedToList = AddDocToList(abcDoc, sFile, sDoc2Proc, abcList)
        End If
        ' "-" means attachments are ignored. The original Doc is freed here under the same rule as
        ' at the end of the method.
        If ("-" = m_Data.m_cmdSet.m_sAttachedFileName) Then
            If bMainDocAddedToList OrElse Not abcList.Exists(Function(item) item.m_abcDoc Is abcDoc) Then abcDoc.Dispose()
            Return (abcList.Count > 0)
        End If
        For Each abcEmbeddedFile As KeyValuePair(Of String, FileSpecification) In abcEmbeddedFiles
            Dim abcSpec As FileSpecification = abcEmbeddedFile.Value
            Dim abcStream As EmbeddedFile = abcSpec.EmbeddedFile
            If (abcStream Is Nothing) Then
                Continue For
            End If

            If Not abcStream.Decompress Then
                Continue For
            End If

            ' "+" selects every attachment; any other value selects only the attachment whose Uri
            ' matches it, ignoring case.
            If (("+" = m_Data.m_cmdSet.m_sAttachedFileName) Or (String.Compare(abcSpec.Uri, m_Data.m_cmdSet.m_sAttachedFileName, True) = 0)) Then
                Select Case CFileTools2.GetFileExt(abcSpec.Uri).ToLower
                    Case ".joboptions", ".xml"
                        ' Skip "*.joboptions" and "*.xml" files
                    Case Else
                        ' Each attachment is written under a unique name in the helper folder and
                        ' loaded by a recursive call, so its own attachments are handled the same
                        ' way. The result of that call is not checked.
                        Dim sAttachedFile As String = CFileTools2.CreateUnicueFileName(CFileTools2.CombinePath(m_Data.m_hlpVars.m_sHelperFolder, CFileTools2.GetFileNameExt(abcSpec.Uri)), True)
                        System.IO.File.WriteAllBytes(sAttachedFile, abcStream.GetData)
                        LoadFileToList(sAttachedFile, abcList)
                End Select
            End If
        Next

        ' The original is freed unless a list item references abcDoc itself: AddDocToList returned
        ' True, meaning the list holds split copies, or the file was not listed at all.
        If bMainDocAddedToList OrElse Not abcList.Exists(Function(item) item.m_abcDoc Is abcDoc) Then
            abcDoc.Clear()
            abcDoc.Dispose()
        End If

        If abcList.Count = 0 Then
            Return False
        End If

        ' Recursive calls increment this counter too, so each loaded attachment that leaves the
        ' list non-empty counts as a source file.
        m_Data.m_hlpVars.m_nSourceFilesCounter += 1
        Return True
    End Function

    ''' <summary>
    ''' Runs every file through loading and processing, and returns True if any processing step
    ''' reported success.
    ''' </summary>
    Public Function ProcessListOfFiles(ByRef listFiles As List(Of String)) As Boolean

        Dim bRes As Boolean = False
        ' In single-job mode, the selected pages of every item from every file are appended into
        ' one Doc and processed once.
        If m_Data.m_cmdSet.m_bSingleJobPrinting Then
            Dim abcSingleList As New CABCListItem
            For Each sFile As String In listFiles
                Dim abcList As New List(Of CABCListItem)
                LoadFileToList(sFile, abcList)
                For Each abcItem As CABCListItem In abcList
                    ' Split items pass m_bAllPages because their Docs already hold only the
                    ' selected pages.
                    Dim pagesList As List(Of Integer) = GetPagesListFromRanges(abcItem.m_abcDoc, abcItem.m_bAllPages)
                    If Not IsNothing(pagesList) Then
                        Dim listOfPages As New CListOfPages(pagesList)
                        ' Cutting each document down to its selected pages before appending means
                        ' the merged Doc contains only wanted pages.
                        RemapPagesByList(abcItem.m_abcDoc, listOfPages)
                        If IsNothing(abcSingleList.m_abcDoc) Then
                            abcSingleList.m_abcDoc = New Doc
                            ' The merged output takes the paper size of the first item that
                            ' contributed pages.
                            abcSingleList.m_PapSize = abcItem.m_PapSize
                            abcSingleList.m_sSrcFilePath = "Print Conductor single-job printout"
                            abcSingleList.m_sLoadedFilePath = "Print Conductor single-job printout"
                        End If
                        abcSingleList.m_abcDoc.Append(abcItem.m_abcDoc)
                    End If
                    abcItem.Dispose()
                Next
                abcList.Clear()
            Next
            ' Update "PagesRange"
            m_Data.m_cmdSet.m_PagesRange.Clear()
            ' The merged Doc already holds only selected pages, so the range becomes "all" before
            ' ProcessDocument applies it. The change stays in the shared command settings.
            m_Data.m_cmdSet.m_PagesRange.Add("all")
            ' Process "abcSingleList" as single list. With no pages from any file it has no
            ' document; that fails as no pages in range unless a file failed to load.
            If IsNothing(abcSingleList.m_abcDoc) Then
                If m_Data.m_hlpVars.m_nErrorCode = iRetcode.irc_Ok Then m_Data.m_hlpVars.m_nErrorCode = iRetcode.irc_NoPagesInRange
            Else
                bRes = bRes Or ProcessDocument(abcSingleList)
            End If
            abcSingleList.Dispose()
            Return bRes
        End If

        For Each sFile As String In listFiles
            Select Case m_Data.m_cmdSet.m_nHelperAction
                ' Info mode reads the file directly, without a processable copy, and fills
                ' m_InfoData; the first unreadable file ends the whole call with False.
                Case HelperAction.GETINFO
                    Dim abcDoc As Doc = ReadFile(sFile)
                    If IsNothing(abcDoc) Then
                        Return False
                    End If

                    ' This counter is assigned, not added to, so after several files it holds the
                    ' page count of the last file.
                    m_Data.m_hlpVars.m_nProcessedPagesCounter = abcDoc.PageCount
                    ' The first page's media box is converted to points and divided by 100 before
                    ' being stored.
                    m_Data.m_InfoData.m_FirstPageSize = New SizeF(CSng(CUtilites.ABC2Point(abcDoc.MediaBox.Width) / 100), CSng(CUtilites.ABC2Point(abcDoc.MediaBox.Height) / 100))
                    m_Data.m_InfoData.m_sTitle = abcDoc.GetInfo(-1, "/Info/Title")
                    m_Data.m_InfoData.m_sAuthor = abcDoc.GetInfo(-1, "/Info/Author")
                    m_Data.m_InfoData.m_sSubject = abcDoc.GetInfo(-1, "/Info/Subject")
                    m_Data.m_InfoData.m_sCreator = abcDoc.GetInfo(-1, "/Info/Creator")
                    m_Data.m_InfoData.m_sProducer = abcDoc.GetInfo(-1, "/Info/Producer")
                    m_Data.m_InfoData.m_sCreationDate = abcDoc.GetInfo(-1, "/Info/CreationDate")
                    m_Data.m_InfoData.m_sModDate = abcDoc.GetInfo(-1, "/Info/ModDate")

                    Dim abcEmbeddedFiles As IDictionary(Of String, FileSpecification) = abcDoc.ObjectSoup.Catalog.GetEmbeddedFiles
                    For Each abcEmbeddedFile As KeyValuePair(Of String, FileSpecification) In abcEmbeddedFiles
                        Dim abcFileSpec As FileSpecification = abcEmbeddedFile.Value
                        Dim abcStream As EmbeddedFile = abcFileSpec.EmbeddedFile
                        ' The attachment list is created on first use and keeps growing across
                        ' files.
                        If IsNothing(m_Data.m_InfoData.m_saAttachedFilesList) Then
                            m_Data.m_InfoData.m_saAttachedFilesList = New List(Of String)
                        End If
                        m_Data.m_InfoData.m_saAttachedFilesList.Add(abcFileSpec.Uri)
                    Next
                    abcDoc.Clear()
                    abcDoc.Dispose()
                    bRes = True
                Case Else
                    Dim abcList As New List(Of CABCListItem)
                    LoadFileToList(sFile, abcList)
                    For Each abcItem As CABCListItem In abcList
                        bRes = bRes Or ProcessDocument(abcItem)
                        abcItem.Dispose()
                    Next
                    abcList.Clear()
            End Select
        Next

        Return bRes
    End Function

    ''' <summary>
    ''' Prints or converts one item's selected pages and adds the pages done to the shared counter.
    ''' </summary>
    Public Function ProcessDocument(ByRef abcItem As CABCListItem) As Boolean

        Dim bRes As Boolean = False
        m_Data.SpannedMsgToLog("ProcessDocument() started for file '" & abcItem.m_sSrcFilePath & "'")
        If ("true" = abcItem.m_abcDoc.GetInfo(abcItem.m_abcDoc.Root, "/NeedsRendering*").ToLower) Then
            m_Data.SpannedMsgToLog("ProcessDocument() Warning: '" & abcItem.m_sLoadedFilePath & "' is XFA file (Adobe XML Forms Architecture). XFA is not a part of, the ISO standard for PDF file. Because of this it may be processed not correctly.")
        End If

        ' Nothing here means no range hit the document; this is recorded as irc_NoPagesInRange and
        ' nothing is processed.
        Dim pagesList As List(Of Integer) = GetPagesListFromRanges(abcItem.m_abcDoc, abcItem.m_bAllPages)
        If IsNothing(pagesList) Then
            m_Data.WarningMsgToLog("ProcessDocument() failed: No pages in range!")
            m_Data.m_hlpVars.m_nErrorCode = iRetcode.irc_NoPagesInRange
            Return False
        End If
        Dim listOfPages As New CListOfPages(pagesList)
        ' Makes the first selected page current before the print or convert step starts.
        abcItem.m_abcDoc.PageNumber = listOfPages.GetItem(0)

        ' m_nPagesQty is set to the total page count of the Doc, not the number of selected pages.
        m_Data.m_hlpVars.m_nPagesQty = abcItem.m_abcDoc.PageCount
        abcItem.m_abcDoc.Rendering.DrawAnnotations = m_Data.m_cmdSet.m_bPrintAnnotations
        ' Vectorized text is requested by setting RenderTextAsText to "0"; otherwise it is "1".
        If m_Data.m_cmdSet.m_bVectorizeText Then
            abcItem.m_abcDoc.SetInfo(0, "RenderTextAsText", "0")
        Else
            abcItem.m_abcDoc.SetInfo(0, "RenderTextAsText", "1")
        End If
        Try
            Select Case m_Data.m_cmdSet.m_nHelperAction
                Case HelperAction.PRINT
                    m_Data.m_hlpVars.m_nProcessedPagesCounter += PrintDocument(abcItem, listOfPages)
                Case HelperAction.CONVERT
                    m_Data.m_hlpVars.m_nProcessedPagesCounter += ConvertDocument(abcItem, listOfPages)
                Case Else

            End Select
            ' The result is tested against the running counter, so it is True once any document
            ' processed so far has done pages.
            bRes = (0 < m_Data.m_hlpVars.m_nProcessedPagesCounter)
        Catch ex As Exception
            bRes = False
            m_Data.ErrorMsgToLog("ProcessDocument() error. Source file name: '" & abcItem.m_sLoadedFilePath & "'. " & "Exception message: " & ex.Message)
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Creates the printer type that matches the page preprocessing mode and returns the number of
    ''' pages it printed, or 0 for any other mode.
    ''' </summary>
    Public Function DoPrintStep(ByRef abcItem As CABCListItem, ByRef listOfPages As CListOfPages) As Integer

        Select Case m_Data.m_cmdSet.m_nPageProcMode
            Case PagePreprocessingMode.GDI
                Dim abcPrinter As New CGDIPrint(m_Data)
                Return abcPrinter.DoWork(abcItem, listOfPages)
            Case PagePreprocessingMode.XPS
                Dim abcPrinter As New CXPSPrint(m_Data)
                Return abcPrinter.DoWork(abcItem, listOfPages)
            Case PagePreprocessingMode.GDISTREAM
                Dim abcPrinter As New CGDISTREAMPrint(m_Data)
                Return abcPrinter.DoWork(abcItem, listOfPages)
            Case Else

        End Select

        Return 0
    End Function

    ''' <summary>
    ''' Prints the list in one step or in chunks of m_nSpliStep pages. A negative step prints
    ''' nothing and returns 0.
    ''' </summary>
    Public Function PrintDocument(ByRef abcItem As CABCListItem, ByRef listOfPages As CListOfPages) As Integer

        Dim nDonePages As Integer = 0
        Select Case m_Data.m_cmdSet.m_nSpliStep
            Case 0
                nDonePages += DoPrintStep(abcItem, listOfPages)
            Case Is > 0
                For nPos As Integer = 0 To (listOfPages.GetItemsCount - 1) Step m_Data.m_cmdSet.m_nSpliStep
                    ' The chunk covers list indexes nPos to the smaller of nPos+step and the
                    ' count, minus 1. With 7 pages and a step of 3, the chunks are indexes 0-2,
                    ' 3-5 and 6-6.
                    Dim curList As New CListOfPages(listOfPages, nPos, CMath.Minimum(nPos + m_Data.m_cmdSet.m_nSpliStep, listOfPages.GetItemsCount) - 1)
                    ' Each chunk starts by making its first page the current page.
                    abcItem.m_abcDoc.PageNumber = curList.GetItem(0)
                    nDonePages += DoPrintStep(abcItem, curList)
                Next
            Case Else

        End Select

        Return nDonePages
    End Function

    ''' <summary>
    ''' Hands the item and its pages to CABCConverter and returns the page count it reports.
    ''' </summary>
    Public Function ConvertDocument(ByRef abcItem As CABCListItem, ByRef listOfPages As CListOfPages) As Integer

        Dim abcConverter As New CABCConverter(m_Data)
        Return abcConverter.DoWork(abcItem, listOfPages)
    End Function

#End Region

End Class
