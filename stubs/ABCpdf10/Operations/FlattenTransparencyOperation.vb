' Stand-in for FlattenTransparencyOperation of the commercial PDF engine WebSupergoo.ABCpdf10: the
' page is replaced by its PDFium rendering, which leaves no transparency to flatten.
Imports WebSupergoo.ABCpdf10.Objects

Namespace WebSupergoo.ABCpdf10.Operations

    Public Class FlattenTransparencyOperation

        Public Property DotsPerInch As Double = 72.0
        Public Property ColorSpace As XRendering.ColorSpaceType = XRendering.ColorSpaceType.Rgb

        ''' <summary>Renders the page in DotsPerInch and ColorSpace and puts the image in its place.</summary>
        Public Sub Flatten(ByVal page As Page)
            Dim doc As Doc = page.m_Doc
            Dim nPageNumber As Integer = 0
            For i As Integer = 0 To doc.Pdf.PageCount - 1
                If doc.Pdf.Pages(i).Reference IsNot Nothing AndAlso doc.Pdf.Pages(i).Reference.ObjectNumber = page.ID Then nPageNumber = i + 1
            Next
            If nPageNumber = 0 Then Throw New ArgumentException("The page is not in its document.")
            Dim settings As New XRendering(doc)
            settings.DotsPerInch = DotsPerInch
            settings.ColorSpace = ColorSpace
            settings.AutoRotate = False
            Using bmp As System.Drawing.Bitmap = settings.Render(doc.GetPdfBytes(), nPageNumber - 1)
                doc.ReplacePageWithImage(nPageNumber, bmp)
            End Using
        End Sub

    End Class

End Namespace
