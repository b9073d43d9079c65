' Stand-in for the commercial PDF engine WebSupergoo.ABCpdf10: the PDF/A, size reduction and recolour
' operations of WebSupergoo.ABCpdf10.Operations, done with PDFsharp and System.Drawing.
Imports PdfSharp.Pdf
Imports WebSupergoo.ABCpdf10.Objects
Imports WebSupergoo.ABCpdf10.Objects.IndirectObject

Namespace WebSupergoo.ABCpdf10.Operations

    ''' <summary>Values as the callers' FileFormat: 0 plain PDF, 1 PDF/A-1b, 2 PDF/A-1a.</summary>
    Public Enum PdfConformance
        Pdf = 0
        PdfA1b = 1
        PdfA1a = 2
    End Enum

    ''' <summary>
    ''' Saves a document as plain PDF or with the PDF/A markers PDFsharp writes.
    ''' </summary>
    Public Class PdfConformityOperation
        Implements IDisposable

        Public Property Conformance As PdfConformance
        Public ReadOnly Property Errors As New List(Of String)

        ''' <summary>Writes doc to sPath; a failure is listed in Errors instead of thrown.</summary>
        Public Sub Save(ByVal doc As Doc, ByVal sPath As String)
            Errors.Clear()
            Try
                If Conformance <> PdfConformance.Pdf AndAlso doc.Encryption.Type <> 0 Then Throw New InvalidOperationException("PDF/A does not allow encryption.")
                doc.SavePdf(sPath, Conformance)
            Catch ex As Exception
                Errors.Add(ex.Message)
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Compacts a document: unused objects dropped, streams flate-compressed when saved.
    ''' </summary>
    Public Class ReduceSizeOperation
        Implements IDisposable
        Private ReadOnly m_Doc As Doc

        Public Sub New(ByVal doc As Doc)
            m_Doc = doc
        End Sub

        ''' <summary>Flate-compresses every stream that has no filter (unused objects are dropped whenever the document is written).</summary>
        Public Sub Compact(ByVal bRemoveUnused As Boolean)
            For Each o As PdfObject In m_Doc.Pdf.Internals.GetAllObjects()
                Dim d As PdfDictionary = TryCast(o, PdfDictionary)
                If d Is Nothing OrElse d.Stream Is Nothing OrElse d.Elements.ContainsKey("/Filter") OrElse d.Stream.Value.Length = 0 Then Continue For
                d.Stream.Value = PdfSharp.Pdf.Filters.Filtering.Encode(d.Stream.Value, "/FlateDecode")
                d.Elements("/Filter") = New PdfName("/FlateDecode")
                d.Elements.SetInteger("/Length", d.Stream.Value.Length)
            Next
            m_Doc.Touch()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ProcessingObjectEventArgs
        Inherits EventArgs
        Public ReadOnly Property [Object] As IndirectObject
        Public Property Cancel As Boolean
        Public Property Tag As Object

        Friend Sub New(ByVal obj As IndirectObject)
            [Object] = obj
        End Sub
    End Class

    Public Class ProcessedObjectEventArgs
        Inherits EventArgs
        Public ReadOnly Property [Object] As IndirectObject
        Public ReadOnly Property Successful As Boolean
        Public ReadOnly Property Tag As Object

        Friend Sub New(ByVal obj As IndirectObject, ByVal bSuccessful As Boolean, ByVal tag As Object)
            [Object] = obj
            Successful = bSuccessful
            Me.Tag = tag
        End Sub
    End Class

    ''' <summary>
    ''' Converts a page's images and content colours to DestinationColorSpace (gray, RGB or CMYK).
    ''' </summary>
    Public Class RecolorOperation
        Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Public Property DestinationColorSpace As ColorSpace
        Public Property ConvertAnnotations As Boolean
        Public Event ProcessingObject As EventHandler(Of ProcessingObjectEventArgs)
        Public Event ProcessedObject As EventHandler(Of ProcessedObjectEventArgs)

        ''' <summary>
        ''' Converts the page's images (raising ProcessingObject / ProcessedObject for each) and the colour
        ''' operators of its content, its form XObjects and, with ConvertAnnotations, its annotations' appearances.
        ''' </summary>
        Public Sub Recolor(ByVal page As Page)
            Dim done As New HashSet(Of PdfDictionary)
            Dim contents As PdfItem = Deref(page.m_Dict.Elements("/Contents"))
            Dim arr As PdfArray = TryCast(contents, PdfArray)
            Dim streams As IEnumerable(Of PdfItem) = If(arr IsNot Nothing, arr.Elements.Cast(Of PdfItem)(), {contents})
            For Each c As PdfItem In streams
                RecolorContent(TryCast(Deref(c), PdfDictionary))
            Next
            RecolorResources(page, TryCast(Deref(page.m_Dict.Elements("/Resources")), PdfDictionary), done)
            If ConvertAnnotations Then
                For Each a As Annotation In page.GetAnnotations()
                    Dim ap As PdfDictionary = TryCast(Deref(a.m_Dict.Elements("/AP")), PdfDictionary)
                    If ap Is Nothing Then Continue For
                    For Each kv In ap.Elements
                        Dim f As PdfDictionary = TryCast(Deref(kv.Value), PdfDictionary)
                        If f IsNot Nothing AndAlso f.Stream IsNot Nothing AndAlso done.Add(f) Then
                            RecolorContent(f)
                            RecolorResources(page, TryCast(Deref(f.Elements("/Resources")), PdfDictionary), done)
                        End If
                    Next
                Next
            End If
            page.m_Doc.Touch()
        End Sub

        Private Sub RecolorResources(ByVal page As Page, ByVal res As PdfDictionary, ByVal done As HashSet(Of PdfDictionary))
            If res Is Nothing Then Return
            Dim xo As PdfDictionary = TryCast(Deref(res.Elements("/XObject")), PdfDictionary)
            If xo Is Nothing Then Return
            Dim items As New List(Of PdfItem)
            For Each kv In xo.Elements
                items.Add(kv.Value)
            Next
            For Each it As PdfItem In items
                Dim d As PdfDictionary = TryCast(Deref(it), PdfDictionary)
                If d Is Nothing OrElse Not done.Add(d) Then Continue For
                Select Case d.Elements.GetName("/Subtype")
                    Case "/Image"
                        Dim pm As New PixMap(page.m_Doc, d)
                        Dim e1 As New ProcessingObjectEventArgs(pm)
                        RaiseEvent ProcessingObject(Me, e1)
                        If e1.Cancel Then Continue For
                        Dim bOk As Boolean = pm.Recolor(DestinationColorSpace.m_nType)
                        RaiseEvent ProcessedObject(Me, New ProcessedObjectEventArgs(pm, bOk, e1.Tag))
                    Case "/Form"
                        RecolorContent(d)
                        RecolorResources(page, TryCast(Deref(d.Elements("/Resources")), PdfDictionary), done)
                End Select
            Next
        End Sub

        ''' <summary>Rewrites the colour operators (g G rg RG k K, and sc/scn after a device cs/CS) of one content stream.</summary>
        Private Sub RecolorContent(ByVal strm As PdfDictionary)
            If strm Is Nothing OrElse strm.Stream Is Nothing Then Return
            Dim data As Byte() = If(strm.Elements.ContainsKey("/Filter"), strm.Stream.UnfilteredValue, strm.Stream.Value)
            Dim s As String = System.Text.Encoding.GetEncoding(28591).GetString(data)
            Dim sb As New System.Text.StringBuilder()
            Dim nums As New List(Of Double)
            Dim nStart As Integer = 0, nFill As Integer = 0, nStroke As Integer = 0
            Dim rx As New System.Text.RegularExpressions.Regex("\((?:\\.|[^\\)])*\)|<[0-9A-Fa-f\s]*>|[-+]?(?:\d+\.?\d*|\.\d+)|/[^\s/\[\]<>()]+|[A-Za-z'""*]+|\S")
            Dim m As System.Text.RegularExpressions.Match = rx.Match(s)
            Dim nDone As Integer = 0
            Do While m.Success
                Dim t As String = m.Value
                Dim d As Double
                If Double.TryParse(t, Globalization.NumberStyles.Float, Inv, d) Then
                    If nums.Count = 0 Then nStart = m.Index
                    nums.Add(d)
                Else
                    If t = "ID" Then Exit Do
                    Dim bFill As Boolean = Char.IsLower(t(0))
                    Dim sOp As String = t.ToLowerInvariant()
                    If sOp = "cs" Then
                        Dim n As Integer = If(s.Substring(0, m.Index).TrimEnd().EndsWith("/DeviceRGB"), 3, If(s.Substring(0, m.Index).TrimEnd().EndsWith("/DeviceCMYK"), 4, If(s.Substring(0, m.Index).TrimEnd().EndsWith("/DeviceGray"), 1, 0)))
                        If bFill Then nFill = n Else nStroke = n
                        If n > 0 Then
                            Dim nName As Integer = s.LastIndexOf("/"c, m.Index)
                            sb.Append(s, nDone, nName - nDone).Append(SpaceName()).Append(" "c).Append(t)
                            nDone = m.Index + t.Length
                        End If
                    ElseIf (sOp = "g" AndAlso nums.Count >= 1) OrElse (sOp = "rg" AndAlso nums.Count >= 3) OrElse (sOp = "k" AndAlso nums.Count >= 4) OrElse ((sOp = "sc" OrElse sOp = "scn") AndAlso If(bFill, nFill, nStroke) > 0 AndAlso nums.Count >= If(bFill, nFill, nStroke)) Then
                        Dim n As Integer = If(sOp = "g", 1, If(sOp = "rg", 3, If(sOp = "k", 4, If(bFill, nFill, nStroke))))
                        Dim v As List(Of Double) = nums.Skip(nums.Count - n).ToList()
                        Dim nFrom As Integer = If(nums.Count = n, nStart, nStart)
                        sb.Append(s, nDone, nFrom - nDone)
                        sb.Append(ColorOps(v, If(sOp = "sc" OrElse sOp = "scn", sOp, Nothing), bFill))
                        nDone = m.Index + t.Length
                    End If
                    nums.Clear()
                End If
                m = m.NextMatch()
            Loop
            If nDone = 0 Then Return
            sb.Append(s, nDone, s.Length - nDone)
            strm.Stream.Value = System.Text.Encoding.GetEncoding(28591).GetBytes(sb.ToString())
            strm.Elements.Remove("/Filter")
            strm.Elements.Remove("/DecodeParms")
            strm.Elements.SetInteger("/Length", strm.Stream.Value.Length)
        End Sub

        Private Function SpaceName() As String
            Select Case DestinationColorSpace.m_nType
                Case ColorSpaceType.DeviceGray, ColorSpaceType.CalGray : Return "/DeviceGray"
                Case ColorSpaceType.DeviceCMYK : Return "/DeviceCMYK"
            End Select
            Return "/DeviceRGB"
        End Function

        ''' <summary>The operator setting the colour given by 1, 3 or 4 components in the destination space.</summary>
        Private Function ColorOps(ByVal v As List(Of Double), ByVal sScOp As String, ByVal bFill As Boolean) As String
            Dim r, g, b As Double
            If v.Count = 1 Then
                r = v(0) : g = v(0) : b = v(0)
            ElseIf v.Count = 3 Then
                r = v(0) : g = v(1) : b = v(2)
            Else
                r = (1 - v(0)) * (1 - v(3)) : g = (1 - v(1)) * (1 - v(3)) : b = (1 - v(2)) * (1 - v(3))
            End If
            Dim sOp As String
            Dim sVals As String
            Select Case DestinationColorSpace.m_nType
                Case ColorSpaceType.DeviceGray, ColorSpaceType.CalGray
                    sVals = (0.299 * r + 0.587 * g + 0.114 * b).ToString("0.####", Inv) : sOp = "g"
                Case ColorSpaceType.DeviceCMYK
                    Dim k As Double = 1 - Math.Max(r, Math.Max(g, b))
                    sVals = String.Join(" ", {1 - r - k, 1 - g - k, 1 - b - k, k}.Select(Function(x) Math.Max(0, x).ToString("0.####", Inv))) : sOp = "k"
                Case Else
                    sVals = String.Join(" ", {r, g, b}.Select(Function(x) x.ToString("0.####", Inv))) : sOp = "rg"
            End Select
            If sScOp IsNot Nothing Then sOp = sScOp
            Return sVals & " " & If(bFill, sOp, sOp.ToUpperInvariant())
        End Function
    End Class

End Namespace
