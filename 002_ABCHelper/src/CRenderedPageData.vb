' Describes one page prepared for or done by rendering: source path, page number, file format,
' output and page rectangles, and an optional transform.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Class CRenderedPageData

    Public m_sPagePath As String = Nothing
    Public m_outRect As RectangleF = New RectangleF()
    Public m_nPageNum As Integer = 0
    Public m_bRendered = False '0 - підготовлено до рендерингу, 1 - вже зрендерено
    Public m_nFileFmt As FileFormat = FileFormat.UNKNOWN
    Public m_pageRect As RectangleF = New RectangleF()
    Public m_Transform As Drawing2D.Matrix = Nothing

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Rectangles copy by value, and the transform matrix is cloned so the copy can change it
    ''' without affecting the source.
    ''' </summary>
    Public Sub New(ByRef rpd As CRenderedPageData)
        MyBase.New()
        m_sPagePath = rpd.m_sPagePath
        m_outRect = rpd.m_outRect
        m_nPageNum = rpd.m_nPageNum
        m_bRendered = rpd.m_bRendered
        m_nFileFmt = rpd.m_nFileFmt
        m_pageRect = rpd.m_pageRect
        If Not IsNothing(rpd.m_Transform) Then
            m_Transform = rpd.m_Transform.Clone()
        End If

    End Sub

End Class
