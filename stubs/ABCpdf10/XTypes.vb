' Stand-in for the commercial PDF engine WebSupergoo.ABCpdf10: the small settings and geometry types
' (XRect, XColor, XTransform, XReadOptions, XSettings, XHtmlOptions, XSaveOptions, XEncryption, XTextStyle).
Imports System.Globalization

Namespace WebSupergoo.ABCpdf10

    ''' <summary>
    ''' A rectangle in points, origin bottom left. String is "left bottom right top".
    ''' </summary>
    Public Class XRect
        Private m_fLeft, m_fBottom, m_fRight, m_fTop As Double
        ''' <summary>Called after every change (the Doc uses it to write a page box).</summary>
        Friend m_OnChange As Action(Of XRect)

        Public Sub New()
        End Sub

        Public Sub New(ByVal sRect As String)
            Me.String = sRect
        End Sub

        Public Shared Function FromLbwh(ByVal l As Double, ByVal b As Double, ByVal w As Double, ByVal h As Double) As XRect
            Dim r As New XRect()
            r.SetRect(l, b, w, h)
            Return r
        End Function

        Friend Sub SetSides(ByVal l As Double, ByVal b As Double, ByVal r As Double, ByVal t As Double, Optional ByVal bNotify As Boolean = True)
            m_fLeft = l : m_fBottom = b : m_fRight = r : m_fTop = t
            If bNotify AndAlso m_OnChange IsNot Nothing Then m_OnChange(Me)
        End Sub

        Public Sub SetRect(ByVal l As Double, ByVal b As Double, ByVal w As Double, ByVal h As Double)
            SetSides(l, b, l + w, b + h)
        End Sub

        Public Sub SetRect(ByVal rect As XRect)
            SetSides(rect.Left, rect.Bottom, rect.Right, rect.Top)
        End Sub

        ''' <summary>Scales this rect, keeping its proportions, to fit in rect and centres it there.</summary>
        Public Sub FitIn(ByVal rect As XRect)
            If Width <= 0 OrElse Height <= 0 Then Return
            Dim f As Double = Math.Min(rect.Width / Width, rect.Height / Height)
            Dim w As Double = Width * f, h As Double = Height * f
            SetRect(rect.Left + (rect.Width - w) / 2, rect.Bottom + (rect.Height - h) / 2, w, h)
        End Sub

        Public Property Left As Double
            Get
                Return m_fLeft
            End Get
            Set(value As Double)
                SetSides(value, m_fBottom, m_fRight, m_fTop)
            End Set
        End Property
        Public Property Bottom As Double
            Get
                Return m_fBottom
            End Get
            Set(value As Double)
                SetSides(m_fLeft, value, m_fRight, m_fTop)
            End Set
        End Property
        Public Property Right As Double
            Get
                Return m_fRight
            End Get
            Set(value As Double)
                SetSides(m_fLeft, m_fBottom, value, m_fTop)
            End Set
        End Property
        Public Property Top As Double
            Get
                Return m_fTop
            End Get
            Set(value As Double)
                SetSides(m_fLeft, m_fBottom, m_fRight, value)
            End Set
        End Property
        ''' <summary>Changing the width moves the right side.</summary>
        Public Property Width As Double
            Get
                Return m_fRight - m_fLeft
            End Get
            Set(value As Double)
                SetSides(m_fLeft, m_fBottom, m_fLeft + value, m_fTop)
            End Set
        End Property
        ''' <summary>Changing the height moves the top side.</summary>
        Public Property Height As Double
            Get
                Return m_fTop - m_fBottom
            End Get
            Set(value As Double)
                SetSides(m_fLeft, m_fBottom, m_fRight, m_fBottom + value)
            End Set
        End Property

        Public Property [String] As String
            Get
                Return String.Join(" ", {m_fLeft, m_fBottom, m_fRight, m_fTop}.Select(Function(d) d.ToString("0.####", CultureInfo.InvariantCulture)))
            End Get
            Set(value As String)
                Dim sa As String() = value.Replace("[", " ").Replace("]", " ").Split({" "c, ","c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
                If sa.Length <> 4 Then Throw New ArgumentException("Rect string needs four numbers: '" & value & "'")
                Dim d As Double() = sa.Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)).ToArray()
                SetSides(Math.Min(d(0), d(2)), Math.Min(d(1), d(3)), Math.Max(d(0), d(2)), Math.Max(d(1), d(3)))
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return Me.String
        End Function
    End Class

    ''' <summary>
    ''' A colour: String is "r g b" (0-255) or hex "RRGGBB"; Alpha 0-255 (255 opaque).
    ''' </summary>
    Public Class XColor
        Public Red As Integer
        Public Green As Integer
        Public Blue As Integer
        Public Alpha As Integer = 255

        Public Shared Function FromRgb(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer) As XColor
            Return New XColor With {.Red = r, .Green = g, .Blue = b}
        End Function

        Public Property [String] As String
            Get
                Return Red & " " & Green & " " & Blue
            End Get
            Set(value As String)
                Dim s As String = value.Trim().TrimStart("#"c)
                Dim sa As String() = s.Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                If sa.Length = 1 AndAlso s.Length = 6 Then
                    Red = Convert.ToInt32(s.Substring(0, 2), 16)
                    Green = Convert.ToInt32(s.Substring(2, 2), 16)
                    Blue = Convert.ToInt32(s.Substring(4, 2), 16)
                ElseIf sa.Length >= 3 Then
                    Red = CInt(sa(0)) : Green = CInt(sa(1)) : Blue = CInt(sa(2))
                Else
                    Throw New ArgumentException("Bad color string '" & value & "'")
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The drawing transform (a b c d e f as in PDF's cm operator), applied to what the Doc draws next.
    ''' </summary>
    Public Class XTransform
        Implements IDisposable
        Friend m_a As Double = 1, m_b As Double = 0, m_c As Double = 0, m_d As Double = 1, m_e As Double = 0, m_f As Double = 0

        Public Function Clone() As XTransform
            Return DirectCast(MemberwiseClone(), XTransform)
        End Function

        Public Sub SetTransform(ByVal a As Double, ByVal b As Double, ByVal c As Double, ByVal d As Double, ByVal e As Double, ByVal f As Double)
            m_a = a : m_b = b : m_c = c : m_d = d : m_e = e : m_f = f
        End Sub

        Public Sub SetTransform(ByVal xf As XTransform)
            SetTransform(xf.m_a, xf.m_b, xf.m_c, xf.m_d, xf.m_e, xf.m_f)
        End Sub

        Friend ReadOnly Property IsIdentity As Boolean
            Get
                Return m_a = 1 AndAlso m_b = 0 AndAlso m_c = 0 AndAlso m_d = 1 AndAlso m_e = 0 AndAlso m_f = 0
            End Get
        End Property

        Friend Function ToMatrix() As PdfSharp.Drawing.XMatrix
            Return New PdfSharp.Drawing.XMatrix(m_a, m_b, m_c, m_d, m_e, m_f)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class XReadOptions
        Public Property Password As String = ""
        Public Property ExtraChecks As Boolean
        Public Property OpenPortfolios As Boolean = True
        ''' <summary>Milliseconds.</summary>
        Public Property Timeout As Integer
    End Class

    ''' <summary>
    ''' Licensing: this stand-in keeps no licence, so InstallLicense always answers False.
    ''' </summary>
    Public NotInheritable Class XSettings
        Public Shared Function InstallLicense(ByVal sLicense As String) As Boolean
            Return False
        End Function
    End Class

    Public Enum EngineType
        [Default] = 0
        MSHtml = 1
        Gecko = 2
    End Enum

    Public Class XHtmlOptions
        Public Property Engine As EngineType
        ''' <summary>Milliseconds.</summary>
        Public Property Timeout As Integer = 15000
    End Class

    Public Class XSaveOptions
        Public Enum EmbeddedGraphicsType
            [Default] = 0
            Vector = 1
            Raster = 2
        End Enum
        Public Enum FontSubstitutionType
            [Default] = 0
            Embed = 1
            Substitute = 2
        End Enum
        Public Property SaveQuality As Integer = 75
        Public Property EmbeddedGraphics As EmbeddedGraphicsType
        Public Property FontSubstitution As FontSubstitutionType
        Public Property Linearize As Boolean
        Public Property Remap As Boolean
    End Class

    Public Enum CryptMethodType
        None = 0
        V2 = 1
        AESV2 = 2
        AESV3 = 3
    End Enum

    ''' <summary>
    ''' Encryption of the saved PDF. Type 0 = none; 1, 2 = RC4 40/128 bit; 3, 4 = AES 128/256 bit
    ''' (4 with AESV3 is written as AES-128 by PDFsharp when 256 bit is unavailable).
    ''' </summary>
    Public Class XEncryption
        Public Property Type As Integer
        Public Property Password As String = ""
        Public Property OwnerPassword As String = ""
        Friend m_nCryptMethod As CryptMethodType = CryptMethodType.None

        Public Sub SetCryptMethods(ByVal method As CryptMethodType)
            m_nCryptMethod = method
        End Sub
    End Class

    Public Class XTextStyle
        Public Property Italic As Boolean
    End Class

End Namespace
