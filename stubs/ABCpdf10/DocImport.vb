' Stand-in for the commercial PDF engine WebSupergoo.ABCpdf10: the imports Doc.Read does for files that
' are not PDF. The real engine drives the installed host programs, Ghostscript and its own XPS reader;
' here Word, Excel, PowerPoint and OpenOffice files go through the host stand-ins of stubs/hosts reached
' by CreateObject (late bound; without them the read throws), PostScript through Debian's gs, and each
' XPS FixedPage becomes a page with the images it references drawn in place.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Linq
Imports PdfSharp.Pdf
Imports PD = PdfSharp.Drawing
Imports SD = System.Drawing

Namespace WebSupergoo.ABCpdf10

    Friend Class DocImport

        ''' <summary>The file as PDF bytes; throws when its format is not supported or can't be read.</summary>
        Friend Shared Function ToPdf(ByVal sPath As String) As Byte()
            Dim sExt As String = Path.GetExtension(sPath).ToLowerInvariant()
            If sExt = ".xps" OrElse sExt = ".oxps" Then Return XpsToPdf(sPath)
            Dim sPdf As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".pdf")
            Try
                Select Case sExt
                    Case ".doc", ".dot", ".docx", ".dotx", ".docm", ".dotm", ".rtf"
                        Dim app As Object = CreateObject("Word.Application")
                        Dim doc As Object = app.Documents.Open(sPath)
                        doc.ExportAsFixedFormat(sPdf, 17)                           ' wdExportFormatPDF
                        doc.Close(0)
                        app.Quit()
                    Case ".xls", ".xlsx", ".xlsm", ".xlt", ".xltm", ".xltx", ".xlsb"
                        Dim app As Object = CreateObject("Excel.Application")
                        app.Workbooks.Open(sPath).ExportAsFixedFormat(0, sPdf)      ' xlTypePDF
                        app.Quit()
                    Case ".ppt", ".pptx", ".pptm", ".pot", ".potm", ".potx", ".pps", ".ppsx", ".ppsm"
                        Dim app As Object = CreateObject("PowerPoint.Application")
                        Dim pres As Object = app.Presentations.Open(sPath)
                        pres.ExportAsFixedFormat(sPdf, 2)                           ' ppFixedFormatTypePDF
                        pres.Close()
                        app.Quit()
                    Case ".odt", ".ods", ".odp"
                        Dim mgr As Object = CreateObject("com.sun.star.ServiceManager")
                        Dim comp As Object = mgr.createInstance("com.sun.star.frame.Desktop").loadComponentFromURL(New Uri(sPath).AbsoluteUri, "_blank", 0, New Object() {})
                        Dim filter As Object = mgr.Bridge_GetStruct("com.sun.star.beans.PropertyValue")
                        filter.Name = "FilterName"
                        filter.Value = If(sExt = ".ods", "calc", If(sExt = ".odp", "impress", "writer")) & "_pdf_Export"
                        comp.storeToURL(New Uri(sPdf).AbsoluteUri, New Object() {filter})
                        comp.close(True)
                    Case ".ps", ".eps"
                        Dim psi As New ProcessStartInfo("gs", "-q -dSAFER -dBATCH -dNOPAUSE -sDEVICE=pdfwrite " & If(sExt = ".eps", "-dEPSCrop ", "") &
                                                        "-sOutputFile=""" & sPdf & """ """ & sPath & """")
                        psi.UseShellExecute = False
                        Using gs As Process = Process.Start(psi)
                            gs.WaitForExit()
                            If gs.ExitCode <> 0 Then Throw New Exception("Unable to read file '" & sPath & "'. Ghostscript failed.")
                        End Using
                    Case Else
                        Throw New Exception("Unable to read file '" & sPath & "'. The format is not supported.")
                End Select
                Return File.ReadAllBytes(sPdf)
            Finally
                File.Delete(sPdf)
            End Try
        End Function

        ''' <summary>
        ''' The fixed pages in the order of the package's fixed document sequence, each a page of its
        ''' Width x Height (1/96 inch) with the images of its ImageBrushes drawn in their viewports.
        ''' </summary>
        Private Shared Function XpsToPdf(ByVal sPath As String) As Byte()
            Using zip As ZipArchive = ZipFile.OpenRead(sPath)
                Using pdf As New PdfDocument()
                    Dim sSeq As String = Refs(zip, "_rels/.rels", "Relationship", "Target").First(Function(s) s.EndsWith(".fdseq", StringComparison.OrdinalIgnoreCase))
                    For Each sDoc As String In Refs(zip, sSeq, "DocumentReference", "Source")
                        For Each sPage As String In Refs(zip, sDoc, "PageContent", "Source")
                            Dim fp As XElement = LoadPart(zip, sPage).Root
                            Dim page As PdfPage = pdf.AddPage()
                            page.Width = PD.XUnit.FromPoint(Num(fp.Attribute("Width").Value)(0) * 0.75)
                            page.Height = PD.XUnit.FromPoint(Num(fp.Attribute("Height").Value)(0) * 0.75)
                            Dim brushes = fp.Descendants().Where(Function(e) e.Name.LocalName = "ImageBrush").ToList()
                            If brushes.Count = 0 Then Continue For
                            Using gfx As PD.XGraphics = PD.XGraphics.FromPdfPage(page)
                                gfx.ScaleTransform(0.75)
                                For Each brush As XElement In brushes
                                    Dim vp As Double() = Num(brush.Attribute("Viewport").Value)
                                    Using ms As New MemoryStream(), bmp As New SD.Bitmap(OpenPart(zip, Resolve(sPage, brush.Attribute("ImageSource").Value)))
                                        bmp.Save(ms, SD.Imaging.ImageFormat.Png)
                                        ms.Position = 0
                                        gfx.DrawImage(PD.XImage.FromStream(ms), vp(0), vp(1), vp(2), vp(3))
                                    End Using
                                Next
                            End Using
                        Next
                    Next
                    Dim out As New MemoryStream()
                    pdf.Save(out, False)
                    Return out.ToArray()
                End Using
            End Using
        End Function

        ''' <summary>The parts that the elements of a part name in an attribute, as entry names.</summary>
        Private Shared Function Refs(ByVal zip As ZipArchive, ByVal sPart As String, ByVal sElement As String, ByVal sAttribute As String) As List(Of String)
            Dim sBase As String = If(sPart.StartsWith("_rels/"), "", sPart)
            Return LoadPart(zip, sPart).Descendants().Where(Function(e) e.Name.LocalName = sElement).Select(Function(e) Resolve(sBase, e.Attribute(sAttribute).Value)).ToList()
        End Function

        ''' <summary>A reference (absolute or relative to the part sBase) as a zip entry name.</summary>
        Private Shared Function Resolve(ByVal sBase As String, ByVal sRef As String) As String
            Return Uri.UnescapeDataString(New Uri(New Uri("http://package/" & sBase), sRef).AbsolutePath.TrimStart("/"c))
        End Function

        Private Shared Function OpenPart(ByVal zip As ZipArchive, ByVal sName As String) As Stream
            Dim entry As ZipArchiveEntry = zip.GetEntry(sName)
            If entry Is Nothing Then Throw New InvalidDataException("The XPS package has no part '" & sName & "'.")
            Dim ms As New MemoryStream()
            Using s As Stream = entry.Open()
                s.CopyTo(ms)
            End Using
            ms.Position = 0
            Return ms
        End Function

        Private Shared Function LoadPart(ByVal zip As ZipArchive, ByVal sName As String) As XDocument
            Using s As Stream = OpenPart(zip, sName)
                Return XDocument.Load(s)
            End Using
        End Function

        ''' <summary>The numbers of an XPS list such as "0,0,816,1056".</summary>
        Private Shared Function Num(ByVal sList As String) As Double()
            Return sList.Split({","c, " "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)).ToArray()
        End Function

    End Class

End Namespace
