' Stand-in for the commercial PDF engine WebSupergoo.ABCpdf10: PDFsharp needs a font resolver on Linux;
' text is drawn with DejaVu Sans / DejaVu Sans Mono from Debian's fonts-dejavu-core.
Imports PdfSharp.Fonts

Namespace WebSupergoo.ABCpdf10

    Public Class DejaVuFontResolver
        Implements IFontResolver

        Private Const FontFolder As String = "/usr/share/fonts/truetype/dejavu/"
        Private Shared ReadOnly s_Lock As New Object()

        ''' <summary>Installs the resolver once for the process (the host stand-ins' writers use it too).</summary>
        Public Shared Sub Install()
            SyncLock s_Lock
                If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New DejaVuFontResolver()
            End SyncLock
        End Sub

        ''' <summary>Families with "Mono" or "Courier" in the name get DejaVu Sans Mono, all others DejaVu Sans.</summary>
        Public Function ResolveTypeface(ByVal familyName As String, ByVal bold As Boolean, ByVal italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Dim sFace As String = If(familyName.IndexOf("Mono", StringComparison.OrdinalIgnoreCase) >= 0 OrElse familyName.IndexOf("Courier", StringComparison.OrdinalIgnoreCase) >= 0, "DejaVuSansMono", "DejaVuSans")
            If bold AndAlso italic Then
                sFace &= "-BoldOblique"
            ElseIf bold Then
                sFace &= "-Bold"
            ElseIf italic Then
                sFace &= "-Oblique"
            End If
            Return New FontResolverInfo(sFace)
        End Function

        Public Function GetFont(ByVal faceName As String) As Byte() Implements IFontResolver.GetFont
            Return System.IO.File.ReadAllBytes(FontFolder & faceName & ".ttf")
        End Function
    End Class

End Namespace
