Imports System.Diagnostics
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO
Imports Xunit
Imports ABCHelper

''' <summary>
''' The jobs run the built ABCHelper.exe under Mono as the start command does and read the
''' key=value block of its log; the rules are called directly.
''' </summary>
Public Class ABCHelperTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own random temp folder,
    ''' which Dispose deletes with all its contents.
    ''' </summary>
    Private ReadOnly m_sDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "abch-" & Path.GetRandomFileName())).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_sDir, True)
    End Sub

    ''' <summary>
    ''' Writes a PDF with one page per size (in points) and a /Title.
    ''' </summary>
    Private Function MakePdf(sName As String, ParamArray sizes As Integer()) As String
        ' Objects are numbered 1 for the catalog, 2 for the page tree and 3 for the info
        ' dictionary. Page i is 4+2i and its content stream is 5+2i. For example, sizes
        ' 612,792,842,595 give n=2 and Kids "4 0 R 6 0 R ".
        Dim objs As New List(Of String)
        ' Sizes are read in width/height pairs; an odd last value is dropped by the integer
        ' division.
        Dim n As Integer = sizes.Length \ 2
        Dim kids As String = ""
        For i As Integer = 0 To n - 1
            kids &= (4 + i * 2).ToString & " 0 R "
        Next
        objs.Add("<< /Type /Catalog /Pages 2 0 R >>")
        objs.Add("<< /Type /Pages /Kids [" & kids & "] /Count " & n & " >>")
        objs.Add("<< /Title (Test title) /Author (Tester) >>")
        For i As Integer = 0 To n - 1
            ' Each page fills a blue 200 by 200 rectangle at 50,50, so rendered pages are not
            ' blank.
            Dim s As String = "0 0 1 rg 50 50 200 200 re f"
            objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & sizes(2 * i) & " " & sizes(2 * i + 1) & "] /Contents " & (5 + i * 2) & " 0 R >>")
            objs.Add("<< /Length " & s.Length & " >>" & vbLf & "stream" & vbLf & s & vbLf & "endstream")
        Next
        Dim sb As New System.Text.StringBuilder("%PDF-1.4" & vbLf)
        Dim offs As New List(Of Integer)
        For i As Integer = 0 To objs.Count - 1
            ' Offsets are character counts. They equal byte offsets because the file is written as
            ' ASCII.
            offs.Add(sb.Length)
            sb.Append((i + 1) & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
        Next
        Dim nXref As Integer = sb.Length
        ' The xref starts with the free entry for object 0, then one 10-digit offset for each
        ' object in order.
        sb.Append("xref" & vbLf & "0 " & (objs.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each o As Integer In offs
            sb.Append(o.ToString("D10") & " 00000 n " & vbLf)
        Next
        ' The trailer names object 1 as Root and object 3 as Info, where the /Title that getinfo
        ' reports lives.
        sb.Append("trailer" & vbLf & "<< /Size " & (objs.Count + 1) & " /Root 1 0 R /Info 3 0 R >>" & vbLf & "startxref" & vbLf & nXref & vbLf & "%%EOF" & vbLf)
        Dim sPath As String = Path.Combine(m_sDir, sName)
        File.WriteAllText(sPath, sb.ToString, System.Text.Encoding.ASCII)
        Return sPath
    End Function

    ''' <summary>
    ''' Runs ABCHelper.exe with MONO_IOMAP=all and returns the exit code and the log's data block.
    ''' </summary>
    Private Function RunHelper(ByRef data As Dictionary(Of String, String), ParamArray args As String()) As Integer
        ' A random log name per run keeps the data blocks of several runs in one test apart.
        Dim sLog As String = Path.Combine(m_sDir, Path.GetRandomFileName() & ".log")
        Dim sExe As String = Path.Combine(Path.GetDirectoryName(GetType(CCmdLineParser).Assembly.Location), "ABCHelper.exe")
        ' Every argument is quoted, so paths with spaces survive, and -log is always appended
        ' last.
        Dim psi As New ProcessStartInfo("mono", """" & sExe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """")) & " ""-log=" & sLog & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            ' Standard output is drained before waiting, so the child cannot block on a full pipe.
            p.StandardOutput.ReadToEnd()
            ' Allows up to 300000 ms, five minutes, before the test fails.
            Assert.True(p.WaitForExit(300000), "ABCHelper did not end")
            data = New Dictionary(Of String, String)
            ' Only lines between the data markers are parsed. The closing marker is checked before
            ' parsing and the opening marker after, so neither marker is taken as a pair. A line
            ' PageCount="3" becomes the key PageCount with the value 3.
            Dim bIn As Boolean = False
            For Each sLine As String In File.ReadAllLines(sLog)
                sLine = sLine.Trim()
                If sLine = "<!--/data-->" Then bIn = False
                If bIn Then data(sLine.Substring(0, sLine.IndexOf("="c))) = sLine.Substring(sLine.IndexOf("="c) + 1).Trim(""""c)
                If sLine = "<!--data-->" Then bIn = True
            Next
            Return p.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' The output of a poppler tool (pdfinfo, pdftotext) run on sFile.
    ''' </summary>
    Private Shared Function Poppler(sTool As String, sFile As String, Optional sArgs As String = "") As String
        ' pdftotext gets "-" as its output file, so the text comes back on standard output.
        Dim psi As New ProcessStartInfo(sTool, sArgs & """" & sFile & """" & If(sTool = "pdftotext", " -", ""))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Using p As Process = Process.Start(psi)
            Dim sOut As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return sOut
        End Using
    End Function

    Private Shared Function PdfPages(sFile As String) As Integer
        Dim sInfo As String = Poppler("pdfinfo", sFile)
        If Not sInfo.Contains("Pages:") Then Return 0
        ' A line such as "Pages:          3" has its first six characters dropped and is trimmed
        ' to 3.
        Return CInt(sInfo.Split(ControlChars.Lf).First(Function(l) l.StartsWith("Pages:")).Substring(6).Trim())
    End Function

    <Fact>
    Public Sub GetInfoReportsPagesSizeAndTitle()
        Dim data As Dictionary(Of String, String) = Nothing
        ' Points are 1/72 inch, so a 612 by 792 first page reports 8.5 by 11.
        Assert.Equal(0, RunHelper(data, "-verb=getinfo", "-src=" & MakePdf("info.pdf", 612, 792, 842, 595, 612, 792)))
        Assert.Equal("0", data("ErrorCode"))
        Assert.Equal("3", data("PageCount"))
        Assert.Equal("8.5", data("FirstPageWidth"))
        Assert.Equal("11", data("FirstPageHeight"))
        Assert.Equal("Test title", data("Title"))
        Assert.Equal("0", data("AttachmentsCount"))
    End Sub

    <Fact>
    Public Sub ConvertToPdfKeepsPagesInRange()
        Dim data As Dictionary(Of String, String) = Nothing
        Dim sOut As String = Path.Combine(m_sDir, "out")
        ' The range 2-3 keeps the 842 by 595 landscape page and the last portrait page.
        Assert.Equal(0, RunHelper(data, "-verb=convert", "-src=" & MakePdf("conv.pdf", 612, 792, 842, 595, 612, 792), "-outdir=" & sOut, "-outfile=result.pdf", "-prange=2-3", "-rotate=" & CInt(AutorotationMode.AutoLandscape)))
        Assert.Equal("2", data("PageCount"))
        Assert.Equal(Path.Combine(sOut, "result.pdf"), data("f1"))
        Assert.Equal(2, PdfPages(data("f1")))
        ' The landscape page stays as it is; the portrait page is turned to landscape.
        Dim sRot As String = Poppler("pdfinfo", data("f1"), "-f 1 -l 2 ")
        Assert.Matches("Page +1 rot: +0\b", sRot)
        Assert.Matches("Page +2 rot: +270\b", sRot)
    End Sub

    <Fact>
    Public Sub ConvertToPngRendersEachPage()
        Dim data As Dictionary(Of String, String) = Nothing
        ' 612 points at 50 dpi is 612/72*50 = 425 pixels wide.
        Assert.Equal(0, RunHelper(data, "-verb=convert", "-src=" & MakePdf("img.pdf", 612, 792, 612, 792), "-outdir=" & m_sDir, "-outfile=img", "-outfmt=png", "-hres=50", "-vres=50", "-maxthreads=2"))
        Assert.Equal("2", data("OutFilesCounter"))
        For Each sKey As String In {"f1", "f2"}
            Using bmp As New Bitmap(data(sKey))
                Assert.Equal(425, bmp.Width)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ConvertToPngKeepsAlphaAndScalesByWidthAlone()
        Dim data As Dictionary(Of String, String) = Nothing
        ' Only the width is given, so the image is scaled to 300 pixels wide. The rgba colour
        ' space must keep an alpha channel.
        Assert.Equal(0, RunHelper(data, "-verb=convert", "-src=" & MakePdf("a.pdf", 612, 792), "-outdir=" & m_sDir, "-outfile=a", "-outfmt=png", "-cs=rgba", "-width=300"))
        Using bmp As New Bitmap(data("f1"))
            Assert.Equal(300, bmp.Width)
            Assert.True(Image.IsAlphaPixelFormat(bmp.PixelFormat))
        End Using
    End Sub

    <Fact>
    Public Sub AppendWithOverwriteKeepsEverySource()
        Dim sList As String = Path.Combine(m_sDir, "list.txt")
        File.WriteAllLines(sList, {MakePdf("a1.pdf", 612, 792, 612, 792), MakePdf("a2.pdf", 612, 792)})
        Dim data As Dictionary(Of String, String) = Nothing
        Dim sOut As String = Path.Combine(m_sDir, "new")
        ' Two pages from a1 and one from a2 should append into one 3-page file, with overwrite
        ' allowed.
        Assert.Equal(0, RunHelper(data, "-verb=convert", "-src=@" & sList, "-outdir=" & sOut, "-outfile=all.pdf", "-multipage=append", "-overwrite=1"))
        Assert.Equal(3, PdfPages(Path.Combine(sOut, "all.pdf")))
    End Sub

    <Fact>
    Public Sub PageRangeHoldsForEveryFile()
        Dim sList As String = Path.Combine(m_sDir, "list.txt")
        File.WriteAllLines(sList, {MakePdf("p1.pdf", 612, 792, 612, 792, 612, 792), MakePdf("p2.pdf", 612, 792, 612, 792, 612, 792)})
        Dim data As Dictionary(Of String, String) = Nothing
        ' With a printer given, each file is split by paper size first.
        Assert.Equal(0, RunHelper(data, "-verb=convert", "-prn=PDF", "-src=@" & sList, "-outdir=" & m_sDir, "-prange=2-3"))
        Assert.Equal("4", data("PageCount"))
        ' A single job with no page in range fails as such.
        Assert.NotEqual(0, RunHelper(data, "-verb=print", "-prn=PDF", "-src=" & MakePdf("p3.pdf", 612, 792), "-prange=5", "-singlejob=1"))
        Assert.Equal(CInt(iRetcode.irc_NoPagesInRange).ToString, data("ErrorCode"))
    End Sub

    <Fact>
    Public Sub ConvertToXpsWritesPackage()
        Dim data As Dictionary(Of String, String) = Nothing
        Assert.Equal(0, RunHelper(data, "-verb=convert", "-src=" & MakePdf("x.pdf", 612, 792), "-outdir=" & m_sDir, "-outfile=x", "-outfmt=xps"))
        Assert.EndsWith(".xps", data("f1"))
        ' An XPS package is a ZIP file, so it starts with the bytes "PK".
        Assert.Equal("PK", System.Text.Encoding.ASCII.GetString(File.ReadAllBytes(data("f1")), 0, 2))
    End Sub

    <Fact>
    Public Sub GetInfoCountsZplLabels()
        Dim sZpl As String = Path.Combine(m_sDir, "labels.zpl")
        ' Each ^XA...^XZ block is one label, so two blocks count as 2 pages.
        File.WriteAllText(sZpl, "^XA^FO50,50^A0N,40,40^FDFirst^FS^XZ" & vbLf & "^XA^FO50,50^FDSecond^FS^XZ" & vbLf)
        Dim data As Dictionary(Of String, String) = Nothing
        Assert.Equal(0, RunHelper(data, "-verb=getinfo", "-src=" & sZpl))
        Assert.Equal("2", data("PageCount"))
    End Sub

    <Fact>
    Public Sub PrintToPdfQueue()
        Dim sPdfDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        ' Files already in the folder are remembered, so only the new print is picked up.
        Dim before As New HashSet(Of String)(If(Directory.Exists(sPdfDir), Directory.GetFiles(sPdfDir), {}))
        Dim data As Dictionary(Of String, String) = Nothing
        Assert.Equal(0, RunHelper(data, "-verb=print", "-prn=PDF", "-src=" & MakePdf("prn.pdf", 612, 792, 792, 612, 612, 792), "-pnfontsize=10", "-pnvertpos=top", "-pnhorpos=left", "-pntemplate=No %PAGENO%"))
        Assert.Equal("3", data("PageCount"))
        Dim sPrinted As String = Nothing
        ' Polls once a second for up to 60 seconds until a new 3-page PDF appears.
        For i As Integer = 1 To 60
            If Directory.Exists(sPdfDir) Then sPrinted = Directory.GetFiles(sPdfDir).FirstOrDefault(Function(f) Not before.Contains(f))
            If Not IsNothing(sPrinted) AndAlso PdfPages(sPrinted) = 3 Then Exit For
            Threading.Thread.Sleep(1000)
        Next
        Assert.Equal(3, PdfPages(sPrinted))
        ' The template "No %PAGENO%" must print the page number, which reads "No 3" on the last
        ' page.
        Assert.Contains("No 3", Poppler("pdftotext", sPrinted))
    End Sub

    <Fact>
    Public Sub FailuresGiveErrorCodes()
        Dim data As Dictionary(Of String, String) = Nothing
        Assert.NotEqual(0, RunHelper(data, "-verb=getinfo", "-src=" & Path.Combine(m_sDir, "missing.pdf")))
        ' A missing source file is expected to give error code 1.
        Assert.Equal("1", data("ErrorCode"))

        Dim sKeys As String = Path.Combine(m_sDir, "wm.txt")
        ' The watermark key file names an image that does not exist.
        File.WriteAllText(sKeys, "ImageFile=" & Path.Combine(m_sDir, "none.png") & vbCrLf)
        Assert.NotEqual(0, RunHelper(data, "-verb=convert", "-src=" & MakePdf("wm.pdf", 612, 792), "-outdir=" & m_sDir, "-watermark=" & sKeys))
        Assert.Equal(CInt(iRetcode.irc_StampFileLoadingFailed).ToString, data("ErrorCode"))

        ' Encrypts a copy with -outpwd, then reads it back with a wrong password and then the
        ' right one.
        Assert.Equal(0, RunHelper(data, "-verb=convert", "-src=" & MakePdf("pwd.pdf", 612, 792), "-outdir=" & m_sDir, "-outfile=enc.pdf", "-outpwd=secret"))
        Dim sEnc As String = data("f1")
        Assert.NotEqual(0, RunHelper(data, "-verb=getinfo", "-src=" & sEnc, "-spwd=wrong"))
        Assert.Equal(CInt(iRetcode.irc_IncorrectPassword).ToString, data("ErrorCode"))
        Assert.Equal(0, RunHelper(data, "-verb=getinfo", "-src=" & sEnc, "-spwd=secret"))
        Assert.Equal("1", data("PageCount"))
        ' Bad arguments end with an error code too.
        Assert.NotEqual(0, RunHelper(data, "-verb=getinfo", "-src=" & sEnc, "-copies=0"))
    End Sub

    <Fact>
    Public Sub CmdLineParserReadsNamedValues()
        ' Names match case-insensitively: -SRC is found as -src and -n as -N. The value is split
        ' at the first "=", so C:\a=b.pdf stays whole. A bare -xps counts as True.
        Dim p As New CCmdLineParser({"ABCHelper.exe", "-SRC=C:\a=b.pdf", "-xps", "-n=12", "-d=1.5", "-b=no", "-c=FF8000", "-pos=Top", "-bad=maybe"})
        Assert.Equal("C:\a=b.pdf", p.GetFeatureValue("-src", ""))
        Assert.Equal("dflt", p.GetFeatureValue("-dst", "dflt"))
        Assert.Equal(12, p.GetIntegerFeatureValue("-N", 1))
        ' 1.5 is not an integer, so the default 7 comes back.
        Assert.Equal(7, p.GetIntegerFeatureValue("-d", 7))
        Assert.Equal(1.5, p.GetDoubleFeatureValue("-d", 0))
        Assert.True(p.GetBooleanFeatureValue("-xps", False))
        Assert.False(p.GetBooleanFeatureValue("-b", True))
        ' "maybe" is no boolean, so the default is returned.
        Assert.True(p.GetBooleanFeatureValue("-bad", True))
        ' The hex value FF8000 is read as red 255, green 128, blue 0.
        Assert.Equal(Color.FromArgb(255, 128, 0).ToArgb, p.GetColorFeatureValue("-c", Color.Black).ToArgb)
        Assert.Equal(Color.Red, p.GetColorFeatureValue("-none", Color.Red))
        Assert.Equal(Position.top, p.GetPositionFeatureValue("-pos", "bottom"))
        Assert.Equal(Position.bottom, p.GetPositionFeatureValue("-none", "bottom"))
        ' The command line is rebuilt from every argument except the executable.
        Assert.Equal("-SRC=C:\a=b.pdf -xps -n=12 -d=1.5 -b=no -c=FF8000 -pos=Top -bad=maybe", p.GetCommandLine())
        Assert.Equal("x", CCmdLineParser.StrToValue("", "x"))
    End Sub

    <Fact>
    Public Sub RangesCollectionParsesItems()
        Dim rc As New CRangesCollection
        ' Gives three items: 1-3, 5 and 8 with an open end, which is stored as -1.
        rc.Add("1-3, 5,8-")
        Assert.Equal(3, rc.GetItemsQuantity)
        Assert.Equal(8, rc.GeItem(2).m_nFirst)
        Assert.Equal(-1, rc.GeItem(2).m_nLast)
        Assert.True(rc.IsItemInCollection(5))
        Assert.False(rc.IsItemInCollection(4))
        ' 100 falls within the open range 8-.
        Assert.True(rc.IsItemInCollection(100))
        ' The open range 8- clipped to 1-10 gives 8-10. The range 1-3 does not meet 4-9, so the
        ' result is Nothing.
        Dim r As CRange = rc.GeItem(2).IntersectionWith(New CRange(1, 10))
        Assert.Equal({8, 10}, {r.m_nFirst, r.m_nLast})
        Assert.Null(rc.GeItem(0).IntersectionWith(New CRange(4, 9)))
        rc.Clear()
        rc.Add("all")
        ' "all" becomes one range from 0 with an open end.
        Assert.Equal({0, -1}, {rc.GeItem(0).m_nFirst, rc.GeItem(0).m_nLast})
    End Sub

    <Fact>
    Public Sub FileToolsSplitAndMakeUniqueNames()
        ' Both backslash and slash separate folders.
        Assert.Equal("a.pdf", CFileTools2.GetFileNameExt("C:\d\a.pdf"))
        Assert.Equal("a.pdf", CFileTools2.GetFileNameExt("/tmp/d/a.pdf"))
        Assert.Equal("/tmp/d", CFileTools2.GetFileDirectory("/tmp/d/a.pdf"))
        Assert.Null(CFileTools2.GetFileDirectory("a.pdf"))
        Dim sFile As String = Path.Combine(m_sDir, "sub", "a.b.pdf")
        ' The first call returns the free name and must leave a file there: the second call gets "
        ' (1)" before the extension, and the copy below reads from sFile.
        Assert.Equal(sFile, CFileTools2.CreateUnicueFileName(sFile))
        Assert.Equal(Path.Combine(m_sDir, "sub", "a.b (1).pdf"), CFileTools2.CreateUnicueFileName(sFile))
        ' Existence, copy and removal go through the long-path kernel32 calls.
        Dim sMissing As String = Path.Combine(m_sDir, "none.pdf")
        Dim sCopy As String = Path.Combine(m_sDir, "copy.pdf")
        Assert.False(CFileTools2.IsFileExists(sMissing))
        Assert.False(CFileTools2.CopyFile(sMissing, sCopy))
        Assert.True(CFileTools2.CopyFile(sFile, sCopy))
        Assert.True(CFileTools2.IsFileExists(sCopy))
        Assert.True(CFileTools2.RemoveFile(sCopy))
        Assert.False(File.Exists(sCopy))
        ' Removing a file that does not exist still reports True.
        Assert.True(CFileTools2.RemoveFile(sMissing))
        ' Names without an extension, also in a folder whose name has a dot.
        Assert.Equal("", CFileTools2.GetFileExt("/tmp/d.x/a"))
        Assert.False(CFileTools2.IsFileNameTooLong("a"))
        Assert.False(CFileTools2.IsFileNameTooLong("/tmp/a"))
        Dim sNoExt As String = Path.Combine(m_sDir, "d.x", "a")
        Assert.Equal(sNoExt, CFileTools2.CreateUnicueFileName(sNoExt))
        Assert.Equal(sNoExt & " (1)", CFileTools2.CreateUnicueFileName(sNoExt))
    End Sub

    <Fact>
    Public Sub PageMetrixRotatesAndScales()
        ' The remainder is folded into a signed range, so 270 becomes -90. A zero divisor gives 0.
        Assert.Equal(-90, CUtilites.DivRemainder(270, 360))
        Assert.Equal(180, CUtilites.DivRemainder(180, 360))
        Assert.Equal(0, CUtilites.DivRemainder(5, 0))
        ' A landscape page on portrait paper turns by -90 and fills it.
        Dim pm As CPageMetrix = CUtilites.GetPrnPageMetrix(1100, 850, 0, 0, 0, 0, 850, 1100, True, 0, True, PagePreprocessingMode.GDI, 0)
        Assert.Equal(-90.0, pm.m_RotAngle)
        Assert.Equal(New RectangleF(0, 0, 1100, 850), pm.m_docRect)
        ' Fit enlarges to the drawing area and centres within the margins.
        pm = CUtilites.GetPrnPageMetrix(425, 550, 25, 25, 25, 25, 850, 1100, False, 1, True, PagePreprocessingMode.GDI, 0)
        Assert.Equal(0.0, pm.m_RotAngle)
        Assert.Equal(800.0F, pm.m_docRect.Width, 2)
        Assert.Equal(0.0F, pm.m_docRect.X, 2)
        Assert.Equal(New RectangleF(0, 0, 800, 1050), pm.m_pageRect)
    End Sub

    <Fact>
    Public Sub PageFormatIsNearestOrNextLarger()
        Dim hv As New CHelperVariables()
        hv.m_PD = New PrintDocument()
        hv.m_PaperSizes = New List(Of PaperSize) From {New PaperSize("A4", 827, 1169), New PaperSize("Letter", 850, 1100), New PaperSize("Legal", 850, 1400)}
        ' The 1100 by 850 size maps to Letter, and so does 600 by 800.
        Assert.Equal("Letter", hv.DeterminatePageFormat(1100, 850).PaperName)
        Assert.Equal("Letter", hv.DeterminatePageFormat(600, 800).PaperName)
        ' 822 by 1165 lies just under A4's 827 by 1169 and maps to A4.
        Assert.Equal("A4", hv.DeterminatePageFormat(822, 1165).PaperName)
        ' Removes the helper folder of the CHelperVariables instance, so the test leaves nothing
        ' behind.
        CFileTools2.RemoveFolder(hv.m_sHelperFolder)
    End Sub

    <Fact>
    Public Sub WatermarkKeyFileIsParsed()
        Dim sKeys As String = Path.Combine(m_sDir, "keys.txt")
        ' The spaces around "=" are trimmed. ScaleMode 5 should fall back to 2, BGAlpha 300 to 0,
        ' and the missing HorPosition to center.
        File.WriteAllText(sKeys, "ImageFile = C:\stamp.png" & vbCrLf & "ScaleMode=5" & vbCrLf & "VertPosition=top" & vbCrLf & "PagesRange=2-" & vbCrLf & "BGAlpha=300" & vbCrLf & "WMMethod=overdraw" & vbCrLf)
        Dim wm As New CWatermark(sKeys)
        Assert.Equal("C:\stamp.png", wm.m_sImageFile)
        Assert.Equal(2, wm.m_nScaleMode)
        Assert.Equal(Position.top, wm.m_nVertPosition)
        Assert.Equal(Position.center, wm.m_nHorPosition)
        Assert.False(wm.m_PagesRange.IsItemInCollection(1))
        Assert.True(wm.m_PagesRange.IsItemInCollection(9))
        Assert.Equal(0, wm.m_nBGAlpha)
        Assert.Equal(EWMMethod.Overdraw, wm.m_nEWMMethod)
        Assert.Equal(SizeMeasure.Pixels, wm.m_nOffsetMeasure)
        Assert.False(wm.m_bFillBackground)
        File.WriteAllText(sKeys, "ScaleMode=1")
        ' A valid scale mode such as 1 is kept as given.
        Assert.Equal(1, New CWatermark(sKeys).m_nScaleMode)
    End Sub

End Class
