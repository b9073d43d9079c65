' Stand-in for RenderOperation of the commercial PDF engine WebSupergoo.ABCpdf10: renders one page
' as it was when the operation was made, so several can be made first and saved on other threads.
Namespace WebSupergoo.ABCpdf10.Operations

    Public Class RenderOperation
        Implements IDisposable

        Private m_pdf As Byte()
        Private ReadOnly m_nPageIndex As Integer
        Private ReadOnly m_Rendering As XRendering

        ''' <summary>Takes the document's bytes, its current page and its rendering settings now.</summary>
        Public Sub New(ByVal doc As Doc)
            m_pdf = doc.GetPdfBytes()
            m_nPageIndex = doc.PageNumber - 1
            m_Rendering = doc.Rendering.Copy()
        End Sub

        ''' <summary>Renders the page into the file; the extension picks the format.</summary>
        Public Sub Save(ByVal sPath As String)
            If m_pdf Is Nothing Then Throw New ObjectDisposedException("RenderOperation")
            m_Rendering.SaveTo(m_pdf, m_nPageIndex, sPath)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_pdf = Nothing
        End Sub

    End Class

End Namespace
