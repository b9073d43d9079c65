' Stand-in for the label web service (api.labelary.com) that renders ZPL labels to PDF. It answers
' POST /v1/printers/<n>dpmm/labels/<w>x<h>/... on port 80 with a PDF of one <w> x <h> inch page per
' ^XA ... ^XZ label, each ^FD text written at its ^FO/^FT position in its ^A/^CF height, through the
' PDF writer of the ABCpdf10 stand-in.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports WebSupergoo.ABCpdf10

Module Module1

    Sub Main()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://+:80/")
        listener.Start()
        Console.WriteLine("Listening on http://+:80/")
        While True
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Answer(ctx)
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString())
                ctx.Response.StatusCode = 500
            End Try
            ctx.Response.Close()
        End While
    End Sub

    ''' <summary>
    ''' Writes the PDF of the posted labels, or 404 for anything but the label request.
    ''' </summary>
    Private Sub Answer(ByVal ctx As HttpListenerContext)
        Dim m As Match = Regex.Match(ctx.Request.Url.AbsolutePath, "^/v1/printers/(\d+)dpmm/labels/([\d.]+)x([\d.]+)/")
        If ctx.Request.HttpMethod <> "POST" OrElse Not m.Success Then
            ctx.Response.StatusCode = 404
            Return
        End If
        Dim sZpl As String
        Using smBody As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
            sZpl = smBody.ReadToEnd()
        End Using
        Dim bPdf As Byte() = RenderLabels(sZpl, Val(m.Groups(1).Value), Val(m.Groups(2).Value), Val(m.Groups(3).Value))
        ctx.Response.ContentType = "application/pdf"
        ctx.Response.ContentLength64 = bPdf.Length
        ctx.Response.OutputStream.Write(bPdf, 0, bPdf.Length)
    End Sub

    ''' <summary>
    ''' One page of fWidth x fHeight inches per ^XA ... ^XZ label; positions and heights are in dots
    ''' of fDotsPerMm.
    ''' </summary>
    Private Function RenderLabels(ByVal sZpl As String, ByVal fDotsPerMm As Double, ByVal fWidth As Double, ByVal fHeight As Double) As Byte()
        Dim fPointsPerDot As Double = 72.0 / 25.4 / fDotsPerMm
        Dim sPdfFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".pdf")
        Using doc As New Doc()
            doc.MediaBox.SetRect(0, 0, fWidth * 72, fHeight * 72)
            For Each mLabel As Match In Regex.Matches(sZpl, "\^XA(.*?)\^XZ", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                doc.Page = doc.AddPage()
                ' Field origin (dots), whether it is a baseline (^FT) or top left (^FO), and the font
                ' height in dots: ^CF's for every field, ^A's for its field only.
                Dim fX As Double = 0, fY As Double = 0, bBaseline As Boolean = False
                Dim fDefaultHeight As Double = 30, fFontHeight As Double = 30
                For Each sCommand As String In mLabel.Groups(1).Value.Split("^"c)
                    Dim sName As String = If(sCommand.Length >= 2, sCommand.Substring(0, 2).ToUpperInvariant(), "")
                    Dim sParams As String() = If(sCommand.Length > 2, sCommand.Substring(2), "").Split(","c)
                    Select Case sName
                        Case "FO", "FT"
                            fX = Val(sParams(0))
                            If sParams.Length > 1 Then fY = Val(sParams(1))
                            bBaseline = sName = "FT"
                        Case "CF"
                            If sParams.Length > 1 AndAlso Val(sParams(1)) > 0 Then fDefaultHeight = Val(sParams(1))
                            fFontHeight = fDefaultHeight
                        Case "FS"
                            fFontHeight = fDefaultHeight
                        Case "FD"
                            Dim fTop As Double = If(bBaseline, fY - fFontHeight, fY)
                            doc.FontSize = fFontHeight * fPointsPerDot
                            doc.Rect.SetRect(fX * fPointsPerDot, 0, doc.MediaBox.Width - fX * fPointsPerDot, doc.MediaBox.Height - fTop * fPointsPerDot)
                            doc.AddText(sCommand.Substring(2))
                        Case Else
                            ' ^A<font><orientation>,<height>,<width> sets the height of the next field.
                            If sName.StartsWith("A") AndAlso sParams.Length > 1 AndAlso Val(sParams(1)) > 0 Then fFontHeight = Val(sParams(1))
                    End Select
                Next
            Next
            doc.Save(sPdfFile)
        End Using
        Dim bPdf As Byte() = File.ReadAllBytes(sPdfFile)
        File.Delete(sPdfFile)
        Return bPdf
    End Function

End Module
