' Stand-in for the page rasterizer of the commercial PDF engine WebSupergoo.ABCpdf10: renders
' one page of a PDF through PDFium (bblanchon.PDFium.Linux, libpdfium.so beside the assembly).
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace WebSupergoo.ABCpdf10

    Friend Class PdfiumRenderer

        Private Const FPDF_ANNOT As Integer = &H1
        Private Const FPDFBitmap_BGRA As Integer = 4
        Private Const sLib As String = "pdfium"

        ''' <summary>PDFium is not thread-safe: every call runs under this lock.</summary>
        Private Shared ReadOnly m_oLock As New Object
        Private Shared m_bInitialized As Boolean = False

        <DllImport(sLib)> Private Shared Sub FPDF_InitLibrary()
        End Sub
        <DllImport(sLib)> Private Shared Function FPDF_LoadMemDocument(ByVal pData As IntPtr, ByVal nSize As Integer, ByVal sPassword As String) As IntPtr
        End Function
        <DllImport(sLib)> Private Shared Function FPDF_GetLastError() As Integer
        End Function
        <DllImport(sLib)> Private Shared Sub FPDF_CloseDocument(ByVal hDoc As IntPtr)
        End Sub
        <DllImport(sLib)> Private Shared Function FPDF_LoadPage(ByVal hDoc As IntPtr, ByVal nIndex As Integer) As IntPtr
        End Function
        <DllImport(sLib)> Private Shared Sub FPDF_ClosePage(ByVal hPage As IntPtr)
        End Sub
        <DllImport(sLib)> Private Shared Function FPDF_GetPageWidth(ByVal hPage As IntPtr) As Double
        End Function
        <DllImport(sLib)> Private Shared Function FPDF_GetPageHeight(ByVal hPage As IntPtr) As Double
        End Function
        <DllImport(sLib)> Private Shared Sub FPDFPage_SetRotation(ByVal hPage As IntPtr, ByVal nRotate As Integer)
        End Sub
        <DllImport(sLib)> Private Shared Function FPDFBitmap_CreateEx(ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal nFormat As Integer, ByVal pScan0 As IntPtr, ByVal nStride As Integer) As IntPtr
        End Function
        <DllImport(sLib)> Private Shared Function FPDFBitmap_FillRect(ByVal hBitmap As IntPtr, ByVal nLeft As Integer, ByVal nTop As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal nColor As UInteger) As Integer
        End Function
        <DllImport(sLib)> Private Shared Sub FPDF_RenderPageBitmap(ByVal hBitmap As IntPtr, ByVal hPage As IntPtr, ByVal nStartX As Integer, ByVal nStartY As Integer, ByVal nSizeX As Integer, ByVal nSizeY As Integer, ByVal nRotate As Integer, ByVal nFlags As Integer)
        End Sub
        <DllImport(sLib)> Private Shared Sub FPDFBitmap_Destroy(ByVal hBitmap As IntPtr)
        End Sub

        ''' <summary>
        ''' Renders page nPageIndex (0-based) of the PDF bytes at the given resolution on a white
        ''' background (transparent when bAlpha), turned by the page's /Rotate unless bAutoRotate is
        ''' False. PDFium writes straight into the locked pixels of the returned 32bpp bitmap.
        ''' </summary>
        Shared Function RenderPage(ByVal pdf As Byte(), ByVal nPageIndex As Integer, ByVal dpiX As Double, ByVal dpiY As Double, ByVal bDrawAnnotations As Boolean, Optional ByVal bAutoRotate As Boolean = True, Optional ByVal bAlpha As Boolean = False) As Bitmap
            Dim hPin As GCHandle = GCHandle.Alloc(pdf, GCHandleType.Pinned)
            Try
                SyncLock m_oLock
                    If Not m_bInitialized Then
                        FPDF_InitLibrary()
                        m_bInitialized = True
                    End If
                    Dim hDoc As IntPtr = FPDF_LoadMemDocument(hPin.AddrOfPinnedObject(), pdf.Length, Nothing)
                    If hDoc = IntPtr.Zero Then Throw New Exception("PDFium cannot load the document (error " & FPDF_GetLastError() & ").")
                    Try
                        Dim hPage As IntPtr = FPDF_LoadPage(hDoc, nPageIndex)
                        If hPage = IntPtr.Zero Then Throw New ArgumentOutOfRangeException("nPageIndex", "PDFium cannot load page " & (nPageIndex + 1) & ".")
                        Try
                            If Not bAutoRotate Then FPDFPage_SetRotation(hPage, 0)
                            Dim nWidth As Integer = Math.Max(1, CInt(Math.Round(FPDF_GetPageWidth(hPage) * dpiX / 72.0)))
                            Dim nHeight As Integer = Math.Max(1, CInt(Math.Round(FPDF_GetPageHeight(hPage) * dpiY / 72.0)))
                            Dim bmp As New Bitmap(nWidth, nHeight, PixelFormat.Format32bppArgb)
                            bmp.SetResolution(CSng(dpiX), CSng(dpiY))
                            Dim bd As BitmapData = bmp.LockBits(New Rectangle(0, 0, nWidth, nHeight), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
                            Try
                                Dim hBitmap As IntPtr = FPDFBitmap_CreateEx(nWidth, nHeight, FPDFBitmap_BGRA, bd.Scan0, bd.Stride)
                                If hBitmap = IntPtr.Zero Then Throw New OutOfMemoryException("PDFium cannot create a " & nWidth & " x " & nHeight & " bitmap.")
                                FPDFBitmap_FillRect(hBitmap, 0, 0, nWidth, nHeight, If(bAlpha, 0UI, &HFFFFFFFFUI))
                                FPDF_RenderPageBitmap(hBitmap, hPage, 0, 0, nWidth, nHeight, 0, If(bDrawAnnotations, FPDF_ANNOT, 0))
                                FPDFBitmap_Destroy(hBitmap)
                            Finally
                                bmp.UnlockBits(bd)
                            End Try
                            Return bmp
                        Finally
                            FPDF_ClosePage(hPage)
                        End Try
                    Finally
                        FPDF_CloseDocument(hDoc)
                    End Try
                End SyncLock
            Finally
                hPin.Free()
            End Try
        End Function

    End Class

End Namespace
