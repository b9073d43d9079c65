' Shared by the host stand-ins (not itself a stand-in): reads a document's pages from the file the way
' a host would count them, and writes pages out as PDF (PDFsharp), XPS (the ABCpdf10 stand-in) or a
' minimal docx/xlsx/pptx package.
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Xml.Linq
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

''' <summary>
''' One page (or worksheet) of a document: its name (worksheets only) and its text.
''' </summary>
Public Class CHostPage
    Public sName As String
    Public sText As String
    Public Sub New(ByVal sName As String, ByVal sText As String)
        Me.sName = sName
        Me.sText = sText
    End Sub
End Class

''' <summary>
''' The Pages collection of the hosts that only count pages.
''' </summary>
Public Class CHostPageCollection
    ''' <summary>
    ''' Only Count is kept here; the hosts' own Pages collections also hand out each page.
    ''' </summary>
    Public ReadOnly Property Count As Integer
    Friend Sub New(ByVal nCount As Integer)
        Count = nCount
    End Sub
End Class

''' <summary>
''' A document of the hosts that only count pages (Publisher, Visio).
''' </summary>
Public Class CHostPagedDocument
    Public ReadOnly Property Pages As CHostPageCollection
    Friend Sub New(ByVal nPages As Integer)
        Pages = New CHostPageCollection(nPages)
    End Sub
    ''' <summary>
    ''' Does nothing here, where Publisher and Visio close the document.
    ''' </summary>
    Public Sub Close()
    End Sub
End Class

Public Class CHostDocument

    ''' <summary>
    ''' OOXML and ODF packages by the counts they record; mail (.eml, .mht) by its body; any other
    ''' file as its text split on form feeds. Throws when the file can't be read.
    ''' </summary>
    Public Shared Function ReadPages(ByVal sFile As String, Optional ByVal nCodePage As Integer = -1) As List(Of CHostPage)
        If Not File.Exists(sFile) Then Throw New FileNotFoundException("Could not find file '" & sFile & "'.", sFile)
        Dim sExt As String = Path.GetExtension(sFile).ToLower()
        Select Case sExt
            Case ".docx", ".docm", ".xlsx", ".xlsm", ".pptx", ".pptm", ".vsdx", ".odt", ".ods", ".odp", ".odg", ".odf"
                Using oZip As ZipArchive = ZipFile.OpenRead(sFile)
                    Return ReadPackage(oZip, sExt)
                End Using
            Case ".eml", ".mht", ".mhtml"
                Dim oMessage As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(sFile)
                Dim sText As String = oMessage.TextBody
                If IsNothing(sText) Then sText = HtmlToText(If(oMessage.HtmlBody, ""))
                Return SplitText(sText)
        End Select
        Dim oEncoding As Text.Encoding = If(nCodePage > 0, Text.Encoding.GetEncoding(nCodePage), Text.Encoding.UTF8)
        Return SplitText(File.ReadAllText(sFile, oEncoding))
    End Function

    Public Shared Function SplitText(ByVal sText As String) As List(Of CHostPage)
        Dim lst As New List(Of CHostPage)
        For Each sPart As String In sText.Split(ControlChars.FormFeed)
            lst.Add(New CHostPage("Sheet" & (lst.Count + 1), sPart))
        Next
        Return lst
    End Function

    Public Shared Function JoinText(ByVal lstPages As List(Of CHostPage)) As String
        Return String.Join(ControlChars.FormFeed, lstPages.Select(Function(p) p.sText))
    End Function

    Friend Shared Function HtmlToText(ByVal sHtml As String) As String
        Dim s As String = Text.RegularExpressions.Regex.Replace(sHtml, "<(br|/p|/div|/tr)[^>]*>", vbCrLf, Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Replace(s, "<[^>]*>", ""))
    End Function

    Private Shared Function Part(ByVal oZip As ZipArchive, ByVal sName As String) As XDocument
        Dim oEntry As ZipArchiveEntry = oZip.GetEntry(sName)
        If IsNothing(oEntry) Then Throw New InvalidDataException("The package has no part '" & sName & "'.")
        Using s As Stream = oEntry.Open()
            Return XDocument.Load(s)
        End Using
    End Function

    Private Shared Function Named(ByVal x As XContainer, ByVal sLocalName As String) As IEnumerable(Of XElement)
        Return x.Descendants().Where(Function(e) e.Name.LocalName = sLocalName)
    End Function

    Private Shared Function Attr(ByVal e As XElement, ByVal sLocalName As String) As String
        Dim a As XAttribute = e.Attributes().FirstOrDefault(Function(x) x.Name.LocalName = sLocalName)
        Return If(IsNothing(a), Nothing, a.Value)
    End Function

    Private Shared Function Paragraphs(ByVal x As XContainer, ByVal sParagraph As String) As String
        Return String.Join(vbCrLf, Named(x, sParagraph).Select(Function(p) String.Concat(Named(p, "t").Select(Function(t) t.Value))))
    End Function

    ''' <summary>
    ''' n pages: the parts found first, the rest empty; parts beyond n join the last page.
    ''' </summary>
    Private Shared Function Fit(ByVal lstTexts As List(Of String), ByVal n As Integer) As List(Of CHostPage)
        Dim lst As New List(Of CHostPage)
        For i As Integer = 0 To n - 1
            Dim sText As String = If(i < lstTexts.Count, lstTexts(i), "")
            If i = n - 1 AndAlso lstTexts.Count > n Then sText = String.Join(vbCrLf, lstTexts.Skip(i))
            lst.Add(New CHostPage("Sheet" & (i + 1), sText))
        Next
        Return lst
    End Function

    Private Shared Function ReadPackage(ByVal oZip As ZipArchive, ByVal sExt As String) As List(Of CHostPage)
        Select Case sExt
            Case ".docx", ".docm"
                ' The page count is the one app.xml recorded at the last save; Word lays the
                ' document out again when it opens it, so its count can differ.
                Dim nPages As Integer = CInt(Named(Part(oZip, "docProps/app.xml"), "Pages").First().Value)
                Dim lstTexts As New List(Of String) From {""}
                For Each p As XElement In Named(Part(oZip, "word/document.xml"), "p")
                    For Each e As XElement In p.Descendants()
                        If e.Name.LocalName = "t" Then lstTexts(lstTexts.Count - 1) &= e.Value
                        If e.Name.LocalName = "br" AndAlso Attr(e, "type") = "page" Then lstTexts.Add("")
                    Next
                    lstTexts(lstTexts.Count - 1) &= vbCrLf
                Next
                Return Fit(lstTexts, nPages)
            Case ".pptx", ".pptm"
                ' Slides are taken in the order of the numbers in their file names, where
                ' PowerPoint follows the slide list in ppt/presentation.xml.
                Dim lstSlides = oZip.Entries.Where(Function(e) Text.RegularExpressions.Regex.IsMatch(e.FullName, "^ppt/slides/slide\d+\.xml$")) _
                    .OrderBy(Function(e) CInt(Text.RegularExpressions.Regex.Match(e.Name, "\d+").Value))
                Return lstSlides.Select(Function(e) New CHostPage(Nothing, Paragraphs(Part(oZip, e.FullName), "p"))).ToList()
            Case ".xlsx", ".xlsm"
                Dim lstShared As List(Of String) = New List(Of String)
                If Not IsNothing(oZip.GetEntry("xl/sharedStrings.xml")) Then
                    lstShared = Named(Part(oZip, "xl/sharedStrings.xml"), "si").Select(Function(si) String.Concat(Named(si, "t").Select(Function(t) t.Value))).ToList()
                End If
                Dim oRels As XDocument = Part(oZip, "xl/_rels/workbook.xml.rels")
                Dim lst As New List(Of CHostPage)
                For Each oSheet As XElement In Named(Part(oZip, "xl/workbook.xml"), "sheet")
                    Dim sId As String = Attr(oSheet, "id")
                    Dim sTarget As String = Attr(Named(oRels, "Relationship").First(Function(r) Attr(r, "Id") = sId), "Target")
                    Dim oWs As XDocument = Part(oZip, If(sTarget.StartsWith("/"), sTarget.Substring(1), "xl/" & sTarget))
                    Dim sText As String = String.Join(vbCrLf, Named(oWs, "row").Select(Function(r) String.Join(vbTab, Named(r, "c").Select( _
                        Function(c) If(Attr(c, "t") = "s", lstShared(CInt(Named(c, "v").First().Value)), String.Concat(Named(c, "t").Concat(Named(c, "v")).Select(Function(t) t.Value)))))))
                    lst.Add(New CHostPage(Attr(oSheet, "name"), sText))
                Next
                Return lst
            Case ".vsdx"
                Return Fit(New List(Of String), Named(Part(oZip, "visio/pages/pages.xml"), "Page").Count())
            Case Else ' ODF
                ' As with docx, the count is the one meta.xml recorded at the last save, not one
                ' from laying the document out again.
                Dim oStats As XElement = Named(Part(oZip, "meta.xml"), "document-statistic").FirstOrDefault()
                Dim sCount As String = If(IsNothing(oStats), Nothing, Attr(oStats, "page-count"))
                If IsNothing(sCount) Then Throw New InvalidDataException("meta.xml records no page count.")
                ' ODF paragraphs and headings hold their text themselves (in spans, not in <t> elements).
                Dim sText As String = String.Join(vbCrLf, Part(oZip, "content.xml").Descendants().Where(Function(e) e.Name.LocalName = "p" OrElse e.Name.LocalName = "h").Select(Function(e) e.Value))
                Return Fit(New List(Of String) From {sText}, CInt(sCount))
        End Select
    End Function

    ''' <summary>
    ''' The ODF media type of a package ("application/vnd.oasis.opendocument.text", ...); Nothing
    ''' for any other file.
    ''' </summary>
    Public Shared Function OdfMediaType(ByVal sFile As String) As String
        Try
            Using oZip As ZipArchive = ZipFile.OpenRead(sFile)
                Using r As New StreamReader(oZip.GetEntry("mimetype").Open())
                    Return r.ReadToEnd().Trim()
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The 0-based worksheet tab that xl/workbook.xml records as active (workbookView activeTab);
    ''' 0 when it records none and for any other file.
    ''' </summary>
    Public Shared Function ActiveTab(ByVal sFile As String) As Integer
        Try
            Using oZip As ZipArchive = ZipFile.OpenRead(sFile)
                Dim oView As XElement = Named(Part(oZip, "xl/workbook.xml"), "workbookView").FirstOrDefault()
                Return If(IsNothing(oView) OrElse IsNothing(Attr(oView, "activeTab")), 0, CInt(Attr(oView, "activeTab")))
            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function

    '
    '	Writers..
    '
    ''' <summary>
    ''' One PDF page per page, its text drawn from the top; PDF/A when bPdfA.
    ''' </summary>
    Public Shared Sub WritePdf(ByVal lstPages As List(Of CHostPage), ByVal sFile As String, Optional ByVal bPdfA As Boolean = False)
        WebSupergoo.ABCpdf10.DejaVuFontResolver.Install()
        Using pdf As New PdfDocument()
            ' PDF/A here is tagged, so its text goes into paragraphs of a structure tree.
            Dim oStructure As PdfSharp.UniversalAccessibility.StructureBuilder = Nothing
            If bPdfA Then
                pdf.SetPdfA()
                oStructure = PdfSharp.UniversalAccessibility.UAManager.ForDocument(pdf).StructureBuilder
                oStructure.BeginElement(PdfSharp.UniversalAccessibility.PdfGroupingElementTag.Document)
            End If
            Dim oFont As New XFont("DejaVu Sans", 10)
            For Each oPage As CHostPage In lstPages
                Dim page As PdfPage = pdf.AddPage()
                ' Graphics that draw nothing leave an empty flate stream readers reject: such a page gets no content.
                If oPage.sText.Trim().Length = 0 Then Continue For
                Using gfx As XGraphics = XGraphics.FromPdfPage(page)
                    Dim y As Double = 50
                    For Each sLine As String In oPage.sText.Replace(vbCr, "").Replace(vbTab, "    ").Split(ControlChars.Lf)
                        ' Lines below the bottom margin are dropped rather than carried onto a
                        ' further page, as a host's own print would do.
                        If y > page.Height.Point - 50 Then Exit For
                        If sLine.Trim().Length > 0 Then
                            If bPdfA Then oStructure.BeginElement(PdfSharp.UniversalAccessibility.PdfBlockLevelElementTag.Paragraph)
                            gfx.DrawString(sLine, oFont, XBrushes.Black, 50, y)
                            If bPdfA Then oStructure.End()
                        End If
                        y += 12
                    Next
                End Using
            Next
            If bPdfA Then oStructure.End()
            pdf.Save(sFile)
        End Using
    End Sub

    ''' <summary>
    ''' Writes the pages as PDF and has the ABCpdf10 stand-in save that as XPS.
    ''' </summary>
    Public Shared Sub WriteXps(ByVal lstPages As List(Of CHostPage), ByVal sFile As String)
        Dim sPdf As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".pdf")
        Try
            WritePdf(lstPages, sPdf)
            Using oDoc As New WebSupergoo.ABCpdf10.Doc()
                oDoc.Read(sPdf, New WebSupergoo.ABCpdf10.XReadOptions())
                oDoc.Save(sFile)
            End Using
        Finally
            File.Delete(sPdf)
        End Try
    End Sub

    Private Shared Sub WriteZip(ByVal sFile As String, ByVal sTypes As String, ByVal sMainPart As String, ByVal parts As Dictionary(Of String, XElement))
        Dim oRel As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
        parts("[Content_Types].xml") = XElement.Parse("<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/>" & sTypes & "</Types>")
        parts("_rels/.rels") = New XElement(oRel + "Relationships", New XElement(oRel + "Relationship", New XAttribute("Id", "rId1"), _
            New XAttribute("Type", "http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"), New XAttribute("Target", sMainPart)))
        Using oZip As ZipArchive = ZipFile.Open(sFile, ZipArchiveMode.Create)
            For Each kv In parts
                Using s As Stream = oZip.CreateEntry(kv.Key).Open()
                    kv.Value.Save(s)
                End Using
            Next
        End Using
    End Sub

    Private Shared Function Rels(ByVal sType As String, ByVal lstTargets As IEnumerable(Of String)) As XElement
        Dim oRel As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
        Return New XElement(oRel + "Relationships", lstTargets.Select(Function(t, i) New XElement(oRel + "Relationship", New XAttribute("Id", "rId" & (i + 1)), _
            New XAttribute("Type", "http://schemas.openxmlformats.org/officeDocument/2006/relationships/" & sType), New XAttribute("Target", t))))
    End Function

    Private Shared Function Lines(ByVal sText As String) As String()
        Return sText.Replace(vbCr, "").Split(ControlChars.Lf)
    End Function

    Public Shared Sub WriteDocx(ByVal lstPages As List(Of CHostPage), ByVal sFile As String)
        Dim w As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
        Dim oBody As New XElement(w + "body")
        For i As Integer = 0 To lstPages.Count - 1
            If i > 0 Then oBody.Add(New XElement(w + "p", New XElement(w + "r", New XElement(w + "br", New XAttribute(w + "type", "page")))))
            For Each sLine As String In Lines(lstPages(i).sText)
                oBody.Add(New XElement(w + "p", New XElement(w + "r", New XElement(w + "t", New XAttribute(XNamespace.Xml + "space", "preserve"), sLine))))
            Next
        Next
        Dim ep As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/extended-properties"
        WriteZip(sFile, "<Override PartName=""/word/document.xml"" ContentType=""application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml""/>" & _
            "<Override PartName=""/docProps/app.xml"" ContentType=""application/vnd.openxmlformats-officedocument.extended-properties+xml""/>", "word/document.xml", _
            New Dictionary(Of String, XElement) From {{"word/document.xml", New XElement(w + "document", oBody)}, _
            {"docProps/app.xml", New XElement(ep + "Properties", New XElement(ep + "Pages", lstPages.Count))}})
    End Sub

    Public Shared Sub WriteXlsx(ByVal lstSheets As List(Of CHostPage), ByVal sFile As String)
        Dim x As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim r As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Dim parts As New Dictionary(Of String, XElement)
        Dim sTypes As String = "<Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/>"
        For i As Integer = 1 To lstSheets.Count
            parts("xl/worksheets/sheet" & i & ".xml") = New XElement(x + "worksheet", New XElement(x + "sheetData", Lines(lstSheets(i - 1).sText).Select( _
                Function(sLine) New XElement(x + "row", sLine.Split(ControlChars.Tab).Select(Function(sCell) New XElement(x + "c", New XAttribute("t", "inlineStr"), _
                    New XElement(x + "is", New XElement(x + "t", New XAttribute(XNamespace.Xml + "space", "preserve"), sCell))))))))
            sTypes &= "<Override PartName=""/xl/worksheets/sheet" & i & ".xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/>"
        Next
        parts("xl/workbook.xml") = New XElement(x + "workbook", New XAttribute(XNamespace.Xmlns + "r", r.NamespaceName), New XElement(x + "sheets", lstSheets.Select( _
            Function(s, i) New XElement(x + "sheet", New XAttribute("name", s.sName), New XAttribute("sheetId", i + 1), New XAttribute(r + "id", "rId" & (i + 1))))))
        parts("xl/_rels/workbook.xml.rels") = Rels("worksheet", lstSheets.Select(Function(s, i) "worksheets/sheet" & (i + 1) & ".xml"))
        WriteZip(sFile, sTypes, "xl/workbook.xml", parts)
    End Sub

    Public Shared Sub WritePptx(ByVal lstSlides As List(Of CHostPage), ByVal sFile As String)
        Dim p As XNamespace = "http://schemas.openxmlformats.org/presentationml/2006/main"
        Dim a As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/main"
        Dim r As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Dim parts As New Dictionary(Of String, XElement)
        Dim sTypes As String = "<Override PartName=""/ppt/presentation.xml"" ContentType=""application/vnd.openxmlformats-officedocument.presentationml.presentation.main+xml""/>"
        For i As Integer = 1 To lstSlides.Count
            parts("ppt/slides/slide" & i & ".xml") = New XElement(p + "sld", New XAttribute(XNamespace.Xmlns + "a", a.NamespaceName), New XElement(p + "cSld", New XElement(p + "spTree", _
                New XElement(p + "sp", New XElement(p + "txBody", New XElement(a + "bodyPr"), Lines(lstSlides(i - 1).sText).Select(Function(s) New XElement(a + "p", New XElement(a + "r", New XElement(a + "t", s)))))))))
            sTypes &= "<Override PartName=""/ppt/slides/slide" & i & ".xml"" ContentType=""application/vnd.openxmlformats-officedocument.presentationml.slide+xml""/>"
        Next
        parts("ppt/presentation.xml") = New XElement(p + "presentation", New XAttribute(XNamespace.Xmlns + "r", r.NamespaceName), New XElement(p + "sldIdLst", lstSlides.Select( _
            Function(s, i) New XElement(p + "sldId", New XAttribute("id", 256 + i), New XAttribute(r + "id", "rId" & (i + 1))))))
        parts("ppt/_rels/presentation.xml.rels") = Rels("slide", lstSlides.Select(Function(s, i) "slides/slide" & (i + 1) & ".xml"))
        WriteZip(sFile, sTypes, "ppt/presentation.xml", parts)
    End Sub

    ''' <summary>
    ''' Late-bound calls pass omitted arguments as Missing; this tells them from given ones.
    ''' </summary>
    Public Shared Function IsGiven(ByVal arg As Object) As Boolean
        Return Not (IsNothing(arg) OrElse TypeOf arg Is Reflection.Missing)
    End Function
End Class
