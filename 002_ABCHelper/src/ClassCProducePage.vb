' Wraps GDI+ images loaded from a file or stream and carries page geometry. CGDIFileObject holds
' the object and returns it from GetImage; CMetaFileObject and CBitmapObject load a Metafile or
' Bitmap in their constructors and free it in Dispose, after which GetImage returns Nothing.
' CPageMetrix stores a rotation angle with document and page rectangles.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Graphics
Imports System.Drawing.Drawing2D

Imports System.IO
Public Class CGDIFileObject(Of t)
    Public m_gdiObject As t = Nothing
    Private m_sFile As String

    Public Sub New(ByVal sFile As String)
        m_sFile = sFile
    End Sub

    Public Function GetImage() As t
        Return m_gdiObject
    End Function

End Class

Public Class CMetaFileObject
    Inherits CGDIFileObject(Of Metafile)

    Public Sub New(ByVal sFile As String)
        MyBase.New(sFile)
        m_gdiObject = New Metafile(sFile)
    End Sub

    Public Sub New(ByVal strm As Stream)
        MyBase.New("")
        m_gdiObject = New Metafile(strm)
    End Sub

    Public Sub Dispose()
        If Not IsNothing(m_gdiObject) Then
            m_gdiObject.Dispose()
            m_gdiObject = Nothing
        End If
    End Sub

End Class

Public Class CBitmapObject
    Inherits CGDIFileObject(Of Bitmap)

    Public Sub New(ByVal sFile As String)
        MyBase.New(sFile)
        m_gdiObject = New Bitmap(sFile)
    End Sub

    ''' <summary>
    ''' A Bitmap read from a stream needs that stream open for the bitmap's lifetime, so the caller
    ''' must not close it before Dispose.
    ''' </summary>
    Public Sub New(ByVal strm As Stream)
        MyBase.New("")
        m_gdiObject = New Bitmap(strm)
    End Sub

    Public Sub Dispose()
        If Not IsNothing(m_gdiObject) Then
            m_gdiObject.Dispose()
            m_gdiObject = Nothing
        End If
    End Sub

End Class

Public Class CPageMetrix
    Public m_RotAngle As Double = 0
    Public m_docRect As RectangleF = New RectangleF
    Public m_pageRect As RectangleF = New RectangleF

    Public Sub New(ByVal rot As Double, ByVal rcDoc As RectangleF, ByVal rcPage As RectangleF)
        m_RotAngle = rot
        m_docRect = New RectangleF(rcDoc.X, rcDoc.Y, rcDoc.Width, rcDoc.Height)
        m_pageRect = New RectangleF(rcPage.X, rcPage.Y, rcPage.Width, rcPage.Height)
    End Sub

End Class
