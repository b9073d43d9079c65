Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO.Compression
Imports System.Reflection

''' <summary>
''' The rules the jobs rest on.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Worked cases with 5 pages: "2-" runs from 2 to the last page, giving 4. "1-3, 2" gives 3
    ''' plus the repeated 2, so 4. "4-9, 7" keeps only 4 and 5 and drops 7, so 2. With 0 pages,
    ''' every range counts 0.
    ''' </summary>
    <Theory>
    <InlineData(5, "", 5)>
    <InlineData(5, "all", 5)>
    <InlineData(5, "2-", 4)>
    <InlineData(5, "1-3, 2", 4)>
    <InlineData(5, "4-9, 7", 2)>
    <InlineData(0, "all", 0)>
    Public Sub CCommon_CountsTheSelectedPagesWithRepeats(nPages As Integer, sRange As String, nExpected As Integer)
        Assert.Equal(nExpected, CCommon.CalculateTotalPagesQuantity(nPages, sRange))
    End Sub

    <Fact>
    Public Sub CDocInfo_AnswersNotInitializedAndInvalidExchange()
        ' GetDocInfo answers rc_NotInitialized both before InitDocInfo and again after
        ' ReleaseDocInfo. In between, ConvertFile rejects a Nothing exchange.
        Dim di As IDocInfo = New CDocInfo
        Dim d As New IDocInfo.GetInfo_DataExchange(Nothing)
        Assert.Equal(ERetcode.rc_NotInitialized, di.GetDocInfo(d))
        di.InitDocInfo()
        Assert.Equal(ERetcode.rc_InvalidDataExchangePtr, di.ConvertFile(Nothing))
        di.ReleaseDocInfo()
        Assert.Equal(ERetcode.rc_NotInitialized, di.GetDocInfo(d))
    End Sub

    ''' <summary>
    ''' The file checks and routing of CDIHelper: no flag, no name, missing file, unknown
    ''' extension, a type without attachments (whose answer is the final one after pages).
    ''' </summary>
    <Theory>
    <InlineData(0, "color.png", ERetcode.rc_UndefinedError, 0)>
    <InlineData(IDocInfo.EGetInfoMode.GetPages, Nothing, ERetcode.rc_BadFilename, 0)>
    <InlineData(IDocInfo.EGetInfoMode.GetPages, "missing.pdf", ERetcode.rc_FileNotFound, 0)>
    <InlineData(IDocInfo.EGetInfoMode.GetColorPages, "Module.vb", ERetcode.rc_UnsupportedFileType, 0)>
    <InlineData(IDocInfo.EGetInfoMode.GetPages Or IDocInfo.EGetInfoMode.GetAttachmentsQuantity, "color.png", ERetcode.rc_UnsupportedFileType, 1)>
    Public Sub CDIHelper_ChecksAndRoutes(nMode As IDocInfo.EGetInfoMode, sFile As String, rcExpected As ERetcode, nPages As Integer)
        ' Mode 0 asks for nothing and answers rc_UndefinedError. In the last row the PNG's pages
        ' are counted first, so nPages is 1 although the return code comes from the unsupported
        ' attachments step.
        Dim d As IDocInfo.GetInfo_DataExchange = Nothing
        Assert.Equal(rcExpected, DocInfoJobTests.GetInfo(nMode, sFile, d))
        Assert.Equal(nPages, d.nPages)
    End Sub

    <Fact>
    Public Sub CDIHelper_UnknownExtensionAndConvertHelperWithoutConverter()
        ' An absolute temp path, which GetInfo's Path.Combine keeps as it is; the .xyz extension
        ' belongs to no helper.
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "docinfo-test.xyz")
        File.WriteAllText(sFile, "x")
        Dim d As IDocInfo.GetInfo_DataExchange = Nothing
        Assert.Equal(ERetcode.rc_UnsupportedFileType, DocInfoJobTests.GetInfo(IDocInfo.EGetInfoMode.GetPages, sFile, d))
        Dim rc As ERetcode
        ' The Visio helper has no converter and answers rc_UnsupportedFeature.
        DocInfoJobTests.Convert(IDocInfo.EHelperID.Visio, "drawing.vsdx", IDocInfo.EFileType.pdf, rc)
        Assert.Equal(ERetcode.rc_UnsupportedFeature, rc)
        ' pdf and pdfa share ".pdf", tiff maps to the short ".tif", and a value outside the enum
        ' gives Nothing.
        Assert.Equal({".pdf", ".pdf", ".tif", Nothing},
                     {CDIHelper.FileType2Ext(IDocInfo.EFileType.pdfa), CDIHelper.FileType2Ext(IDocInfo.EFileType.pdf),
                      CDIHelper.FileType2Ext(IDocInfo.EFileType.tiff), CDIHelper.FileType2Ext(CType(99, IDocInfo.EFileType))})
    End Sub

    ''' <summary>
    ''' A 5 by 4 grey bitmap whose only differing pixel is (4, 3), the last one in row order, so the
    ''' colour check must scan the whole image to find it.
    ''' </summary>
    Private Shared Function MakeBitmap(ByVal c As Color) As Bitmap
        Dim bmp As New Bitmap(5, 4, PixelFormat.Format24bppRgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.FromArgb(200, 200, 200))
        End Using
        bmp.SetPixel(4, 3, c)
        Return bmp
    End Function

    <Fact>
    Public Sub CGDIImageHelper_OnePixelWithUnequalChannelsMakesColour()
        ' (7,7,7) has equal channels and stays grey, while (9,8,8) differs from grey in red by
        ' only one, which already counts as colour.
        Using grey As Bitmap = MakeBitmap(Color.FromArgb(7, 7, 7)), red As Bitmap = MakeBitmap(Color.FromArgb(9, 8, 8))
            Assert.False(CGDIImageHelper.IsColorBitmap(grey))
            Assert.True(CGDIImageHelper.IsColorBitmap(red))
        End Using
    End Sub

    ''' <summary>
    ''' An indexed frame is judged by its palette: one colour entry makes it colour, even unused.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub CGDIImageHelper_IndexedFrameIsJudgedByItsPalette(bColourEntry As Boolean)
        Using bmp As New Bitmap(4, 4, PixelFormat.Format8bppIndexed)
            Dim pal As ColorPalette = bmp.Palette
            ' Every palette entry i becomes the grey (i, i, i); with bColourEntry, the last entry
            ' is replaced by blue.
            For i As Integer = 0 To pal.Entries.Length - 1
                pal.Entries(i) = Color.FromArgb(i, i, i)
            Next
            If bColourEntry Then pal.Entries(pal.Entries.Length - 1) = Color.Blue
            bmp.Palette = pal
            ' The flag starts as the opposite of the expected answer, so the assertion proves
            ' IsPageColor wrote it; the same is done again for the GIF.
            Dim bIsColor As Boolean = Not bColourEntry
            Assert.Equal(ERetcode.rc_Ok, CGDIImageHelper.IsPageColor(bmp, "x.png", ".png", 1, Nothing, bIsColor))
            Assert.Equal(bColourEntry, bIsColor)
            ' The same frame as a GIF of one frame, through the image's own frame dimension.
            Using ms As New MemoryStream()
                bmp.Save(ms, ImageFormat.Gif)
                Using gif As Image = Image.FromStream(ms)
                    bIsColor = Not bColourEntry
                    Assert.Equal(ERetcode.rc_Ok, CGDIImageHelper.IsPageColor(gif, "x.gif", ".gif", 1, Nothing, bIsColor))
                    Assert.Equal(bColourEntry, bIsColor)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The header put in front of the mail: each field on its line, attachments joined by "; ".
    ''' </summary>
    <Fact>
    Public Sub CRebexHelper_HeaderListsFieldsAndAttachments()
        Dim rc As ERetcode
        ' Converted to DOCX, the mail's header becomes text in the document body.
        Dim files As String() = DocInfoJobTests.Convert(IDocInfo.EHelperID.Rebex, "mail.eml", IDocInfo.EFileType.docx, rc)
        Assert.Equal(ERetcode.rc_Ok, rc)
        Dim sText As String
        ' A DOCX is a ZIP archive, and word/document.xml holds the body text searched below.
        Using zip As ZipArchive = ZipFile.OpenRead(files(0))
            Using sr As New StreamReader(zip.GetEntry("word/document.xml").Open())
                sText = sr.ReadToEnd()
            End Using
        End Using
        For Each sLine As String In {"To: ", "Cc: ", "Subject: Quarterly report", "Attachments: data.txt; color.png", "please find the report"}
            Assert.Contains(sLine, sText)
        Next
        ' IndexOf positions check the order: From before Sent, and Subject before the body text.
        Assert.True(sText.IndexOf("From: ") < sText.IndexOf("Sent: ") And sText.IndexOf("Subject: ") < sText.IndexOf("please find"))
        ' A helper built with Nothing for both arguments still joins a list of two as "a; b".
        Assert.Equal("a; b", New CRebexHelper(Nothing, Nothing).MsgItem2String(New List(Of String)({"a", "b"})))
    End Sub

    <Theory>
    <InlineData("Content-Type: text/html; charset=""utf-8""; x", 65001)>
    <InlineData("Content-Type: text/html; charset=""KOI8-R"">", 20866)>
    <InlineData("Content-Type: text/html; charset=""iso-8859-5"";", -1)>
    <InlineData("Content-Type: text/html; charset=utf-8;", 20127)>
    Public Sub CWordHelper_GetMHTEncodingReadsTheFirstQuotedCharset(sHead As String, nExpected As Integer)
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "docinfo-test.mht")
        ' The head line comes first and a second line carries a quoted us-ascii charset. When the
        ' head has only an unquoted charset, as in the last row, the expected 20127 is the
        ' us-ascii code page from that second line.
        File.WriteAllText(sFile, sHead & vbCrLf & "charset=""us-ascii""" & vbCrLf)
        ' GetMHTEncoding is private, so it is found by reflection as a non-public instance method
        ' and invoked on a new CWordHelper.
        Dim mi As MethodInfo = GetType(CWordHelper).GetMethod("GetMHTEncoding", BindingFlags.NonPublic Or BindingFlags.Instance)
        Assert.Equal(nExpected, mi.Invoke(New CWordHelper, {sFile}))
    End Sub

End Class
