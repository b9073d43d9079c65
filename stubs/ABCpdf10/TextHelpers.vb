' Stand-in for the commercial PDF engine WebSupergoo.ABCpdf10: helpers of the Doc class - the plain
' HTML text engine (text without tags, entities decoded) and a reader for objects written in PDF syntax.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports PdfSharp.Pdf

Namespace WebSupergoo.ABCpdf10

    Friend NotInheritable Class HtmlText
        Friend Const FontSize As Double = 10

        ''' <summary>The HTML of a .htm/.html file, or of the first text/html part of a .mht file.</summary>
        Friend Shared Function ReadHtml(ByVal sPath As String) As String
            Dim data As Byte() = System.IO.File.ReadAllBytes(sPath)
            Dim sLatin As String = Encoding.GetEncoding(28591).GetString(data)
            Dim ext As String = System.IO.Path.GetExtension(sPath).ToLowerInvariant()
            If ext = ".mht" OrElse ext = ".mhtml" Then
                Dim m As Match = Regex.Match(sLatin, "Content-Type:\s*text/html[^\r\n]*(?:\r?\n[ \t][^\r\n]*)*((?:\r?\n[^\r\n]+)*)\r?\n\r?\n", RegexOptions.IgnoreCase)
                If m.Success Then
                    Dim sHeaders As String = m.Value
                    Dim sBody As String = sLatin.Substring(m.Index + m.Length)
                    Dim b As Match = Regex.Match(sBody, "\r?\n--[^\r\n]+")
                    If b.Success Then sBody = sBody.Substring(0, b.Index)
                    Dim raw As Byte()
                    If Regex.IsMatch(sHeaders, "Content-Transfer-Encoding:\s*base64", RegexOptions.IgnoreCase) Then
                        raw = Convert.FromBase64String(Regex.Replace(sBody, "\s", ""))
                    ElseIf Regex.IsMatch(sHeaders, "Content-Transfer-Encoding:\s*quoted-printable", RegexOptions.IgnoreCase) Then
                        sBody = Regex.Replace(sBody, "=\r?\n", "")
                        raw = Encoding.GetEncoding(28591).GetBytes(Regex.Replace(sBody, "=([0-9A-Fa-f]{2})", Function(x) ChrW(Convert.ToInt32(x.Groups(1).Value, 16)).ToString()))
                    Else
                        raw = Encoding.GetEncoding(28591).GetBytes(sBody)
                    End If
                    Dim cs As Match = Regex.Match(sHeaders, "charset=""?([\w\-]+)", RegexOptions.IgnoreCase)
                    Return Decode(raw, If(cs.Success, cs.Groups(1).Value, Nothing))
                End If
            End If
            Dim meta As Match = Regex.Match(sLatin, "<meta[^>]*charset=[""']?([\w\-]+)", RegexOptions.IgnoreCase)
            Return Decode(data, If(meta.Success, meta.Groups(1).Value, Nothing))
        End Function

        Private Shared Function Decode(ByVal data As Byte(), ByVal sCharset As String) As String
            Dim enc As Encoding = Encoding.UTF8
            If sCharset IsNot Nothing Then
                Try
                    enc = Encoding.GetEncoding(sCharset)
                Catch ex As ArgumentException
                End Try
            End If
            Dim s As String = enc.GetString(data)
            Return s.TrimStart(ChrW(&HFEFF))
        End Function

        ''' <summary>The text of the HTML as lines of at most nCols characters (pre blocks keep their lines).</summary>
        Friend Shared Function ToLines(ByVal sHtml As String, ByVal nCols As Integer) As List(Of String)
            nCols = Math.Max(nCols, 10)
            Dim opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            Dim s As String = Regex.Replace(sHtml, "<!--.*?-->|<(script|style|head|title)\b.*?</\1\s*>", "", opt)
            Dim sb As New StringBuilder()
            Dim nPos As Integer = 0
            For Each m As Match In Regex.Matches(s, "<pre\b[^>]*>(.*?)</pre\s*>", opt)
                sb.Append(FlowText(s.Substring(nPos, m.Index - nPos)))
                sb.Append(vbLf).Append(PreText(m.Groups(1).Value)).Append(vbLf)
                nPos = m.Index + m.Length
            Next
            sb.Append(FlowText(s.Substring(nPos)))
            Dim lines As New List(Of String)
            For Each sLine As String In sb.ToString().Split(ChrW(10))
                Dim l As String = sLine.TrimEnd()
                Do While l.Length > nCols
                    Dim nCut As Integer = l.LastIndexOf(" "c, nCols)
                    If nCut <= 0 Then nCut = nCols
                    lines.Add(l.Substring(0, nCut))
                    l = l.Substring(nCut).TrimStart(" "c)
                Loop
                lines.Add(l)
            Next
            Do While lines.Count > 1 AndAlso lines(0).Length = 0
                lines.RemoveAt(0)
            Loop
            Do While lines.Count > 1 AndAlso lines(lines.Count - 1).Length = 0
                lines.RemoveAt(lines.Count - 1)
            Loop
            Return lines
        End Function

        Private Shared Function FlowText(ByVal s As String) As String
            s = Regex.Replace(s, "\s+", " ")
            s = Regex.Replace(s, "<(br|p|/p|div|/div|tr|/tr|li|h[1-6]|/h[1-6]|table|/table|hr|/ul|/ol|blockquote|/blockquote)\b[^>]*>", vbLf, RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "<[^>]*>", "")
            s = Regex.Replace(System.Net.WebUtility.HtmlDecode(s), " *\n *", vbLf)
            Return s
        End Function

        Private Shared Function PreText(ByVal s As String) As String
            s = Regex.Replace(s, "<[^>]*>", "")
            s = System.Net.WebUtility.HtmlDecode(s)
            Return s.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbTab, "        ")
        End Function
    End Class

    ''' <summary>Reads one object written in PDF syntax: dictionaries, arrays, names, (strings), numbers, "n g R".</summary>
    Friend NotInheritable Class PdfText
        Private ReadOnly m_s As String
        Private m_n As Integer
        Private ReadOnly m_Doc As Doc

        Private Sub New(ByVal doc As Doc, ByVal s As String)
            m_Doc = doc
            m_s = s
        End Sub

        Friend Shared Function Parse(ByVal doc As Doc, ByVal s As String) As PdfItem
            Return New PdfText(doc, s).ReadItem()
        End Function

        Private Sub SkipSpace()
            Do While m_n < m_s.Length AndAlso Char.IsWhiteSpace(m_s(m_n))
                m_n += 1
            Loop
        End Sub

        Private Function ReadToken() As String
            Dim nStart As Integer = m_n
            Do While m_n < m_s.Length AndAlso Not Char.IsWhiteSpace(m_s(m_n)) AndAlso "/[]<>()".IndexOf(m_s(m_n)) < 0
                m_n += 1
            Loop
            Return m_s.Substring(nStart, m_n - nStart)
        End Function

        Private Function ReadItem() As PdfItem
            SkipSpace()
            If m_n >= m_s.Length Then Throw New FormatException("Unexpected end of PDF object text.")
            Dim c As Char = m_s(m_n)
            If m_s.Substring(m_n).StartsWith("<<") Then
                m_n += 2
                Dim dict As New PdfDictionary(m_Doc.Pdf)
                Do
                    SkipSpace()
                    If m_s.Substring(m_n).StartsWith(">>") Then
                        m_n += 2
                        Return dict
                    End If
                    Dim key As PdfName = DirectCast(ReadItem(), PdfName)
                    dict.Elements(key.Value) = ReadItem()
                Loop
            ElseIf c = "["c Then
                m_n += 1
                Dim arr As New PdfArray(m_Doc.Pdf)
                Do
                    SkipSpace()
                    If m_s(m_n) = "]"c Then
                        m_n += 1
                        Return arr
                    End If
                    arr.Elements.Add(ReadItem())
                Loop
            ElseIf c = "/"c Then
                m_n += 1
                Return New PdfName("/" & ReadToken())
            ElseIf c = "("c Then
                Dim sb As New StringBuilder()
                Dim nDepth As Integer = 0
                m_n += 1
                Do While m_n < m_s.Length
                    Dim ch As Char = m_s(m_n)
                    m_n += 1
                    If ch = "\"c AndAlso m_n < m_s.Length Then
                        Dim e As Char = m_s(m_n)
                        m_n += 1
                        sb.Append(If(e = "n"c, vbLf, If(e = "r"c, vbCr, If(e = "t"c, vbTab, e.ToString()))))
                    ElseIf ch = "("c Then
                        nDepth += 1
                        sb.Append(ch)
                    ElseIf ch = ")"c Then
                        If nDepth = 0 Then Exit Do
                        nDepth -= 1
                        sb.Append(ch)
                    Else
                        sb.Append(ch)
                    End If
                Loop
                Return New PdfString(sb.ToString())
            End If
            Dim sTok As String = ReadToken()
            Dim n As Integer
            If Integer.TryParse(sTok, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, n) Then
                Dim m As Match = Regex.Match(m_s.Substring(m_n), "^\s+\d+\s+R\b")
                If m.Success Then
                    m_n += m.Length
                    Return m_Doc.GetObject(n).Reference
                End If
                Return New PdfInteger(n)
            End If
            Return New PdfReal(Double.Parse(sTok, CultureInfo.InvariantCulture))
        End Function
    End Class

End Namespace
