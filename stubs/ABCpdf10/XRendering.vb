' Stand-in for XRendering of the commercial PDF engine WebSupergoo.ABCpdf10: renders the
' document's current page through PDFium and encodes it with System.Drawing (libgdiplus), TIFF
' with LibTiff.Net.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports LT = BitMiracle.LibTiff.Classic

Namespace WebSupergoo.ABCpdf10

    Public Class XRendering

        ''' <summary>
        ''' Colour space of the rendered bitmap. None renders in the natural space, RGB. Lab, and
        ''' Cmyk in other files than TIFF, come out as RGB, because System.Drawing encodes neither.
        ''' </summary>
        Public Enum ColorSpaceType
            Rgb = 0
            None = 0
            Gray = 1
            Cmyk = 2
            Lab = 3
            Indexed = 4
        End Enum

        ''' <summary>TIFF compression, by the TIFF tag's codes (None is 0).</summary>
        Public Enum Compression
            None = 0
            G3 = 3
            G4 = 4
            Lzw = 5
            Jpeg = 7
            AdobeFlate = 8
            Packbits = 32773
            Deflate = 32946
        End Enum

        Private m_doc As Doc

        Public Property DotsPerInchX As Double = 72.0
        Public Property DotsPerInchY As Double = 72.0
        Public Property ColorSpace As ColorSpaceType = ColorSpaceType.Rgb
        Public Property BitsPerChannel As Integer = 8
        Public Property DrawAnnotations As Boolean = True
        Public Property AutoRotate As Boolean = True
        Public Property SaveAlpha As Boolean = False
        Public Property SaveAppend As Boolean = False
        Public Property SaveCompression As Compression = Compression.Lzw

        Friend Sub New(ByVal doc As Doc)
            m_doc = doc
        End Sub

        Public Property DotsPerInch As Double
            Get
                Return DotsPerInchX
            End Get
            Set(ByVal value As Double)
                DotsPerInchX = value
                DotsPerInchY = value
            End Set
        End Property

        ''' <summary>The current page encoded by the extension (".bmp", ".png", ".emf", ...).</summary>
        Public Function GetData(ByVal sExt As String) As Byte()
            Using bmp As Bitmap = Render(m_doc.GetPdfBytes(), m_doc.PageNumber - 1)
                Using ms As New MemoryStream
                    ' Unlike Save, this passes every extension to Encode, so ".tif" and ".tiff"
                    ' throw here, whereas ABCpdf's GetData returns TIFF data just as its Save
                    ' writes TIFF files.
                    Encode(bmp, sExt, ms)
                    Return ms.ToArray()
                End Using
            End Using
        End Function

        ''' <summary>Renders the current page into the file; its extension picks the format.</summary>
        Public Sub Save(ByVal sPath As String)
            SaveTo(m_doc.GetPdfBytes(), m_doc.PageNumber - 1, sPath)
        End Sub

        ''' <summary>A copy of the settings, detached from later changes (for RenderOperation).</summary>
        Friend Function Copy() As XRendering
            Return CType(MemberwiseClone(), XRendering)
        End Function

        ''' <summary>Renders page nPageIndex (0-based) of the PDF bytes and writes it to sPath.</summary>
        Friend Sub SaveTo(ByVal pdf As Byte(), ByVal nPageIndex As Integer, ByVal sPath As String)
            Dim sExt As String = Path.GetExtension(sPath).ToLower
            Dim bTiff As Boolean = sExt = ".tif" OrElse sExt = ".tiff"
            ' CCITT fax compression holds black and white only
            Dim bBilevel As Boolean = bTiff AndAlso (SaveCompression = Compression.G3 OrElse SaveCompression = Compression.G4)
            Using bmp As Bitmap = Render(pdf, nPageIndex, bBilevel)
                If bTiff Then
                    SaveTiff(bmp, sPath)
                Else
                    Using fs As New FileStream(sPath, FileMode.Create)
                        Encode(bmp, sExt, fs)
                    End Using
                End If
            End Using
        End Sub

        ''' <summary>The page rendered and converted to the colour space and bits per channel.</summary>
        Friend Function Render(ByVal pdf As Byte(), ByVal nPageIndex As Integer, Optional ByVal bBilevel As Boolean = False) As Bitmap
            Dim bAlpha As Boolean = SaveAlpha AndAlso ColorSpace = ColorSpaceType.Rgb
            Dim bmp As Bitmap = PdfiumRenderer.RenderPage(pdf, nPageIndex, DotsPerInchX, DotsPerInchY, DrawAnnotations, AutoRotate, bAlpha)
            Dim fmt As PixelFormat = If(bAlpha, PixelFormat.Format32bppArgb, PixelFormat.Format24bppRgb)
            If bBilevel Then
                fmt = PixelFormat.Format1bppIndexed
            ElseIf ColorSpace = ColorSpaceType.Gray Then
                fmt = If(BitsPerChannel = 1, PixelFormat.Format1bppIndexed, If(BitsPerChannel > 1 AndAlso BitsPerChannel <= 4, PixelFormat.Format4bppIndexed, PixelFormat.Format8bppIndexed))
            ElseIf ColorSpace = ColorSpaceType.Indexed Then
                fmt = PixelFormat.Format8bppIndexed
            End If
            If fmt = PixelFormat.Format32bppArgb Then Return bmp
            Using bmp
                Return Convert(bmp, fmt, ColorSpace = ColorSpaceType.Indexed AndAlso Not bBilevel)
            End Using
        End Function

        ''' <summary>
        ''' Copies a 32bpp bitmap into fmt: 24bpp RGB, or an indexed format with a grey ramp
        ''' (bColour False) or a 6x6x6 colour cube. Pixels take the nearest palette entry.
        ''' </summary>
        Private Shared Function Convert(ByVal src As Bitmap, ByVal fmt As PixelFormat, ByVal bColour As Boolean) As Bitmap
            Dim nW As Integer = src.Width, nH As Integer = src.Height
            Dim dst As New Bitmap(nW, nH, fmt)
            dst.SetResolution(src.HorizontalResolution, src.VerticalResolution)
            Dim nBits As Integer = Image.GetPixelFormatSize(fmt)
            If nBits <= 8 Then
                Dim pal As ColorPalette = dst.Palette
                Dim nLevels As Integer = 1 << nBits
                For i As Integer = 0 To nLevels - 1
                    If bColour Then
                        pal.Entries(i) = If(i < 216, Color.FromArgb((i \ 36) * 51, ((i \ 6) Mod 6) * 51, (i Mod 6) * 51), Color.Black)
                    Else
                        Dim v As Integer = i * 255 \ (nLevels - 1)
                        pal.Entries(i) = Color.FromArgb(v, v, v)
                    End If
                Next
                dst.Palette = pal
            End If
            Dim bdS As BitmapData = src.LockBits(New Rectangle(0, 0, nW, nH), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Dim bdD As BitmapData = dst.LockBits(New Rectangle(0, 0, nW, nH), ImageLockMode.WriteOnly, fmt)
            Dim rowS(bdS.Stride - 1) As Byte
            Dim rowD(bdD.Stride - 1) As Byte
            For y As Integer = 0 To nH - 1
                Marshal.Copy(bdS.Scan0 + y * bdS.Stride, rowS, 0, rowS.Length)
                Array.Clear(rowD, 0, rowD.Length)
                For x As Integer = 0 To nW - 1
                    Dim b As Integer = rowS(x * 4), g As Integer = rowS(x * 4 + 1), r As Integer = rowS(x * 4 + 2)
                    If nBits = 24 Then
                        rowD(x * 3) = CByte(b) : rowD(x * 3 + 1) = CByte(g) : rowD(x * 3 + 2) = CByte(r)
                    Else
                        Dim nIndex As Integer
                        If bColour Then
                            nIndex = ((r + 25) \ 51) * 36 + ((g + 25) \ 51) * 6 + (b + 25) \ 51
                        Else
                            nIndex = (((r * 299 + g * 587 + b * 114) \ 1000) * ((1 << nBits) - 1) + 127) \ 255
                        End If
                        Dim nBit As Integer = x * nBits
                        rowD(nBit >> 3) = CByte(rowD(nBit >> 3) Or (nIndex << (8 - nBits - (nBit And 7))))
                    End If
                Next
                Marshal.Copy(rowD, 0, bdD.Scan0 + y * bdD.Stride, rowD.Length)
            Next
            src.UnlockBits(bdS)
            dst.UnlockBits(bdD)
            Return dst
        End Function

        ''' <summary>Writes the bitmap to the stream in the format the extension names.</summary>
        Private Sub Encode(ByVal bmp As Bitmap, ByVal sExt As String, ByVal strm As Stream)
            Select Case sExt.ToLower
                Case ".png"
                    bmp.Save(strm, ImageFormat.Png)
                Case ".bmp"
                    bmp.Save(strm, ImageFormat.Bmp)
                Case ".gif"
                    bmp.Save(strm, ImageFormat.Gif)
                Case ".jpg", ".jpeg", ".jpe"
                    ' JPEG holds no palette: indexed pages are written as RGB.
                    Using rgb As New Bitmap(bmp)
                        rgb.SetResolution(bmp.HorizontalResolution, bmp.VerticalResolution)
                        rgb.Save(strm, ImageFormat.Jpeg)
                    End Using
                Case ".emf"
                    EmfWriter.Write(bmp, strm)
                ' Any other extension throws in this stub, whereas ABCpdf's rendering also writes
                ' further formats such as PostScript, EPS, SVG and XPS.
                Case Else
                    Throw New ArgumentException("Unsupported rendering format '" & sExt & "'.")
            End Select
        End Sub

        ''' <summary>
        ''' Writes the bitmap as one TIFF page through LibTiff.Net: a new file, or a page added to the
        ''' file when SaveAppend is set. Indexed grey is MinIsBlack, indexed colour a palette.
        ''' </summary>
        Private Sub SaveTiff(ByVal bmp As Bitmap, ByVal sPath As String)
            Dim nBits As Integer = Image.GetPixelFormatSize(bmp.PixelFormat)
            Dim nSamples As Integer = If(nBits = 32, 4, If(nBits = 24, 3, 1))
            Dim bPalette As Boolean = nBits = 8 AndAlso ColorSpace = ColorSpaceType.Indexed
            ' CMYK is written from the RGB rendering: K = 255 - max(R, G, B), C = max - R and so on.
            Dim bCmyk As Boolean = nBits = 24 AndAlso ColorSpace = ColorSpaceType.Cmyk
            Dim nCompression As LT.Compression = LT.Compression.LZW
            Select Case SaveCompression
                Case Compression.None : nCompression = LT.Compression.NONE
                Case Compression.G3 : nCompression = LT.Compression.CCITTFAX3
                Case Compression.G4 : nCompression = LT.Compression.CCITTFAX4
                Case Compression.Packbits : nCompression = LT.Compression.PACKBITS
                Case Compression.Deflate : nCompression = LT.Compression.DEFLATE
                Case Compression.AdobeFlate : nCompression = LT.Compression.ADOBE_DEFLATE
                Case Compression.Jpeg
                    ' JPEG holds 8-bit grey or RGB only
                    If (nBits = 24 AndAlso Not bCmyk) OrElse (nBits = 8 AndAlso Not bPalette) Then nCompression = LT.Compression.JPEG
            End Select
            Using tif As LT.Tiff = LT.Tiff.Open(sPath, If(SaveAppend AndAlso File.Exists(sPath), "a", "w"))
                If tif Is Nothing Then Throw New IOException("Cannot write the TIFF file '" & sPath & "'.")
                tif.SetField(LT.TiffTag.IMAGEWIDTH, bmp.Width)
                tif.SetField(LT.TiffTag.IMAGELENGTH, bmp.Height)
                tif.SetField(LT.TiffTag.BITSPERSAMPLE, nBits \ nSamples)
                tif.SetField(LT.TiffTag.SAMPLESPERPIXEL, If(bCmyk, 4, nSamples))
                tif.SetField(LT.TiffTag.PLANARCONFIG, LT.PlanarConfig.CONTIG)
                tif.SetField(LT.TiffTag.PHOTOMETRIC, If(bCmyk, LT.Photometric.SEPARATED, If(nSamples > 1, LT.Photometric.RGB, If(bPalette, LT.Photometric.PALETTE, LT.Photometric.MINISBLACK))))
                If nSamples = 4 Then tif.SetField(LT.TiffTag.EXTRASAMPLES, 1, New Short() {CShort(LT.ExtraSample.UNASSALPHA)})
                If bPalette Then
                    Dim r(255) As Short, g(255) As Short, b(255) As Short
                    For i As Integer = 0 To 255
                        Dim c As Color = bmp.Palette.Entries(i)
                        r(i) = CShort(c.R * 257 - If(c.R > 127, 65536, 0))
                        g(i) = CShort(c.G * 257 - If(c.G > 127, 65536, 0))
                        b(i) = CShort(c.B * 257 - If(c.B > 127, 65536, 0))
                    Next
                    tif.SetField(LT.TiffTag.COLORMAP, r, g, b)
                End If
                tif.SetField(LT.TiffTag.COMPRESSION, nCompression)
                tif.SetField(LT.TiffTag.ROWSPERSTRIP, If(nCompression = LT.Compression.JPEG, 16, bmp.Height))
                tif.SetField(LT.TiffTag.XRESOLUTION, bmp.HorizontalResolution)
                tif.SetField(LT.TiffTag.YRESOLUTION, bmp.VerticalResolution)
                tif.SetField(LT.TiffTag.RESOLUTIONUNIT, LT.ResUnit.INCH)
                Dim bd As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, bmp.PixelFormat)
                Dim row(bd.Stride - 1) As Byte
                For y As Integer = 0 To bmp.Height - 1
                    Marshal.Copy(bd.Scan0 + y * bd.Stride, row, 0, row.Length)
                    Dim outRow As Byte() = row
                    If bCmyk Then
                        Dim cmyk(bmp.Width * 4 - 1) As Byte
                        For x As Integer = 0 To bmp.Width - 1
                            Dim nMax As Byte = Math.Max(row(x * 3), Math.Max(row(x * 3 + 1), row(x * 3 + 2)))
                            cmyk(x * 4) = nMax - row(x * 3 + 2)
                            cmyk(x * 4 + 1) = nMax - row(x * 3 + 1)
                            cmyk(x * 4 + 2) = nMax - row(x * 3)
                            cmyk(x * 4 + 3) = 255 - nMax
                        Next
                        outRow = cmyk
                    ElseIf nSamples > 1 Then
                        ' BGR(A) to RGB(A)
                        For x As Integer = 0 To bmp.Width - 1
                            Dim t As Byte = row(x * nSamples)
                            row(x * nSamples) = row(x * nSamples + 2)
                            row(x * nSamples + 2) = t
                        Next
                    End If
                    tif.WriteScanline(outRow, y)
                Next
                bmp.UnlockBits(bd)
                tif.WriteDirectory()
            End Using
        End Sub

    End Class

End Namespace
