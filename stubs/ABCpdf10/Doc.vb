' Stand-in for the commercial PDF engine WebSupergoo.ABCpdf10: the Doc class, a PDF document read,
' built and written with PDFsharp (PDFsharp saves a document only once, so the live document is
' written by WriteRaw and every real save goes through a fresh copy read back from those bytes).
' Contract with XRendering: Doc provides Rendering (one XRendering(Me)), Friend GetPdfBytes() (the
' document as unencrypted PDF bytes), Friend ReplacePageWithImage(nPageNumber, bmp) and uses
' XImage.GetBitmap(), Width, Height, HRes, VRes. Save(".xps") calls XpsWriter.Save(Me, sPath).
Imports System.Globalization
Imports System.IO
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports PdfSharp.Pdf.Advanced
Imports PD = PdfSharp.Drawing
Imports SD = System.Drawing
Imports WebSupergoo.ABCpdf10.Objects.IndirectObject

Namespace WebSupergoo.ABCpdf10

    Public Class Doc
        Implements IDisposable

        Friend Pdf As PdfDocument
        ''' <summary>The file as read, for signature checks.</summary>
        Friend m_FileBytes As Byte()
        Private m_nPageNumber As Integer = 0
        Private ReadOnly m_MediaBox As XRect = XRect.FromLbwh(0, 0, 612, 792)
        Private ReadOnly m_CropBox As New XRect()
        Private ReadOnly m_Rect As XRect = XRect.FromLbwh(0, 0, 612, 792)
        Private m_Rendering As XRendering
        Private ReadOnly m_Settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Images added by AddImageObject, by the id it returned, for AddImageCopy.</summary>
        Private ReadOnly m_Images As New Dictionary(Of Integer, PD.XImage)
        ''' <summary>The last image added under each id by any Doc (callers keep ids from one document for the next).</summary>
        Private Shared ReadOnly s_Images As New Dictionary(Of Integer, PD.XImage)
        ''' <summary>HTML text still to lay out, by chain id.</summary>
        Private ReadOnly m_Chains As New Dictionary(Of Integer, List(Of String))
        Private m_nNextChainID As Integer = 1000000
        ''' <summary>Changes on every edit, so a cached import copy (m_Form) is known to be stale.</summary>
        Private m_nVersion As Integer = 0
        Private m_Form As PD.XPdfForm
        Private m_nFormVersion As Integer = -1

        Public Sub New()
            DejaVuFontResolver.Install()
            Pdf = New PdfDocument()
            m_CropBox.m_OnChange = AddressOf CropBoxChanged
        End Sub

        ''' <summary>
        ''' Reads a PDF file, or imports another format through DocImport. A wrong or missing password
        ''' throws "PDF password is incorrect."; files that can't be read or imported throw.
        ''' </summary>
        Public Sub Read(ByVal sPath As String, ByVal xr As XReadOptions)
            Dim data As Byte() = File.ReadAllBytes(sPath)
            Dim nHead As Integer = Math.Min(data.Length, 1024)
            If System.Text.Encoding.ASCII.GetString(data, 0, nHead).IndexOf("%PDF-", StringComparison.Ordinal) < 0 Then data = DocImport.ToPdf(sPath)
            Dim sPassword As String = If(xr Is Nothing OrElse String.IsNullOrEmpty(xr.Password), Nothing, xr.Password)
            Dim doc As PdfDocument
            Try
                doc = PdfReader.Open(New MemoryStream(data), sPassword, PdfDocumentOpenMode.Modify)
            Catch ex As PdfReaderException When ex.Message.Contains("owner password is required")
                ' Opened with the user password only: pages and Info are copied into a new document.
                doc = CopyOfImport(PdfReader.Open(New MemoryStream(data), sPassword, PdfDocumentOpenMode.Import))
            Catch ex As PdfReaderException When ex.Message.Contains("password is required") OrElse ex.Message.Contains("password is invalid")
                Throw New Exception("PDF password is incorrect.")
            End Try
            ' PDFsharp stamps /ModDate when it opens for modification; the file's own value is put back.
            Dim info As PdfDocumentInformation = PdfReader.Open(New MemoryStream(data), sPassword, PdfDocumentOpenMode.Import).Info
            If info.Elements.ContainsKey("/ModDate") Then doc.Info.Elements("/ModDate") = info.Elements("/ModDate") Else doc.Info.Elements.Remove("/ModDate")
            Clear()
            Pdf = doc
            m_FileBytes = data
            If PageCount > 0 Then PageNumber = 1
            m_Rect.SetRect(m_MediaBox)
        End Sub

        Private Shared Function CopyOfImport(ByVal src As PdfDocument) As PdfDocument
            Dim doc As New PdfDocument()
            For Each p As PdfPage In src.Pages
                doc.AddPage(p)
            Next
            For Each kv In src.Info.Elements
                If TypeOf kv.Value Is PdfString Then doc.Info.Elements(kv.Key) = kv.Value
            Next
            Return doc
        End Function

        Public ReadOnly Property PageCount As Integer
            Get
                Return Pdf.PageCount
            End Get
        End Property

        ''' <summary>1-based number of the current page, 0 when there is none.</summary>
        Public Property PageNumber As Integer
            Get
                Return m_nPageNumber
            End Get
            Set(value As Integer)
                If value < 1 OrElse value > PageCount Then Throw New ArgumentOutOfRangeException("PageNumber", "No page " & value & " in a document of " & PageCount & " pages.")
                m_nPageNumber = value
                Dim pg As PdfPage = CurrentPage
                Dim mb As PdfRectangle = pg.MediaBox
                m_MediaBox.SetSides(mb.X1, mb.Y1, mb.X2, mb.Y2, False)
                Dim cb As PdfRectangle = If(pg.HasCropBox, pg.CropBox, mb)
                m_CropBox.SetSides(cb.X1, cb.Y1, cb.X2, cb.Y2, False)
            End Set
        End Property

        Friend ReadOnly Property CurrentPage As PdfPage
            Get
                If m_nPageNumber < 1 OrElse m_nPageNumber > PageCount Then Throw New InvalidOperationException("The document has no current page.")
                Return Pdf.Pages(m_nPageNumber - 1)
            End Get
        End Property

        ''' <summary>Object id of the current page (0 when there is none); set it to a page's id to make that page current.</summary>
        Public Property Page As Integer
            Get
                If m_nPageNumber < 1 Then Return 0
                Return CurrentPage.Reference.ObjectNumber
            End Get
            Set(value As Integer)
                For i As Integer = 0 To PageCount - 1
                    If Pdf.Pages(i).Reference.ObjectNumber = value Then
                        PageNumber = i + 1
                        Return
                    End If
                Next
                Throw New ArgumentException("Object " & value & " is not a page of this document.")
            End Set
        End Property

        Public ReadOnly Property Root As Integer
            Get
                Return Pdf.Internals.Catalog.Reference.ObjectNumber
            End Get
        End Property

        ''' <summary>The current page's media box; set before AddPage, it is the size of the new page.</summary>
        Public ReadOnly Property MediaBox As XRect
            Get
                Return m_MediaBox
            End Get
        End Property

        ''' <summary>The current page's crop box; changing it changes the page.</summary>
        Public ReadOnly Property CropBox As XRect
            Get
                Return m_CropBox
            End Get
        End Property

        Private Sub CropBoxChanged(ByVal r As XRect)
            If m_nPageNumber < 1 Then Return
            CurrentPage.CropBox = New PdfRectangle(New PD.XPoint(r.Left, r.Bottom), New PD.XPoint(r.Right, r.Top))
            Touch()
        End Sub

        ''' <summary>Where the next drawing goes.</summary>
        Public ReadOnly Property Rect As XRect
            Get
                Return m_Rect
            End Get
        End Property

        Public ReadOnly Property Rendering As XRendering
            Get
                If m_Rendering Is Nothing Then m_Rendering = New XRendering(Me)
                Return m_Rendering
            End Get
        End Property

        Public ReadOnly Property HtmlOptions As New XHtmlOptions()
        Public ReadOnly Property Color As New XColor()
        Public Property FontSize As Double = 10
        Public ReadOnly Property TextStyle As New XTextStyle()
        Public ReadOnly Property Transform As New XTransform()
        Public ReadOnly Property Encryption As New XEncryption()
        Public ReadOnly Property SaveOptions As New XSaveOptions()

        Public ReadOnly Property ObjectSoup As ObjectSoup
            Get
                Return New ObjectSoup(Me)
            End Get
        End Property

        Public ReadOnly Property Form As Objects.XForm
            Get
                Return New Objects.XForm(Me)
            End Get
        End Property

        Friend Sub Touch()
            m_nVersion += 1
        End Sub

        ''' <summary>Adds a page of MediaBox's size at the end and makes it current; returns its id.</summary>
        Public Function AddPage() As Integer
            Dim pg As PdfPage = Pdf.AddPage()
            pg.MediaBox = New PdfRectangle(New PD.XPoint(m_MediaBox.Left, m_MediaBox.Bottom), New PD.XPoint(m_MediaBox.Right, m_MediaBox.Top))
            Touch()
            PageNumber = PageCount
            Return pg.Reference.ObjectNumber
        End Function

#Region "Drawing"

        ''' <summary>Graphics on the current page whose coordinates are PDFsharp's (top down), with Transform applied.</summary>
        Private Function BeginDraw() As PD.XGraphics
            Dim gfx As PD.XGraphics = PD.XGraphics.FromPdfPage(CurrentPage, PD.XGraphicsPdfPageOptions.Append)
            If Not Transform.IsIdentity Then
                ' PDFsharp's y runs down from the page height: y = h - pdf y (also with a media box origin other than 0 0).
                Dim h As Double = CurrentPage.MediaBox.Height
                Dim t As XTransform = Transform
                gfx.MultiplyTransform(New PD.XMatrix(t.m_a, -t.m_b, -t.m_c, t.m_d, t.m_c * h + t.m_e, h - t.m_d * h - t.m_f))
            End If
            Touch()
            Return gfx
        End Function

        ''' <summary>An XRect (bottom up, page space; sides that crossed are taken in order) in PDFsharp's top-down coordinates of the current page.</summary>
        Private Function ToGfx(ByVal r As XRect) As PD.XRect
            Dim mb As PdfRectangle = CurrentPage.MediaBox
            Return New PD.XRect(Math.Min(r.Left, r.Right), mb.Height - Math.Max(r.Top, r.Bottom), Math.Abs(r.Width), Math.Abs(r.Height))
        End Function

        Private Function CurrentColor(ByVal bAlpha As Boolean) As PD.XColor
            Return PD.XColor.FromArgb(If(bAlpha, Math.Max(0, Math.Min(255, Color.Alpha)), 255), Color.Red, Color.Green, Color.Blue)
        End Function

        ''' <summary>Object numbers of the current page's XObjects.</summary>
        Private Function PageXObjects() As List(Of Integer)
            Dim res As New List(Of Integer)
            Dim xo As PdfDictionary = CurrentPage.Resources.Elements.GetDictionary("/XObject")
            If xo IsNot Nothing Then
                For Each kv In xo.Elements
                    Dim r As PdfReference = TryCast(kv.Value, PdfReference)
                    If r IsNot Nothing Then res.Add(r.ObjectNumber)
                Next
            End If
            Return res
        End Function

        ''' <summary>Draws an XObject with gfx and returns the id of the page XObject it made or used.</summary>
        Private Function DrawXObject(ByVal draw As Action(Of PD.XGraphics)) As Integer
            Dim before As List(Of Integer) = PageXObjects()
            Using gfx As PD.XGraphics = BeginDraw()
                draw(gfx)
            End Using
            Dim after As List(Of Integer) = PageXObjects()
            Dim added = after.Except(before).ToList()
            If added.Count > 0 Then Return added.Last()
            Return If(after.Count > 0, after.Last(), 0)
        End Function

        ''' <summary>Draws the image's current frame scaled into Rect; returns the image object's id.</summary>
        Public Function AddImageObject(ByVal img As XImage, ByVal bTransparent As Boolean) As Integer
            Dim ms As New MemoryStream()
            Using bmp As SD.Bitmap = img.GetBitmap()
                If bTransparent Then
                    bmp.Save(ms, SD.Imaging.ImageFormat.Png)
                Else
                    Using opaque As New SD.Bitmap(bmp.Width, bmp.Height, SD.Imaging.PixelFormat.Format24bppRgb)
                        Using g As SD.Graphics = SD.Graphics.FromImage(opaque)
                            g.Clear(SD.Color.White)
                            g.DrawImage(bmp, 0, 0, bmp.Width, bmp.Height)
                        End Using
                        opaque.Save(ms, SD.Imaging.ImageFormat.Png)
                    End Using
                End If
            End Using
            ms.Position = 0
            Dim ximg As PD.XImage = PD.XImage.FromStream(ms)
            Dim r As PD.XRect = ToGfx(m_Rect)
            Dim nID As Integer = DrawXObject(Sub(gfx) gfx.DrawImage(ximg, r))
            m_Images(nID) = ximg
            SyncLock s_Images
                s_Images(nID) = ximg
            End SyncLock
            Return nID
        End Function

        ''' <summary>Draws again, into Rect, an image that AddImageObject added (to this document, or else the last one added under that id).</summary>
        Public Function AddImageCopy(ByVal nID As Integer) As Integer
            Dim ximg As PD.XImage = Nothing
            If Not m_Images.TryGetValue(nID, ximg) Then
                SyncLock s_Images
                    If Not s_Images.TryGetValue(nID, ximg) Then Throw New ArgumentException("Object " & nID & " is not an image added by AddImageObject.")
                End SyncLock
            End If
            Dim r As PD.XRect = ToGfx(m_Rect)
            Return DrawXObject(Sub(gfx) gfx.DrawImage(ximg, r))
        End Function

        ''' <summary>
        ''' Draws page nPage of doc (its media box, unrotated) as a form XObject scaled into rect (Rect when
        ''' Nothing) on the current page; returns the form's id.
        ''' </summary>
        Public Function AddImageDoc(ByVal doc As Doc, ByVal nPage As Integer, ByVal rect As XRect) As Integer
            Return AddImageDoc(doc, nPage, rect, True)
        End Function

        Public Function AddImageDoc(ByVal doc As Doc, ByVal nPage As Integer, ByVal rect As XRect, ByVal bAnnotations As Boolean) As Integer
            Dim form As PD.XPdfForm = doc.GetForm()
            form.PageNumber = nPage
            Dim r As PD.XRect = ToGfx(If(rect, m_Rect))
            Return DrawXObject(Sub(gfx) gfx.DrawImage(form, r))
        End Function

        ''' <summary>This document, pages unrotated, as a PDFsharp form source (cached until the next edit).</summary>
        Friend Function GetForm() As PD.XPdfForm
            If m_Form Is Nothing OrElse m_nFormVersion <> m_nVersion Then
                Dim rotations As New List(Of PdfItem)
                For Each p As PdfPage In Pdf.Pages
                    rotations.Add(p.Elements("/Rotate"))
                    p.Elements.Remove("/Rotate")
                Next
                Dim data As Byte() = WriteRaw()
                For i As Integer = 0 To PageCount - 1
                    If rotations(i) IsNot Nothing Then Pdf.Pages(i).Elements("/Rotate") = rotations(i)
                Next
                m_Form = PD.XPdfForm.FromStream(New MemoryStream(data))
                m_nFormVersion = m_nVersion
            End If
            Return m_Form
        End Function

        ''' <summary>Draws text in Rect from its top left, wrapped at Rect's width, with Color, FontSize and TextStyle; returns the page id.</summary>
        Public Function AddText(ByVal sText As String) As Integer
            Dim font As New PD.XFont("DejaVu Sans", FontSize, If(TextStyle.Italic, PD.XFontStyleEx.Italic, PD.XFontStyleEx.Regular))
            Dim r As PD.XRect = ToGfx(m_Rect)
            Using gfx As PD.XGraphics = BeginDraw()
                Dim brush As New PD.XSolidBrush(CurrentColor(True))
                Dim y As Double = r.Y
                For Each sPara As String In sText.Replace(vbCrLf, vbLf).Split(ChrW(10))
                    Dim sLine As String = ""
                    For Each sWord As String In sPara.Split(" "c)
                        Dim sTry As String = If(sLine.Length = 0, sWord, sLine & " " & sWord)
                        If sLine.Length > 0 AndAlso gfx.MeasureString(sTry, font).Width > r.Width Then
                            gfx.DrawString(sLine, font, brush, r.X, y, PD.XStringFormats.TopLeft)
                            y += FontSize * 1.2
                            sTry = sWord
                        End If
                        sLine = sTry
                    Next
                    gfx.DrawString(sLine, font, brush, r.X, y, PD.XStringFormats.TopLeft)
                    y += FontSize * 1.2
                Next
            End Using
            Return Page
        End Function

        ''' <summary>Fills Rect with Color (Color.Alpha 0 transparent ... 255 opaque).</summary>
        Public Function FillRect() As Integer
            Dim r As PD.XRect = ToGfx(m_Rect)
            Using gfx As PD.XGraphics = BeginDraw()
                gfx.DrawRectangle(New PD.XSolidBrush(CurrentColor(True)), r)
            End Using
            Return Page
        End Function

        ''' <summary>Strokes Rect's outline with Color.</summary>
        Public Function FrameRect(ByVal bOutline As Boolean) As Integer
            Dim r As PD.XRect = ToGfx(m_Rect)
            Using gfx As PD.XGraphics = BeginDraw()
                gfx.DrawRectangle(New PD.XPen(CurrentColor(True), 1), r)
            End Using
            Return Page
        End Function

        ''' <summary>The page keeps its size; its content becomes the image only (annotations are dropped).</summary>
        Friend Sub ReplacePageWithImage(ByVal nPageNumber As Integer, ByVal bmp As SD.Bitmap)
            Dim pg As PdfPage = Pdf.Pages(nPageNumber - 1)
            pg.Elements.Remove("/Contents")
            pg.Elements.Remove("/Annots")
            pg.Elements.Remove("/Group")
            pg.Resources.Elements.Clear()
            Dim ms As New MemoryStream()
            bmp.Save(ms, SD.Imaging.ImageFormat.Png)
            ms.Position = 0
            Dim ximg As PD.XImage = PD.XImage.FromStream(ms)
            Dim mb As PdfRectangle = pg.MediaBox
            Using gfx As PD.XGraphics = PD.XGraphics.FromPdfPage(pg, PD.XGraphicsPdfPageOptions.Replace)
                gfx.DrawImage(ximg, mb.X1, -mb.Y1, mb.Width, mb.Height)
            End Using
            Touch()
        End Sub

#End Region

#Region "HTML"

        ''' <summary>
        ''' The plain HTML engine: the page's text without tags, entities decoded, laid out line by line in
        ''' a monospaced font into Rect on the current page (a page is added when there is none). Returns a
        ''' chain id; Chainable is True while text is left for AddImageToChain.
        ''' </summary>
        Public Function AddImageUrl(ByVal sUrl As String) As Integer
            Dim uri As New Uri(sUrl)
            If Not uri.IsFile Then Throw New NotSupportedException("Only file: URLs are supported: " & sUrl)
            Dim sHtml As String = HtmlText.ReadHtml(uri.LocalPath)
            If m_nPageNumber < 1 Then AddPage()
            Dim nID As Integer = m_nNextChainID
            m_nNextChainID += 1
            m_Chains(nID) = HtmlText.ToLines(sHtml, CInt(Math.Floor(m_Rect.Width / (HtmlText.FontSize * 0.6))))
            Return DrawChain(nID)
        End Function

        Public Function Chainable(ByVal nID As Integer) As Boolean
            Dim lines As List(Of String) = Nothing
            Return m_Chains.TryGetValue(nID, lines) AndAlso lines.Count > 0
        End Function

        Public Function AddImageToChain(ByVal nID As Integer) As Integer
            Dim lines As List(Of String) = Nothing
            If Not m_Chains.TryGetValue(nID, lines) Then Throw New ArgumentException("No HTML chain " & nID)
            m_Chains.Remove(nID)
            Dim nNew As Integer = m_nNextChainID
            m_nNextChainID += 1
            m_Chains(nNew) = lines
            Return DrawChain(nNew)
        End Function

        ''' <summary>Draws as many of the chain's lines as fit in Rect and keeps the rest.</summary>
        Private Function DrawChain(ByVal nID As Integer) As Integer
            Dim lines As List(Of String) = m_Chains(nID)
            Dim fLine As Double = HtmlText.FontSize * 1.2
            Dim nFit As Integer = Math.Max(1, CInt(Math.Floor(m_Rect.Height / fLine)))
            Dim nTake As Integer = Math.Min(nFit, lines.Count)
            Dim r As PD.XRect = ToGfx(m_Rect)
            Dim font As New PD.XFont("DejaVu Sans Mono", HtmlText.FontSize)
            Using gfx As PD.XGraphics = BeginDraw()
                For i As Integer = 0 To nTake - 1
                    If lines(i).Trim().Length > 0 Then gfx.DrawString(lines(i), font, PD.XBrushes.Black, r.X, r.Y + i * fLine, PD.XStringFormats.TopLeft)
                Next
            End Using
            lines.RemoveRange(0, nTake)
            Return nID
        End Function

#End Region

#Region "Info paths"

        ''' <summary>
        ''' Reads a value by path: id -1 is the trailer, 0 the document settings; "/Key" steps into
        ''' dictionaries ("*" dereferences) and ":Name" (without "/"), ":Ref" (an id) choose how the
        ''' value is returned. A path without "/" names a property ("Pages" on the
        ''' catalog, "Rotate" on a page: its effective rotation). Missing values give "".
        ''' </summary>
        Public Function GetInfo(ByVal nID As Integer, ByVal sPath As String) As String
            If nID = 0 Then
                Dim s As String = Nothing
                Return If(m_Settings.TryGetValue(sPath, s), s, "")
            End If
            Dim sType As String = Nothing
            Dim item As PdfItem = Nothing
            If Not sPath.StartsWith("/") Then
                Dim obj As PdfDictionary = TryCast(GetObject(nID), PdfDictionary)
                If obj Is Nothing Then Return ""
                If sPath = "Rotate" Then Return Objects.Page.EffectiveRotation(obj).ToString(CultureInfo.InvariantCulture)
                sPath = "/" & sPath
            End If
            item = FindItem(nID, sPath, sType)
            Return FormatItem(item, sType)
        End Function

        Public Function GetInfoInt(ByVal nID As Integer, ByVal sPath As String) As Integer
            Dim s As String = GetInfo(nID, sPath)
            Dim d As Double
            If Double.TryParse(s.Split(" "c)(0), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return CInt(d)
            Return 0
        End Function

        Public Sub SetInfo(ByVal nID As Integer, ByVal sPath As String, ByVal nValue As Integer)
            SetInfo(nID, sPath, nValue.ToString(CultureInfo.InvariantCulture))
        End Sub

        ''' <summary>Writes a value by path (see GetInfo; ":Text", ":Rect", ":Ref", ":Name" give the value's kind); "[]" at the end appends to an array.</summary>
        Public Sub SetInfo(ByVal nID As Integer, ByVal sPath As String, ByVal sValue As String)
            If nID = 0 Then
                m_Settings(sPath) = sValue
                Return
            End If
            If Not sPath.StartsWith("/") Then sPath = "/" & sPath
            Dim sType As String = ""
            Dim nColon As Integer = sPath.LastIndexOf(":"c)
            If nColon > 0 Then
                sType = sPath.Substring(nColon + 1)
                sPath = sPath.Substring(0, nColon)
            End If
            Dim value As PdfItem
            Select Case sType.ToLowerInvariant()
                Case "ref" : value = GetObject(CInt(sValue)).Reference
                Case "text" : value = New PdfString(sValue)
                Case "name" : value = New PdfName("/" & sValue.TrimStart("/"c))
                Case "rect"
                    Dim r As New XRect(sValue)
                    value = New PdfRectangle(New PD.XPoint(r.Left, r.Bottom), New PD.XPoint(r.Right, r.Top))
                Case Else : value = PdfText.Parse(Me, sValue)
            End Select
            Dim segs As List(Of String) = SplitPath(sPath)
            Dim container As PdfItem = If(nID = -1, Trailer(), GetObject(nID))
            For i As Integer = 0 To segs.Count - 1
                Dim bAppend As Boolean = segs(i).EndsWith("[]")
                Dim sKey As String = segs(i).Replace("[]", "").Replace("*", "")
                Dim dict As PdfDictionary = TryCast(Deref(container), PdfDictionary)
                If dict Is Nothing Then Throw New ArgumentException("Path '" & sPath & "' does not lead to a dictionary.")
                If i = segs.Count - 1 Then
                    If bAppend Then
                        Dim arr As PdfArray = TryCast(Deref(dict.Elements(sKey)), PdfArray)
                        If arr Is Nothing Then
                            arr = New PdfArray(Pdf)
                            dict.Elements(sKey) = arr
                        End If
                        arr.Elements.Add(value)
                    Else
                        dict.Elements(sKey) = value
                    End If
                Else
                    If Deref(dict.Elements(sKey)) Is Nothing Then dict.Elements(sKey) = New PdfDictionary(Pdf)
                    container = dict.Elements(sKey)
                End If
            Next
            Touch()
        End Sub

        Private Function Trailer() As PdfDictionary
            Dim t As New PdfDictionary()
            t.Elements("/Root") = Pdf.Internals.Catalog.Reference
            t.Elements("/Info") = Pdf.Info
            Return t
        End Function

        Private Shared Function SplitPath(ByVal sPath As String) As List(Of String)
            Return sPath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) "/" & s).ToList()
        End Function

        Private Function FindItem(ByVal nID As Integer, ByVal sPath As String, ByRef sType As String) As PdfItem
            sType = ""
            Dim nColon As Integer = sPath.LastIndexOf(":"c)
            If nColon > 0 Then
                sType = sPath.Substring(nColon + 1)
                sPath = sPath.Substring(0, nColon)
            End If
            Dim cur As PdfItem = If(nID = -1, Trailer(), GetObject(nID))
            For Each seg As String In SplitPath(sPath)
                Dim dict As PdfDictionary = TryCast(Deref(cur), PdfDictionary)
                If dict Is Nothing Then Return Nothing
                cur = dict.Elements(seg.Replace("*", ""))
            Next
            Return cur
        End Function

        Private Shared Function FormatItem(ByVal item As PdfItem, ByVal sType As String) As String
            If item Is Nothing Then Return ""
            Dim r As PdfReference = TryCast(item, PdfReference)
            If r IsNot Nothing AndAlso sType.ToLowerInvariant() = "ref" Then Return r.ObjectNumber.ToString(CultureInfo.InvariantCulture)
            Dim v As PdfItem = Deref(item)
            If TypeOf v Is PdfString Then Return DirectCast(v, PdfString).Value
            If TypeOf v Is PdfName Then
                Dim s As String = DirectCast(v, PdfName).Value
                Return If(sType.ToLowerInvariant() = "name", s.TrimStart("/"c), s)
            End If
            If TypeOf v Is PdfInteger Then Return DirectCast(v, PdfInteger).Value.ToString(CultureInfo.InvariantCulture)
            If TypeOf v Is PdfReal Then Return DirectCast(v, PdfReal).Value.ToString(CultureInfo.InvariantCulture)
            If TypeOf v Is PdfBoolean Then Return If(DirectCast(v, PdfBoolean).Value, "true", "false")
            If r IsNot Nothing Then Return r.ObjectNumber.ToString(CultureInfo.InvariantCulture)
            Return v.ToString()
        End Function

#End Region

        ''' <summary>Adds an object written in PDF syntax (e.g. "&lt;&lt; /Type /Annot ... &gt;&gt;"); returns its id.</summary>
        Public Function AddObject(ByVal sObject As String) As Integer
            Dim item As PdfItem = PdfText.Parse(Me, sObject)
            Dim obj As PdfObject = TryCast(item, PdfObject)
            If obj Is Nothing Then
                Dim arr As New PdfArray(Pdf)
                arr.Elements.Add(item)
                obj = arr
            End If
            Pdf.Internals.AddObject(obj)
            Touch()
            Return obj.Reference.ObjectNumber
        End Function

        ''' <summary>Reorders pages by a list of 1-based page numbers, e.g. "2 5 5 " (pages may repeat).</summary>
        Public Function RemapPages(ByVal sPages As String) As Boolean
            Dim nums As Integer() = sPages.Split({" "c, ","c, vbTab}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Integer.Parse(s, CultureInfo.InvariantCulture)).ToArray()
            Dim old As New List(Of PdfPage)
            For i As Integer = 0 To PageCount - 1
                old.Add(Pdf.Pages(i))
            Next
            Dim kids As PdfArray = Pdf.Pages.PagesArray
            kids.Elements.Clear()
            Dim used As New HashSet(Of Integer)
            For Each n As Integer In nums
                If n < 1 OrElse n > old.Count Then Throw New ArgumentOutOfRangeException("sPages", "No page " & n)
                Dim pg As PdfPage = old(n - 1)
                If Not used.Add(n) Then
                    Dim copy As New PdfPage(Pdf)
                    For Each kv In pg.Elements
                        copy.Elements(kv.Key) = kv.Value
                    Next
                    Pdf.Internals.AddObject(copy)
                    pg = copy
                End If
                kids.Elements.Add(pg.Reference)
            Next
            Pdf.Pages.Elements.SetInteger("/Count", kids.Elements.Count)
            m_nPageNumber = 0
            If PageCount > 0 Then PageNumber = 1
            Touch()
            Return True
        End Function

        ''' <summary>Adds copies of all pages of doc at the end.</summary>
        Public Sub Append(ByVal doc As Doc)
            Dim src As PdfDocument = PdfReader.Open(New MemoryStream(doc.WriteRaw()), PdfDocumentOpenMode.Import)
            For Each p As PdfPage In src.Pages
                Pdf.AddPage(p)
            Next
            Touch()
            If m_nPageNumber < 1 AndAlso PageCount > 0 Then PageNumber = 1
        End Sub

        ''' <summary>".xps" writes an XPS package, anything else a PDF (encrypted when Encryption.Type is set).</summary>
        Public Sub Save(ByVal sPath As String)
            If Path.GetExtension(sPath).ToLowerInvariant() = ".xps" Then
                XpsWriter.Save(Me, sPath)
            Else
                SavePdf(sPath, Operations.PdfConformance.Pdf)
            End If
        End Sub

        ''' <summary>Saves a copy through PDFsharp (compressed; with the PDF/A markers of the conformance).</summary>
        Friend Sub SavePdf(ByVal sPath As String, ByVal conformance As Operations.PdfConformance)
            Dim copy As PdfDocument = PdfReader.Open(New MemoryStream(WriteRaw()), PdfDocumentOpenMode.Modify)
            If conformance <> Operations.PdfConformance.Pdf Then copy.SetPdfA()
            If Encryption.Type <> 0 Then
                copy.SecuritySettings.UserPassword = Encryption.Password
                copy.SecuritySettings.OwnerPassword = Encryption.OwnerPassword
                Dim enc As PdfSharp.Pdf.Security.PdfDefaultEncryption
                Select Case Encryption.Type
                    Case 1 : enc = PdfSharp.Pdf.Security.PdfDefaultEncryption.V2With40Bits
                    Case 2 : enc = PdfSharp.Pdf.Security.PdfDefaultEncryption.V2With128Bits
                    Case 3 : enc = PdfSharp.Pdf.Security.PdfDefaultEncryption.V4UsingAES
                    Case Else : enc = PdfSharp.Pdf.Security.PdfDefaultEncryption.V5
                End Select
                copy.SecurityHandler.SetEncryption(enc)
            End If
            If conformance <> Operations.PdfConformance.PdfA1b Then
                copy.Save(sPath)
                Return
            End If
            ' PDFsharp's XMP (written uncompressed) says conformance A; B takes its place, same length.
            Dim ms As New MemoryStream()
            copy.Save(ms, False)
            Dim latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)
            File.WriteAllBytes(sPath, latin1.GetBytes(latin1.GetString(ms.ToArray()).Replace("<pdfaid:conformance>A<", "<pdfaid:conformance>B<")))
        End Sub

        ''' <summary>The current document saved to unencrypted PDF bytes, all pages.</summary>
        Friend Function GetPdfBytes() As Byte()
            Return WriteRaw()
        End Function

        ''' <summary>
        ''' Writes the objects reachable from the catalog and Info, a cross-reference table and a trailer
        ''' (PDFsharp's own Save may run only once per document).
        ''' </summary>
        Friend Function WriteRaw() As Byte()
            Dim objs As New SortedDictionary(Of Integer, PdfObject)
            For Each o As PdfObject In Pdf.Internals.GetClosure(Pdf.Internals.Catalog).Concat(Pdf.Internals.GetClosure(Pdf.Info))
                If o.Reference IsNot Nothing Then objs(o.Reference.ObjectNumber) = o
            Next
            Dim ms As New MemoryStream()
            Dim ascii As System.Text.Encoding = System.Text.Encoding.ASCII
            Dim head As Byte() = {&H25, &H50, &H44, &H46, &H2D, &H31, &H2E, &H37, &HA, &H25, &HE2, &HE3, &HCF, &HD3, &HA}
            ms.Write(head, 0, head.Length)
            Dim offsets As New Dictionary(Of Integer, Long)
            For Each kv In objs
                offsets(kv.Key) = ms.Position
                Pdf.Internals.WriteObject(ms, kv.Value)
            Next
            Dim nSize As Integer = If(objs.Count = 0, 1, objs.Keys.Last() + 1)
            Dim xref As Long = ms.Position
            Dim sb As New System.Text.StringBuilder()
            sb.Append("xref" & vbLf & "0 " & nSize & vbLf & "0000000000 65535 f" & vbCrLf)
            For n As Integer = 1 To nSize - 1
                Dim off As Long
                If offsets.TryGetValue(n, off) Then
                    sb.Append(off.ToString("0000000000") & " 00000 n" & vbCrLf)
                Else
                    sb.Append("0000000000 00001 f" & vbCrLf)
                End If
            Next
            sb.Append("trailer" & vbLf & "<</Size " & nSize & "/Root " & Root & " 0 R/Info " & Pdf.Info.Reference.ObjectNumber & " 0 R>>" & vbLf)
            sb.Append("startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            Dim tail As Byte() = ascii.GetBytes(sb.ToString())
            ms.Write(tail, 0, tail.Length)
            Return ms.ToArray()
        End Function

        Friend Function GetObject(ByVal nID As Integer) As PdfObject
            If nID = -1 Then Return Trailer()
            Dim obj As PdfObject = Pdf.Internals.GetObject(New PdfObjectID(nID, 0))
            If obj Is Nothing Then obj = Pdf.Internals.GetAllObjects().FirstOrDefault(Function(o) o.Reference IsNot Nothing AndAlso o.Reference.ObjectNumber = nID)
            Return obj
        End Function

        ''' <summary>Empties the document: no pages, default settings.</summary>
        Public Sub Clear()
            Pdf = New PdfDocument()
            m_FileBytes = Nothing
            m_nPageNumber = 0
            m_Images.Clear()
            m_Chains.Clear()
            m_Form = Nothing
            Touch()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Clear()
        End Sub

    End Class

End Namespace
