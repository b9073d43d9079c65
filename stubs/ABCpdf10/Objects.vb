' Stand-in for the commercial PDF engine WebSupergoo.ABCpdf10: the object model (ObjectSoup and the
' WebSupergoo.ABCpdf10.Objects namespace) over PDFsharp's PDF objects.
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Advanced
Imports System.Globalization
Imports SD = System.Drawing
Imports WebSupergoo.ABCpdf10.Objects.IndirectObject
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates

Namespace WebSupergoo.ABCpdf10

    ''' <summary>
    ''' The document's indirect objects by id (PDF object number).
    ''' </summary>
    Public Class ObjectSoup
        Private ReadOnly m_Doc As Doc

        Friend Sub New(ByVal doc As Doc)
            m_Doc = doc
        End Sub

        Default Public ReadOnly Property Item(ByVal nID As Integer) As Objects.IndirectObject
            Get
                Return Objects.IndirectObject.Wrap(m_Doc, m_Doc.GetObject(nID))
            End Get
        End Property

        Public ReadOnly Property Catalog As Objects.Catalog
            Get
                Return New Objects.Catalog(m_Doc, m_Doc.Pdf.Internals.Catalog)
            End Get
        End Property
    End Class

End Namespace

Namespace WebSupergoo.ABCpdf10.Objects

    Public Class IndirectObject
        Friend ReadOnly m_Doc As Doc
        Friend ReadOnly m_Dict As PdfDictionary

        Friend Sub New(ByVal doc As Doc, ByVal dict As PdfDictionary)
            m_Doc = doc
            m_Dict = dict
        End Sub

        Public ReadOnly Property ID As Integer
            Get
                Return If(m_Dict.Reference Is Nothing, 0, m_Dict.Reference.ObjectNumber)
            End Get
        End Property

        Friend Shared Function Deref(ByVal item As PdfItem) As PdfItem
            Dim r As PdfReference = TryCast(item, PdfReference)
            Return If(r Is Nothing, item, r.Value)
        End Function

        Friend Shared Function FormatString(ByVal item As PdfItem) As String
            Dim s As PdfString = TryCast(item, PdfString)
            Return If(s Is Nothing, If(item Is Nothing, "", item.ToString()), s.Value)
        End Function

        ''' <summary>Wraps a PDF object: a Page for pages, otherwise a plain IndirectObject.</summary>
        Friend Shared Function Wrap(ByVal doc As Doc, ByVal obj As PdfObject) As IndirectObject
            Dim dict As PdfDictionary = TryCast(obj, PdfDictionary)
            If dict Is Nothing Then Return Nothing
            If TypeOf dict Is PdfPage OrElse dict.Elements.GetName("/Type") = "/Page" Then Return New Page(doc, dict)
            Return New IndirectObject(doc, dict)
        End Function
    End Class

    Public Class Catalog
        Inherits IndirectObject

        Friend Sub New(ByVal doc As Doc, ByVal dict As PdfDictionary)
            MyBase.New(doc, dict)
        End Sub

        ''' <summary>The files of the catalog's /Names /EmbeddedFiles name tree, by name.</summary>
        Public Function GetEmbeddedFiles() As IDictionary(Of String, FileSpecification)
            Dim res As New Dictionary(Of String, FileSpecification)
            Dim names As PdfDictionary = TryCast(Deref(m_Dict.Elements("/Names")), PdfDictionary)
            If names IsNot Nothing Then AddTree(TryCast(Deref(names.Elements("/EmbeddedFiles")), PdfDictionary), res)
            Return res
        End Function

        Private Sub AddTree(ByVal node As PdfDictionary, ByVal res As Dictionary(Of String, FileSpecification))
            If node Is Nothing Then Return
            Dim arr As PdfArray = TryCast(Deref(node.Elements("/Names")), PdfArray)
            If arr IsNot Nothing Then
                For i As Integer = 0 To arr.Elements.Count - 2 Step 2
                    Dim sName As String = FormatString(Deref(arr.Elements(i)))
                    Dim spec As PdfDictionary = TryCast(Deref(arr.Elements(i + 1)), PdfDictionary)
                    If spec IsNot Nothing AndAlso Not res.ContainsKey(sName) Then res.Add(sName, New FileSpecification(m_Doc, spec))
                Next
            End If
            Dim kids As PdfArray = TryCast(Deref(node.Elements("/Kids")), PdfArray)
            If kids IsNot Nothing Then
                For Each k As PdfItem In kids.Elements
                    AddTree(TryCast(Deref(k), PdfDictionary), res)
                Next
            End If
        End Sub
    End Class

    Public Class Page
        Inherits IndirectObject

        Friend Sub New(ByVal doc As Doc, ByVal dict As PdfDictionary)
            MyBase.New(doc, dict)
        End Sub

        ''' <summary>/Rotate of the page, or of the nearest Pages node above it.</summary>
        Friend Shared Function EffectiveRotation(ByVal dict As PdfDictionary) As Integer
            Dim d As PdfDictionary = dict
            Do While d IsNot Nothing
                If d.Elements.ContainsKey("/Rotate") Then Return d.Elements.GetInteger("/Rotate")
                d = TryCast(Deref(d.Elements("/Parent")), PdfDictionary)
            Loop
            Return 0
        End Function

        ''' <summary>The page's /Rotate (inherited from the Pages tree when the page has none); set values are reduced to 0-359.</summary>
        Public Property Rotation As Integer
            Get
                Return EffectiveRotation(m_Dict)
            End Get
            Set(value As Integer)
                m_Dict.Elements.SetInteger("/Rotate", ((value Mod 360) + 360) Mod 360)
                m_Doc.Touch()
            End Set
        End Property

        Public Function GetAnnotations() As Annotation()
            Dim res As New List(Of Annotation)
            Dim arr As PdfArray = TryCast(Deref(m_Dict.Elements("/Annots")), PdfArray)
            If arr IsNot Nothing Then
                For Each a As PdfItem In arr.Elements
                    Dim d As PdfDictionary = TryCast(Deref(a), PdfDictionary)
                    If d IsNot Nothing Then res.Add(New Annotation(m_Doc, d) With {.m_Page = m_Dict})
                Next
            End If
            Return res.ToArray()
        End Function
    End Class

    Public Class Annotation
        Inherits IndirectObject
        Friend m_Page As PdfDictionary

        Friend Sub New(ByVal doc As Doc, ByVal dict As PdfDictionary)
            MyBase.New(doc, dict)
        End Sub

        ''' <summary>
        ''' Draws the annotation's normal appearance (/AP /N, by /AS for states) into its page's content,
        ''' scaled into /Rect, and takes the annotation off the page. Hidden annotations and ones without
        ''' an appearance are left as they are.
        ''' </summary>
        Public Sub Stamp()
            Dim page As PdfDictionary = If(m_Page, TryCast(Deref(m_Dict.Elements("/P")), PdfDictionary))
            If page Is Nothing OrElse (m_Dict.Elements.GetInteger("/F") And 2) <> 0 Then Return
            Dim ap As PdfDictionary = TryCast(Deref(m_Dict.Elements("/AP")), PdfDictionary)
            If ap Is Nothing Then Return
            Dim n As PdfItem = ap.Elements("/N")
            Dim nd As PdfDictionary = TryCast(Deref(n), PdfDictionary)
            If nd IsNot Nothing AndAlso nd.Stream Is Nothing Then
                n = nd.Elements(m_Dict.Elements.GetName("/AS"))
                nd = TryCast(Deref(n), PdfDictionary)
            End If
            Dim rf As PdfReference = TryCast(n, PdfReference)
            If nd Is Nothing OrElse nd.Stream Is Nothing OrElse rf Is Nothing Then Return
            Dim bbox As PdfRectangle = nd.Elements.GetRectangle("/BBox")
            Dim rc As PdfRectangle = m_Dict.Elements.GetRectangle("/Rect")
            If bbox.Width = 0 OrElse bbox.Height = 0 Then Return
            Dim sx As Double = rc.Width / bbox.Width, sy As Double = rc.Height / bbox.Height
            Dim res As PdfDictionary = TryCast(Deref(page.Elements("/Resources")), PdfDictionary)
            If res Is Nothing Then
                res = New PdfDictionary(m_Doc.Pdf)
                page.Elements("/Resources") = res
            End If
            Dim xo As PdfDictionary = TryCast(Deref(res.Elements("/XObject")), PdfDictionary)
            If xo Is Nothing Then
                xo = New PdfDictionary(m_Doc.Pdf)
                res.Elements("/XObject") = xo
            End If
            Dim sName As String = "/Stamp" & rf.ObjectNumber
            xo.Elements(sName) = rf
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            Dim sOps As String = String.Format(inv, "q {0} 0 0 {1} {2} {3} cm {4} Do Q", sx, sy, rc.X1 - bbox.X1 * sx, rc.Y1 - bbox.Y1 * sy, sName)
            AppendContent(m_Doc, page, sOps)
            Dim annots As PdfArray = TryCast(Deref(page.Elements("/Annots")), PdfArray)
            If annots IsNot Nothing Then
                For i As Integer = annots.Elements.Count - 1 To 0 Step -1
                    If Deref(annots.Elements(i)) Is m_Dict Then annots.Elements.RemoveAt(i)
                Next
            End If
            m_Doc.Touch()
        End Sub

        ''' <summary>Adds operators at the end of a page's content, after the old content in q/Q.</summary>
        Friend Shared Sub AppendContent(ByVal doc As Doc, ByVal page As PdfDictionary, ByVal sOps As String)
            Dim old As PdfItem = page.Elements("/Contents")
            Dim arr As New PdfArray(doc.Pdf)
            Dim q As New PdfDictionary(doc.Pdf)
            q.CreateStream(System.Text.Encoding.ASCII.GetBytes("q" & vbLf))
            doc.Pdf.Internals.AddObject(q)
            arr.Elements.Add(q.Reference)
            Dim oldArr As PdfArray = TryCast(Deref(old), PdfArray)
            If oldArr IsNot Nothing Then
                For Each it As PdfItem In oldArr.Elements
                    arr.Elements.Add(it)
                Next
            ElseIf old IsNot Nothing Then
                arr.Elements.Add(old)
            End If
            Dim s As New PdfDictionary(doc.Pdf)
            s.CreateStream(System.Text.Encoding.ASCII.GetBytes(vbLf & "Q " & sOps & vbLf))
            doc.Pdf.Internals.AddObject(s)
            arr.Elements.Add(s.Reference)
            page.Elements("/Contents") = arr
        End Sub
    End Class

    Public Class FileSpecification
        Inherits IndirectObject

        Friend Sub New(ByVal doc As Doc, ByVal dict As PdfDictionary)
            MyBase.New(doc, dict)
        End Sub

        ''' <summary>The file name (/UF or /F).</summary>
        Public ReadOnly Property Uri As String
            Get
                Return FormatString(Deref(If(m_Dict.Elements("/UF"), m_Dict.Elements("/F"))))
            End Get
        End Property

        Public ReadOnly Property EmbeddedFile As EmbeddedFile
            Get
                Dim ef As PdfDictionary = TryCast(Deref(m_Dict.Elements("/EF")), PdfDictionary)
                If ef Is Nothing Then Return Nothing
                Dim f As PdfDictionary = TryCast(Deref(If(ef.Elements("/F"), ef.Elements("/UF"))), PdfDictionary)
                If f Is Nothing OrElse f.Stream Is Nothing Then Return Nothing
                Return New EmbeddedFile(m_Doc, f)
            End Get
        End Property
    End Class

    Public Enum CompressionType
        None = 0
        AsciiHex = 1
        Ascii85 = 2
        Flate = 3
        Lzw = 4
        Jpeg = 5
        Jpx = 6
        Ccitt = 7
        RunLength = 8
        Jbig2 = 9
    End Enum

    Public Class StreamObject
        Inherits IndirectObject

        Friend Sub New(ByVal doc As Doc, ByVal dict As PdfDictionary)
            MyBase.New(doc, dict)
        End Sub

        ''' <summary>The stream's (last) filter.</summary>
        Public ReadOnly Property Compression As CompressionType
            Get
                Dim f As PdfItem = Deref(m_Dict.Elements("/Filter"))
                Dim arr As PdfArray = TryCast(f, PdfArray)
                If arr IsNot Nothing Then f = If(arr.Elements.Count > 0, Deref(arr.Elements(arr.Elements.Count - 1)), Nothing)
                If f Is Nothing Then Return CompressionType.None
                Select Case DirectCast(f, PdfName).Value
                    Case "/ASCIIHexDecode", "/AHx" : Return CompressionType.AsciiHex
                    Case "/ASCII85Decode", "/A85" : Return CompressionType.Ascii85
                    Case "/FlateDecode", "/Fl" : Return CompressionType.Flate
                    Case "/LZWDecode", "/LZW" : Return CompressionType.Lzw
                    Case "/DCTDecode", "/DCT" : Return CompressionType.Jpeg
                    Case "/JPXDecode" : Return CompressionType.Jpx
                    Case "/CCITTFaxDecode", "/CCF" : Return CompressionType.Ccitt
                    Case "/RunLengthDecode", "/RL" : Return CompressionType.RunLength
                    Case "/JBIG2Decode" : Return CompressionType.Jbig2
                End Select
                Return CompressionType.None
            End Get
        End Property

        ''' <summary>Removes the stream's filters; False when a filter cannot be decoded.</summary>
        Public Function Decompress() As Boolean
            If m_Dict.Stream Is Nothing Then Return False
            If m_Dict.Elements.ContainsKey("/Filter") AndAlso Not m_Dict.Stream.TryUnfilter() Then Return False
            m_Doc.Touch()
            Return Not m_Dict.Elements.ContainsKey("/Filter")
        End Function

        Public Function GetData() As Byte()
            If m_Dict.Stream Is Nothing Then Return New Byte() {}
            Return If(m_Dict.Elements.ContainsKey("/Filter"), m_Dict.Stream.UnfilteredValue, m_Dict.Stream.Value)
        End Function
    End Class

    Public Class EmbeddedFile
        Inherits StreamObject

        Friend Sub New(ByVal doc As Doc, ByVal dict As PdfDictionary)
            MyBase.New(doc, dict)
        End Sub
    End Class

    Public Enum ColorSpaceType
        Unknown = 0
        DeviceGray = 1
        CalGray = 2
        DeviceRGB = 3
        DeviceCMYK = 4
        Indexed = 5
    End Enum

    Public Class ColorSpace
        Friend ReadOnly m_nType As ColorSpaceType

        ''' <summary>
        ''' The soup argument is ignored, nothing is added to the document and this class is no
        ''' indirect object; in ABCpdf the ColorSpace constructor creates a new colour space object
        ''' in the given soup.
        ''' </summary>
        Public Sub New(ByVal soup As ObjectSoup, ByVal type As ColorSpaceType)
            m_nType = type
        End Sub
    End Class

    ''' <summary>An image XObject.</summary>
    Public Class PixMap
        Inherits StreamObject

        Friend Sub New(ByVal doc As Doc, ByVal dict As PdfDictionary)
            MyBase.New(doc, dict)
        End Sub

        Public ReadOnly Property ColorSpaceType As ColorSpaceType
            Get
                Return SpaceType(Deref(m_Dict.Elements("/ColorSpace")))
            End Get
        End Property

        Private Shared Function SpaceType(ByVal cs As PdfItem) As ColorSpaceType
            Dim arr As PdfArray = TryCast(cs, PdfArray)
            Dim sName As String = If(TryCast(If(arr IsNot Nothing AndAlso arr.Elements.Count > 0, Deref(arr.Elements(0)), cs), PdfName)?.Value, "")
            Select Case sName
                Case "/DeviceGray", "/G" : Return ColorSpaceType.DeviceGray
                Case "/CalGray" : Return ColorSpaceType.CalGray
                Case "/DeviceRGB", "/RGB", "/CalRGB" : Return ColorSpaceType.DeviceRGB
                Case "/DeviceCMYK", "/CMYK" : Return ColorSpaceType.DeviceCMYK
                Case "/Indexed", "/I" : Return ColorSpaceType.Indexed
                Case "/ICCBased"
                    Dim icc As PdfDictionary = TryCast(Deref(arr.Elements(1)), PdfDictionary)
                    Select Case If(icc Is Nothing, 0, icc.Elements.GetInteger("/N"))
                        Case 1 : Return ColorSpaceType.DeviceGray
                        Case 3 : Return ColorSpaceType.DeviceRGB
                        Case 4 : Return ColorSpaceType.DeviceCMYK
                    End Select
            End Select
            Return ColorSpaceType.Unknown
        End Function

        ''' <summary>The image as 8-bit RGB samples (Nothing when its format - e.g. indexed or not 8 bits - is not handled).</summary>
        Private Function GetRgb() As Byte()
            Dim w As Integer = m_Dict.Elements.GetInteger("/Width"), h As Integer = m_Dict.Elements.GetInteger("/Height")
            If Compression = CompressionType.Jpeg Then
                Using ms As New System.IO.MemoryStream(m_Dict.Stream.Value), bmp As New SD.Bitmap(ms)
                    Dim rgb(w * h * 3 - 1) As Byte
                    For y As Integer = 0 To h - 1
                        For x As Integer = 0 To w - 1
                            Dim c As SD.Color = bmp.GetPixel(x, y)
                            Dim i As Integer = (y * w + x) * 3
                            rgb(i) = c.R : rgb(i + 1) = c.G : rgb(i + 2) = c.B
                        Next
                    Next
                    Return rgb
                End Using
            End If
            If m_Dict.Elements.GetInteger("/BitsPerComponent") <> 8 Then Return Nothing
            Dim data As Byte() = GetData()
            Dim t As ColorSpaceType = SpaceType(Deref(m_Dict.Elements("/ColorSpace")))
            Dim n As Integer = If(t = ColorSpaceType.DeviceCMYK, 4, If(t = ColorSpaceType.DeviceRGB, 3, If(t = ColorSpaceType.DeviceGray OrElse t = ColorSpaceType.CalGray, 1, 0)))
            If n = 0 Then Return Nothing
            Dim out(w * h * 3 - 1) As Byte
            For p As Integer = 0 To w * h - 1
                Dim s(3) As Integer
                For k As Integer = 0 To n - 1
                    s(k) = If(p * n + k < data.Length, data(p * n + k), 0)
                Next
                If n = 1 Then
                    out(p * 3) = CByte(s(0)) : out(p * 3 + 1) = CByte(s(0)) : out(p * 3 + 2) = CByte(s(0))
                ElseIf n = 3 Then
                    out(p * 3) = CByte(s(0)) : out(p * 3 + 1) = CByte(s(1)) : out(p * 3 + 2) = CByte(s(2))
                Else
                    For k As Integer = 0 To 2
                        out(p * 3 + k) = CByte(Math.Max(0, 255 - Math.Min(255, s(k) + s(3))))
                    Next
                End If
            Next
            Return out
        End Function

        ''' <summary>Converts the samples to the given space (gray, RGB or CMYK), written uncompressed; False when the image's format is not handled.</summary>
        Friend Function Recolor(ByVal dest As ColorSpaceType) As Boolean
            Dim rgb As Byte() = GetRgb()
            If rgb Is Nothing Then Return False
            Dim nPix As Integer = rgb.Length \ 3
            Dim data As Byte()
            Dim sSpace As String
            Select Case dest
                Case ColorSpaceType.DeviceGray, ColorSpaceType.CalGray
                    data = New Byte(nPix - 1) {}
                    For p As Integer = 0 To nPix - 1
                        data(p) = CByte(Math.Round(0.299 * rgb(p * 3) + 0.587 * rgb(p * 3 + 1) + 0.114 * rgb(p * 3 + 2)))
                    Next
                    sSpace = "/DeviceGray"
                Case ColorSpaceType.DeviceCMYK
                    data = New Byte(nPix * 4 - 1) {}
                    For p As Integer = 0 To nPix - 1
                        Dim k As Integer = 255 - Math.Max(rgb(p * 3), Math.Max(rgb(p * 3 + 1), rgb(p * 3 + 2)))
                        For c As Integer = 0 To 2
                            data(p * 4 + c) = CByte(255 - rgb(p * 3 + c) - k)
                        Next
                        data(p * 4 + 3) = CByte(k)
                    Next
                    sSpace = "/DeviceCMYK"
                Case Else
                    data = rgb
                    sSpace = "/DeviceRGB"
            End Select
            m_Dict.Elements.Remove("/Filter")
            m_Dict.Elements.Remove("/DecodeParms")
            m_Dict.Elements.Remove("/Decode")
            m_Dict.Elements("/ColorSpace") = New PdfName(sSpace)
            m_Dict.Elements.SetInteger("/BitsPerComponent", 8)
            m_Dict.Stream.Value = data
            m_Dict.Elements.SetInteger("/Length", data.Length)
            m_Doc.Touch()
            Return True
        End Function

        ''' <summary>Flate-compresses image data that has no filter.</summary>
        Public Sub Compress()
            If m_Dict.Elements.ContainsKey("/Filter") Then Return
            m_Dict.Stream.Value = PdfSharp.Pdf.Filters.Filtering.Encode(m_Dict.Stream.Value, "/FlateDecode")
            m_Dict.Elements("/Filter") = New PdfName("/FlateDecode")
            m_Dict.Elements.SetInteger("/Length", m_Dict.Stream.Value.Length)
            m_Doc.Touch()
        End Sub

        ''' <summary>Re-encodes the image as JPEG (RGB) at the given quality, 0-100.</summary>
        Public Sub CompressJpeg(ByVal nQuality As Integer)
            Dim rgb As Byte() = GetRgb()
            If rgb Is Nothing Then Return
            Dim w As Integer = m_Dict.Elements.GetInteger("/Width"), h As Integer = m_Dict.Elements.GetInteger("/Height")
            Using bmp As New SD.Bitmap(w, h, SD.Imaging.PixelFormat.Format24bppRgb), ms As New System.IO.MemoryStream()
                For y As Integer = 0 To h - 1
                    For x As Integer = 0 To w - 1
                        Dim i As Integer = (y * w + x) * 3
                        bmp.SetPixel(x, y, SD.Color.FromArgb(rgb(i), rgb(i + 1), rgb(i + 2)))
                    Next
                Next
                Dim codec = SD.Imaging.ImageCodecInfo.GetImageEncoders().First(Function(c) c.FormatID = SD.Imaging.ImageFormat.Jpeg.Guid)
                Dim ep As New SD.Imaging.EncoderParameters(1)
                ep.Param(0) = New SD.Imaging.EncoderParameter(SD.Imaging.Encoder.Quality, CLng(nQuality))
                bmp.Save(ms, codec, ep)
                m_Dict.Stream.Value = ms.ToArray()
            End Using
            m_Dict.Elements.Remove("/DecodeParms")
            m_Dict.Elements.Remove("/Decode")
            m_Dict.Elements("/Filter") = New PdfName("/DCTDecode")
            m_Dict.Elements("/ColorSpace") = New PdfName("/DeviceRGB")
            m_Dict.Elements.SetInteger("/BitsPerComponent", 8)
            m_Dict.Elements.SetInteger("/Length", m_Dict.Stream.Value.Length)
            m_Doc.Touch()
        End Sub

        ''' <summary>No JPEG 2000 encoder is at hand, so this compresses losslessly (Flate) instead.</summary>
        Public Sub CompressJpx(ByVal nQuality As Integer)
            ' nQuality is ignored here, while ABCpdf's CompressJpx uses it to set the JPEG 2000
            ' quality of the re-encoded image.
            Compress()
        End Sub
    End Class

    Public Enum FieldType
        Unknown = 0
        Button = 1
        Text = 2
        Choice = 3
        Signature = 4
    End Enum

    Public Class Field
        Inherits IndirectObject

        Friend Sub New(ByVal doc As Doc, ByVal dict As PdfDictionary)
            MyBase.New(doc, dict)
        End Sub

        ''' <summary>/FT of the field or of its nearest parent.</summary>
        Friend Shared Function InheritedType(ByVal dict As PdfDictionary) As String
            Dim d As PdfDictionary = dict
            Do While d IsNot Nothing
                If d.Elements.ContainsKey("/FT") Then Return d.Elements.GetName("/FT")
                d = TryCast(Deref(d.Elements("/Parent")), PdfDictionary)
            Loop
            Return ""
        End Function

        Public ReadOnly Property FieldType As FieldType
            Get
                Select Case InheritedType(m_Dict)
                    Case "/Btn" : Return FieldType.Button
                    Case "/Tx" : Return FieldType.Text
                    Case "/Ch" : Return FieldType.Choice
                    Case "/Sig" : Return FieldType.Signature
                End Select
                Return FieldType.Unknown
            End Get
        End Property

        ''' <summary>The widget: the field itself, or its first kid.</summary>
        Friend ReadOnly Property Widget As PdfDictionary
            Get
                If m_Dict.Elements.ContainsKey("/Rect") Then Return m_Dict
                Dim kids As PdfArray = TryCast(Deref(m_Dict.Elements("/Kids")), PdfArray)
                If kids IsNot Nothing AndAlso kids.Elements.Count > 0 Then Return TryCast(Deref(kids.Elements(0)), PdfDictionary)
                Return m_Dict
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A signature field; Validate checks the CMS signature (/V /Contents) over the signed /ByteRange of
    ''' the file as read.
    ''' </summary>
    Public Class Signature
        Inherits Field
        Private m_bSecure, m_bTimeValid, m_bTrusted As Boolean

        Friend Sub New(ByVal doc As Doc, ByVal dict As PdfDictionary)
            MyBase.New(doc, dict)
        End Sub

        Public ReadOnly Property Rect As XRect
            Get
                Dim r As PdfRectangle = Widget.Elements.GetRectangle("/Rect")
                Return New XRect(String.Format(CultureInfo.InvariantCulture, "{0} {1} {2} {3}", r.X1, r.Y1, r.X2, r.Y2))
            End Get
        End Property

        Public ReadOnly Property IsSecure As Boolean
            Get
                Return m_bSecure
            End Get
        End Property
        Public ReadOnly Property IsTimeValid As Boolean
            Get
                Return m_bTimeValid
            End Get
        End Property
        Public ReadOnly Property IsTrusted As Boolean
            Get
                Return m_bTrusted
            End Get
        End Property

        ''' <summary>True when the signed byte ranges stop before the end of the file (something was added after signing).</summary>
        Public ReadOnly Property IsModified As Boolean
            Get
                Dim br As Long() = ByteRange()
                Dim file As Byte() = m_Doc.m_FileBytes
                If br Is Nothing OrElse file Is Nothing Then Return False
                Dim nEnd As Long = file.Length
                Do While nEnd > 0 AndAlso (file(CInt(nEnd - 1)) = 10 OrElse file(CInt(nEnd - 1)) = 13 OrElse file(CInt(nEnd - 1)) = 32 OrElse file(CInt(nEnd - 1)) = 0)
                    nEnd -= 1
                Loop
                Return br(2) + br(3) < nEnd
            End Get
        End Property

        Private Function SigDict() As PdfDictionary
            Return TryCast(Deref(m_Dict.Elements("/V")), PdfDictionary)
        End Function

        Private Function ByteRange() As Long()
            Dim v As PdfDictionary = SigDict()
            Dim arr As PdfArray = If(v Is Nothing, Nothing, TryCast(Deref(v.Elements("/ByteRange")), PdfArray))
            If arr Is Nothing OrElse arr.Elements.Count < 4 Then Return Nothing
            Return Enumerable.Range(0, 4).Select(Function(i) CLng(arr.Elements.GetInteger(i))).ToArray()
        End Function

        ''' <summary>Gives the widget a new, empty normal appearance of its size, for a fresh stamp over it.</summary>
        Public Sub UpdateAppearance()
            Dim w As PdfDictionary = Widget
            Dim r As PdfRectangle = w.Elements.GetRectangle("/Rect")
            Dim form As New PdfDictionary(m_Doc.Pdf)
            form.Elements("/Type") = New PdfName("/XObject")
            form.Elements("/Subtype") = New PdfName("/Form")
            form.Elements("/BBox") = New PdfRectangle(New PdfSharp.Drawing.XPoint(0, 0), New PdfSharp.Drawing.XPoint(r.Width, r.Height))
            form.CreateStream(New Byte() {})
            m_Doc.Pdf.Internals.AddObject(form)
            Dim ap As New PdfDictionary(m_Doc.Pdf)
            ap.Elements("/N") = form.Reference
            w.Elements("/AP") = ap
            m_Doc.Touch()
        End Sub

        Public Function Validate() As Boolean
            Return Validate(Nothing)
        End Function

        ''' <summary>
        ''' Checks the CMS signature over the signed bytes (IsSecure), the signer's certificate time
        ''' (IsTimeValid) and trust: the signer or a certificate of its chain is in certs, or, without
        ''' certs, the chain builds on the system store (IsTrusted). Returns IsSecure And IsTrusted.
        ''' </summary>
        Public Function Validate(ByVal certs As X509Certificate2Collection) As Boolean
            m_bSecure = False : m_bTimeValid = False : m_bTrusted = False
            Dim br As Long() = ByteRange()
            Dim file As Byte() = m_Doc.m_FileBytes
            If br Is Nothing OrElse file Is Nothing Then Throw New InvalidOperationException("The signature has no byte range in the file as read.")
            Dim signed(CInt(br(1) + br(3)) - 1) As Byte
            Array.Copy(file, br(0), signed, 0, br(1))
            Array.Copy(file, br(2), signed, br(1), br(3))
            Dim sHex As String = System.Text.Encoding.ASCII.GetString(file, CInt(br(0) + br(1)), CInt(br(2) - br(0) - br(1))).Trim().TrimStart("<"c).TrimEnd(">"c)
            Dim sig As Byte() = Enumerable.Range(0, sHex.Length \ 2).Select(Function(i) Convert.ToByte(sHex.Substring(i * 2, 2), 16)).ToArray()
            sig = TrimDer(sig)
            Dim cms As New SignedCms(New ContentInfo(signed), True)
            cms.Decode(sig)
            Dim signer As SignerInfo = cms.SignerInfos(0)
            Try
                cms.CheckSignature(True)
                m_bSecure = True
            Catch ex As System.Security.Cryptography.CryptographicException
            End Try
            Dim cert As X509Certificate2 = signer.Certificate
            If cert Is Nothing Then Return False
            Dim tSign As DateTime = DateTime.Now
            For Each a As CryptographicAttributeObject In signer.SignedAttributes
                If a.Oid.Value = "1.2.840.113549.1.9.5" Then tSign = DirectCast(New Pkcs9SigningTime(a.Values(0).RawData), Pkcs9SigningTime).SigningTime.ToLocalTime()
            Next
            m_bTimeValid = tSign >= cert.NotBefore AndAlso tSign <= cert.NotAfter
            Using chain As New X509Chain()
                chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
                If certs Is Nothing Then
                    m_bTrusted = chain.Build(cert)
                Else
                    chain.ChainPolicy.ExtraStore.AddRange(certs)
                    chain.ChainPolicy.ExtraStore.AddRange(cms.Certificates)
                    chain.ChainPolicy.VerificationFlags = X509VerificationFlags.AllowUnknownCertificateAuthority
                    chain.Build(cert)
                    Dim thumbs As New HashSet(Of String)(certs.Cast(Of X509Certificate2)().Select(Function(c) c.Thumbprint))
                    m_bTrusted = thumbs.Contains(cert.Thumbprint) OrElse chain.ChainElements.Cast(Of X509ChainElement)().Any(Function(e) thumbs.Contains(e.Certificate.Thumbprint))
                End If
            End Using
            Return m_bSecure AndAlso m_bTrusted
        End Function

        ''' <summary>The DER object at the start of the buffer (the /Contents hex string is padded with zeros).</summary>
        Private Shared Function TrimDer(ByVal b As Byte()) As Byte()
            If b.Length < 2 OrElse b(0) <> &H30 Then Return b
            Dim nLen As Integer, nHead As Integer
            If b(1) < &H80 Then
                nLen = b(1) : nHead = 2
            Else
                Dim n As Integer = b(1) And &H7F
                For i As Integer = 0 To n - 1
                    nLen = (nLen << 8) Or b(2 + i)
                Next
                nHead = 2 + n
            End If
            If nHead + nLen >= b.Length Then Return b
            Dim res(nHead + nLen - 1) As Byte
            Array.Copy(b, res, res.Length)
            Return res
        End Function
    End Class

    ''' <summary>The document's AcroForm.</summary>
    Public Class XForm
        Private ReadOnly m_Doc As Doc

        Friend Sub New(ByVal doc As Doc)
            m_Doc = doc
        End Sub

        ''' <summary>The terminal fields of /AcroForm /Fields (signature fields as Signature).</summary>
        Public ReadOnly Property Fields As Field()
            Get
                Dim res As New List(Of Field)
                Dim af As PdfDictionary = TryCast(Deref(m_Doc.Pdf.Internals.Catalog.Elements("/AcroForm")), PdfDictionary)
                If af IsNot Nothing Then AddFields(TryCast(Deref(af.Elements("/Fields")), PdfArray), res)
                Return res.ToArray()
            End Get
        End Property

        Private Sub AddFields(ByVal arr As PdfArray, ByVal res As List(Of Field))
            If arr Is Nothing Then Return
            For Each it As PdfItem In arr.Elements
                Dim d As PdfDictionary = TryCast(Deref(it), PdfDictionary)
                If d Is Nothing Then Continue For
                Dim kids As PdfArray = TryCast(Deref(d.Elements("/Kids")), PdfArray)
                If kids IsNot Nothing AndAlso kids.Elements.Cast(Of PdfItem)().Any(Function(k) TypeOf Deref(k) Is PdfDictionary AndAlso DirectCast(Deref(k), PdfDictionary).Elements.ContainsKey("/T")) Then
                    AddFields(kids, res)
                ElseIf Field.InheritedType(d) = "/Sig" Then
                    res.Add(New Signature(m_Doc, d))
                Else
                    res.Add(New Field(m_Doc, d))
                End If
            Next
        End Sub
    End Class


End Namespace
