' Stand-in for the EMF output of the commercial PDF engine WebSupergoo.ABCpdf10: an enhanced
' metafile of the rendered page. Mono's libgdiplus plays no bitmap records in an EMF, so the
' pixels are written as filled rectangles (runs of one colour, 5 bits a channel): per colour one
' EMR_CREATEBRUSHINDIRECT and one EMR_POLYPOLYGON16, drawn without a pen.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Namespace WebSupergoo.ABCpdf10

    Friend Class EmfWriter

        Private Const EMR_HEADER As Integer = 1
        Private Const EMR_EOF As Integer = 14
        Private Const EMR_SELECTOBJECT As Integer = 37
        Private Const EMR_CREATEBRUSHINDIRECT As Integer = 39
        Private Const EMR_DELETEOBJECT As Integer = 40
        Private Const EMR_POLYPOLYGON16 As Integer = 91
        Private Const STOCK_WHITE_BRUSH As Integer = &H80000000
        Private Const STOCK_NULL_PEN As Integer = &H80000008
        Private Const nHeaderSize As Integer = 88
        ''' <summary>More rectangles than this and the page is written at half the resolution.</summary>
        Private Const nMaxRects As Integer = 500000

        ''' <summary>
        ''' Writes the bitmap 1:1 in device pixels; the reference device has the bitmap's
        ''' resolution, so the frame is the page size. One white rectangle is the background.
        ''' </summary>
        Shared Sub Write(ByVal bmp As Bitmap, ByVal strm As Stream)
            Dim nW As Integer = bmp.Width, nH As Integer = bmp.Height
            ' rectangles {colour, x, y, width, height}; a run equal to one ending on the row above extends it
            Dim rects As New List(Of Integer()) From {New Integer() {&HFFFFFF, 0, 0, nW, nH}}
            Dim open As New Dictionary(Of Long, Integer)
            Using b32 As New Bitmap(nW, nH, PixelFormat.Format32bppArgb)
                Using g As Graphics = Graphics.FromImage(b32)
                    g.Clear(Color.White)
                    g.DrawImage(bmp, New Rectangle(0, 0, nW, nH))
                End Using
                Dim bd As BitmapData = b32.LockBits(New Rectangle(0, 0, nW, nH), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                Dim row(nW - 1) As Integer
                For y As Integer = 0 To nH - 1
                    Marshal.Copy(bd.Scan0 + y * bd.Stride, row, 0, nW)
                    Dim nextOpen As New Dictionary(Of Long, Integer)
                    Dim x As Integer = 0
                    While x < nW
                        Dim c As Integer = Quantize(row(x))
                        Dim x2 As Integer = x + 1
                        While x2 < nW AndAlso Quantize(row(x2)) = c
                            x2 += 1
                        End While
                        If c <> &HFFFFFF Then
                            Dim nKey As Long = (CLng(c) << 32) Or (CLng(x) << 16) Or (x2 - x)
                            Dim i As Integer
                            If open.TryGetValue(nKey, i) Then
                                rects(i)(4) += 1
                            Else
                                i = rects.Count
                                rects.Add(New Integer() {c, x, y, x2 - x, 1})
                                If i > nMaxRects Then Exit For
                            End If
                            nextOpen(nKey) = i
                        End If
                        x = x2
                    End While
                    open = nextOpen
                Next
                b32.UnlockBits(bd)
            End Using
            If rects.Count > nMaxRects Then
                ' too busy a page (a photo): the same page at half the resolution
                Using half As New Bitmap(Math.Max(1, nW \ 2), Math.Max(1, nH \ 2), PixelFormat.Format32bppArgb)
                    half.SetResolution(CSng(DpiOf(bmp.HorizontalResolution) * half.Width / nW), CSng(DpiOf(bmp.VerticalResolution) * half.Height / nH))
                    Using g As Graphics = Graphics.FromImage(half)
                        g.DrawImage(bmp, New Rectangle(0, 0, half.Width, half.Height))
                    End Using
                    Write(half, strm)
                End Using
                Return
            End If

            Dim body As New MemoryStream
            Dim w As New BinaryWriter(body)
            Dim nRecords As Integer = 3
            w.Write(EMR_SELECTOBJECT) : w.Write(12) : w.Write(STOCK_NULL_PEN)
            For Each grp As IGrouping(Of Integer, Integer()) In rects.GroupBy(Function(r) r(0))
                Dim c As Integer = grp.Key
                ' COLORREF is 0x00BBGGRR
                w.Write(EMR_CREATEBRUSHINDIRECT) : w.Write(24) : w.Write(1) : w.Write(0)
                w.Write(((c And &HFF) << 16) Or (c And &HFF00) Or ((c >> 16) And &HFF)) : w.Write(0)
                w.Write(EMR_SELECTOBJECT) : w.Write(12) : w.Write(1)
                Dim nPolys As Integer = grp.Count()
                w.Write(EMR_POLYPOLYGON16) : w.Write(32 + nPolys * 20)
                WriteRect(w, grp.Min(Function(r) r(1)), grp.Min(Function(r) r(2)), grp.Max(Function(r) r(1) + r(3)) - 1, grp.Max(Function(r) r(2) + r(4)) - 1)
                w.Write(nPolys) : w.Write(nPolys * 4)
                For n As Integer = 1 To nPolys
                    w.Write(4)
                Next
                For Each r As Integer() In grp
                    WritePoint(w, r(1), r(2)) : WritePoint(w, r(1) + r(3), r(2))
                    WritePoint(w, r(1) + r(3), r(2) + r(4)) : WritePoint(w, r(1), r(2) + r(4))
                Next
                w.Write(EMR_SELECTOBJECT) : w.Write(12) : w.Write(STOCK_WHITE_BRUSH)
                w.Write(EMR_DELETEOBJECT) : w.Write(12) : w.Write(1)
                nRecords += 5
            Next
            w.Write(EMR_EOF) : w.Write(20) : w.Write(0) : w.Write(16) : w.Write(20)
            w.Flush()

            ' ENHMETAHEADER (the 88-byte form, which libgdiplus reads): the reference device is 1000 mm at the bitmap's resolution
            Dim dpiX As Double = DpiOf(bmp.HorizontalResolution)
            Dim dpiY As Double = DpiOf(bmp.VerticalResolution)
            Dim h As New BinaryWriter(strm)
            h.Write(EMR_HEADER) : h.Write(nHeaderSize)
            WriteRect(h, 0, 0, nW - 1, nH - 1)
            WriteRect(h, 0, 0, CInt((nW - 1) * 2540.0 / dpiX), CInt((nH - 1) * 2540.0 / dpiY))
            h.Write(&H464D4520) : h.Write(&H10000) : h.Write(CInt(nHeaderSize + body.Length)) : h.Write(nRecords)
            h.Write(CShort(2)) : h.Write(CShort(0))
            h.Write(0) : h.Write(0) : h.Write(0)
            h.Write(CInt(1000 * dpiX / 25.4)) : h.Write(CInt(1000 * dpiY / 25.4)) : h.Write(1000) : h.Write(1000)
            h.Write(body.ToArray())
            h.Flush()
        End Sub

        Private Shared Function DpiOf(ByVal sngRes As Single) As Double
            Return If(sngRes > 0, sngRes, 72.0)
        End Function

        ''' <summary>RGB of a 32bpp pixel with 5 bits a channel (the low bits repeat the high ones).</summary>
        Private Shared Function Quantize(ByVal argb As Integer) As Integer
            Dim c As Integer = argb And &HF8F8F8
            Return c Or ((c >> 5) And &H70707)
        End Function

        Private Shared Sub WriteRect(ByVal w As BinaryWriter, ByVal nL As Integer, ByVal nT As Integer, ByVal nR As Integer, ByVal nB As Integer)
            w.Write(nL) : w.Write(nT) : w.Write(nR) : w.Write(nB)
        End Sub

        Private Shared Sub WritePoint(ByVal w As BinaryWriter, ByVal nX As Integer, ByVal nY As Integer)
            w.Write(CShort(nX)) : w.Write(CShort(nY))
        End Sub

    End Class

End Namespace
