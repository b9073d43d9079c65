<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The jobs of DocInfoNET through CDocInfo, as the example program drives it, on the files
''' under files/ (the host programs are the stand-ins of stubs/hosts).
''' </summary>
Public Class DocInfoJobTests

    ''' <summary>
    ''' Test inputs sit in a files folder beside the test assembly. GetInfo and Convert combine
    ''' names with it, and Path.Combine returns an absolute name, such as a temp file or a converted
    ''' output, unchanged.
    ''' </summary>
    Friend Shared ReadOnly s_sFiles As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "files")

    ''' <summary>
    ''' InitDocInfo, GetDocInfo with the mode, ReleaseDocInfo.
    ''' </summary>
    Friend Shared Function GetInfo(ByVal nMode As IDocInfo.EGetInfoMode, ByVal sFile As String, ByRef d As IDocInfo.GetInfo_DataExchange,
                                   Optional ByVal sRange As String = "all", Optional ByVal sSheet As String = "*all*") As ERetcode
        ' Each call makes a fresh CDocInfo, so no state carries between tests. InitDocInfo before
        ' and ReleaseDocInfo after are needed, because outside that pair GetDocInfo answers
        ' rc_NotInitialized.
        Dim di As IDocInfo = New CDocInfo
        di.InitDocInfo()
        ' d is assigned before GetDocInfo runs, so the caller can read its counts even when the
        ' return code is an error.
        d = New IDocInfo.GetInfo_DataExchange(Nothing)
        d.nMode = nMode
        ' A Nothing name stays Nothing, so the bad-filename answer can be tested.
        d.sFile = If(IsNothing(sFile), Nothing, Path.Combine(s_sFiles, sFile))
        d.sPagesRange = sRange
        d.sExcelWorksheetName = sSheet
        Dim rc As ERetcode = di.GetDocInfo(d)
        di.ReleaseDocInfo()
        Return rc
    End Function

    ''' <summary>
    ''' ConvertFile into a fresh folder; returns the files it wrote there.
    ''' </summary>
    Friend Shared Function Convert(ByVal helperID As IDocInfo.EHelperID, ByVal sFile As String, ByVal outType As IDocInfo.EFileType,
                                   ByRef rc As ERetcode, Optional ByVal bExtract As Boolean = False) As String()
        ' A random folder under the temp path, so the listing below holds only what this one
        ' conversion wrote.
        Dim sOut As String = Path.Combine(Path.GetTempPath(), "docinfo-test-" & Path.GetRandomFileName())
        Directory.CreateDirectory(sOut)
        Dim di As IDocInfo = New CDocInfo
        di.InitDocInfo()
        Dim d As New IDocInfo.Convert_DataExchange(Nothing)
        d.helperID = helperID
        d.sFile = Path.Combine(s_sFiles, sFile)
        d.outFileType = outType
        d.sOutFolder = sOut
        d.bExtractAttachments = bExtract
        rc = di.ConvertFile(d)
        di.ReleaseDocInfo()
        ' Sorting the full paths of one folder orders them by file name, and the Rebex test
        ' indexes into that order.
        Dim files As String() = Directory.GetFiles(sOut)
        Array.Sort(files)
        Return files
    End Function

    ''' <summary>
    ''' Expected counts follow the range. multi.tif with "2-" gives 2 of its 3 frames, doc.xps with
    ''' "1,3" gives 2, and report.docx with "1-2, 2" gives 3 because the repeated page counts again.
    ''' A blank range counts every page.
    ''' </summary>
    <Theory>
    <InlineData("color.png", "all", "", 1)>
    <InlineData("multi.tif", "2-", "", 2)>
    <InlineData("anim.gif", "", "", 2)>
    <InlineData("mixed.pdf", "2-4", "", 3)>
    <InlineData("label.zpl", "", "", 2)>
    <InlineData("Module.vb", "", "", 1)>
    <InlineData("doc.xps", "1,3", "", 2)>
    <InlineData("report.docx", "1-2, 2", "", 3)>
    <InlineData("notes.txt", "", "", 2)>
    <InlineData("deck.pptx", "2-", "", 2)>
    <InlineData("book.xlsx", "2-", "*all*", 0)>
    <InlineData("book.xlsx", "", "*all*", 3)>
    <InlineData("book.xlsx", "", "*default*", 1)>
    <InlineData("book.xlsx", "", "DATA", 1)>
    <InlineData("mail.eml", "", "", 1)>
    <InlineData("flyer.pub", "", "", 2)>
    <InlineData("drawing.vsdx", "", "", 2)>
    <InlineData("plan.mpp", "2-", "", 2)>
    <InlineData("part.dft", "", "", 2)>
    <InlineData("sheet.slddrw", "1,4", "", 2)>
    <InlineData("shapes.odg", "", "", 3)>
    Public Sub Pages_EachRouteCountsItsPagesInRange(sFile As String, sRange As String, sSheet As String, nExpected As Integer)
        Dim d As IDocInfo.GetInfo_DataExchange = Nothing
        Assert.Equal(ERetcode.rc_Ok, GetInfo(IDocInfo.EGetInfoMode.DI_GET_PAGES, sFile, d, sRange, sSheet))
        Assert.Equal(nExpected, d.nPages)
    End Sub

    ''' <summary>
    ''' nPages must equal colour plus grey pages, so the colour mode fills all three counts.
    ''' multi.tif with "1-2, 2" makes 3 pages, with page 2 counted twice.
    ''' </summary>
    <Theory>
    <InlineData("color.png", "", 1, 0)>
    <InlineData("gray.png", "", 0, 1)>
    <InlineData("multi.tif", "1-2, 2", 1, 2)>
    <InlineData("mixed.pdf", "", 2, 3)>
    <InlineData("mail.eml", "", 0, 1)>
    <InlineData("report.docx", "", 0, 4)>
    Public Sub ColorPages_CountsColourAndGreyPages(sFile As String, sRange As String, nColor As Integer, nGray As Integer)
        Dim d As IDocInfo.GetInfo_DataExchange = Nothing
        Assert.Equal(ERetcode.rc_Ok, GetInfo(IDocInfo.EGetInfoMode.DI_GET_COLORBW_PAGES, sFile, d, sRange))
        Assert.Equal({nColor, nGray, nColor + nGray}, {d.nColorPages, d.nGrayPages, d.nPages})
    End Sub

    <Theory>
    <InlineData("attach.pdf", 2)>
    <InlineData("mail.eml", 2)>
    Public Sub Attachments_CountsEmbeddedFilesAndMailAttachments(sFile As String, nExpected As Integer)
        Dim d As IDocInfo.GetInfo_DataExchange = Nothing
        Assert.Equal(ERetcode.rc_Ok, GetInfo(IDocInfo.EGetInfoMode.DI_GET_ATTACHMENTS, sFile, d))
        Assert.Equal(nExpected, d.nAttachmentsQty)
    End Sub

    ''' <summary>
    ''' Each output is counted again through GetDocInfo: nFiles files of nPages pages each.
    ''' </summary>
    <Theory>
    <InlineData(IDocInfo.EHelperID.Word, "report.docx", IDocInfo.EFileType.pdf, 1, 4)>
    <InlineData(IDocInfo.EHelperID.Word, "report.docx", IDocInfo.EFileType.pdfa, 1, 4)>
    <InlineData(IDocInfo.EHelperID.Word, "report.docx", IDocInfo.EFileType.docx, 1, 4)>
    <InlineData(IDocInfo.EHelperID.Word, "report.docx", IDocInfo.EFileType.xps, 1, 4)>
    <InlineData(IDocInfo.EHelperID.Excel, "book.xlsx", IDocInfo.EFileType.xlsx, 1, 3)>
    <InlineData(IDocInfo.EHelperID.Excel, "book.xlsx", IDocInfo.EFileType.pdf, 1, 3)>
    <InlineData(IDocInfo.EHelperID.Excel, "book.xlsx", IDocInfo.EFileType.xps, 1, 3)>
    <InlineData(IDocInfo.EHelperID.PowerPoint, "deck.pptx", IDocInfo.EFileType.pptx, 1, 3)>
    <InlineData(IDocInfo.EHelperID.PowerPoint, "deck.pptx", IDocInfo.EFileType.pdf, 1, 3)>
    <InlineData(IDocInfo.EHelperID.PowerPoint, "deck.pptx", IDocInfo.EFileType.xps, 1, 3)>
    <InlineData(IDocInfo.EHelperID.OpenOffice, "shapes.odg", IDocInfo.EFileType.pdf, 1, 3)>
    <InlineData(IDocInfo.EHelperID.GDIImage, "multi.tif", IDocInfo.EFileType.png, 3, 1)>
    <InlineData(IDocInfo.EHelperID.GDIImage, "anim.gif", IDocInfo.EFileType.jpeg, 2, 1)>
    <InlineData(IDocInfo.EHelperID.GDIImage, "multi.tif", IDocInfo.EFileType.tiff, 1, 3)>
    Public Sub Convert_EachHelperWritesItsOutput(helperID As IDocInfo.EHelperID, sFile As String, outType As IDocInfo.EFileType, nFiles As Integer, nPages As Integer)
        Dim rc As ERetcode
        ' Image outputs are written per frame. multi.tif to PNG gives 3 one-page files, to TIFF
        ' one file of 3 pages, and anim.gif to JPEG gives 2 files.
        Dim files As String() = Convert(helperID, sFile, outType, rc)
        Assert.Equal(ERetcode.rc_Ok, rc)
        Assert.Equal(nFiles, files.Length)
        For Each sOut As String In files
            Dim d As IDocInfo.GetInfo_DataExchange = Nothing
            ' Each output path is absolute, so GetInfo keeps it and counts the converted file
            ' itself.
            Assert.Equal(ERetcode.rc_Ok, GetInfo(IDocInfo.EGetInfoMode.GetPages, sOut, d))
            Assert.Equal(nPages, d.nPages)
        Next
    End Sub

    <Fact>
    Public Sub Convert_RebexWritesMailAsPdfAndExtractsAttachments()
        Dim rc As ERetcode
        ' With bExtract True, the attachments are written next to the PDF in the same folder.
        Dim files As String() = Convert(IDocInfo.EHelperID.Rebex, "mail.eml", IDocInfo.EFileType.pdf, rc, True)
        Assert.Equal(ERetcode.rc_Ok, rc)
        ' Only file names are compared, in sorted order: the two attachments and the PDF named
        ' after the mail.
        Assert.Equal({"color.png", "data.txt", "mail.pdf"}, Array.ConvertAll(files, Function(f) Path.GetFileName(f)))
        ' After sorting, files(1) is data.txt; its trimmed text is what is checked.
        Assert.Equal("1,2,3", File.ReadAllText(files(1)).Trim())
    End Sub

End Class
