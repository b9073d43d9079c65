' Holds page-number drawing settings in public fields: font name and size, brush, vertical and
' horizontal position, and a "%PAGENO%" text template.
Imports System.Drawing

Public Class CPageNumber

    Public m_nFontSize As Integer = 0
    Public m_sFontName As String = "Arial"
    Public m_FontBrush As SolidBrush = Brushes.Black

    Public m_nVertPosition = Position.bottom
    Public m_nHorPosition = Position.right

    Public m_sTemplate As String = "%PAGENO%"

    Public Sub SetFontBrush(ByVal nColor As System.Drawing.Color)
        m_FontBrush = New SolidBrush(nColor)
    End Sub

End Class
