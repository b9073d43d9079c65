' Stand-in for the XPS output of the commercial PDF engine WebSupergoo.ABCpdf10: an OPC package
' (System.IO.Packaging) FixedDocumentSequence -> FixedDocument -> one FixedPage per page, each
' page holding its PDFium rendering as a PNG image.
Imports System.Drawing
Imports System.IO
Imports System.IO.Packaging

Namespace WebSupergoo.ABCpdf10

    Friend Class XpsWriter

        Private Const sNs As String = "http://schemas.microsoft.com/xps/2005/06"
        Private Const nDpi As Double = 150.0

        Shared Sub Save(ByVal doc As Doc, ByVal sPath As String)
            Dim pdf As Byte() = doc.GetPdfBytes()
            If File.Exists(sPath) Then File.Delete(sPath)
            Using pkg As Package = Package.Open(sPath, FileMode.Create)
                Dim uriSeq As New Uri("/FixedDocumentSequence.fdseq", UriKind.Relative)
                Dim uriDoc As New Uri("/Documents/1/FixedDocument.fdoc", UriKind.Relative)
                WritePart(pkg, uriSeq, "application/vnd.ms-package.xps-fixeddocumentsequence+xml",
                    "<FixedDocumentSequence xmlns=""" & sNs & """><DocumentReference Source=""" & uriDoc.OriginalString & """/></FixedDocumentSequence>")
                pkg.CreateRelationship(uriSeq, TargetMode.Internal, sNs & "/fixedrepresentation")
                Dim sb As New System.Text.StringBuilder("<FixedDocument xmlns=""" & sNs & """>")
                For i As Integer = 1 To doc.PageCount
                    Dim uriPage As New Uri("/Documents/1/Pages/" & i & ".fpage", UriKind.Relative)
                    Dim uriImage As New Uri("/Documents/1/Resources/Images/" & i & ".png", UriKind.Relative)
                    sb.Append("<PageContent Source=""" & uriPage.OriginalString & """/>")
                    Dim dW As Double, dH As Double
                    Using bmp As Bitmap = PdfiumRenderer.RenderPage(pdf, i - 1, nDpi, nDpi, doc.Rendering.DrawAnnotations)
                        ' XPS units are 1/96 inch.
                        dW = bmp.Width * 96.0 / nDpi
                        dH = bmp.Height * 96.0 / nDpi
                        Dim partImage As PackagePart = pkg.CreatePart(uriImage, "image/png")
                        Using strm As Stream = partImage.GetStream()
                            bmp.Save(strm, Imaging.ImageFormat.Png)
                        End Using
                    End Using
                    Dim sW As String = dW.ToString(Globalization.CultureInfo.InvariantCulture)
                    Dim sH As String = dH.ToString(Globalization.CultureInfo.InvariantCulture)
                    Dim partPage As PackagePart = WritePart(pkg, uriPage, "application/vnd.ms-package.xps-fixedpage+xml",
                        "<FixedPage Width=""" & sW & """ Height=""" & sH & """ xmlns=""" & sNs & """ xml:lang=""und"">" &
                        "<Path Data=""M 0,0 L " & sW & ",0 " & sW & "," & sH & " 0," & sH & " Z""><Path.Fill>" &
                        "<ImageBrush ImageSource=""" & uriImage.OriginalString & """ Viewbox=""0,0," & sW & "," & sH & """ ViewboxUnits=""Absolute"" Viewport=""0,0," & sW & "," & sH & """ ViewportUnits=""Absolute""/>" &
                        "</Path.Fill></Path></FixedPage>")
                    partPage.CreateRelationship(uriImage, TargetMode.Internal, sNs & "/required-resource")
                Next
                sb.Append("</FixedDocument>")
                WritePart(pkg, uriDoc, "application/vnd.ms-package.xps-fixeddocument+xml", sb.ToString())
            End Using
        End Sub

        Private Shared Function WritePart(ByVal pkg As Package, ByVal uri As Uri, ByVal sContentType As String, ByVal sXml As String) As PackagePart
            Dim part As PackagePart = pkg.CreatePart(uri, sContentType)
            Using sw As New StreamWriter(part.GetStream(), New System.Text.UTF8Encoding(False))
                sw.Write(sXml)
            End Using
            Return part
        End Function

    End Class

End Namespace
