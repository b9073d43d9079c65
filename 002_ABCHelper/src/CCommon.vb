''' <summary>
''' Helpers shared by ABCHelper and DocInfoNET: page ranges, text file encoding and text to HTML.
''' </summary>
Public Class CCommon

    ''' <summary>
    ''' How many of pages 1..nPages the ranges select; "" and "all" select all. A page listed twice
    ''' counts twice: "1-3, 2" on 5 pages gives 4.
    ''' </summary>
    Public Shared Function CalculateTotalPagesQuantity(ByVal nPages As Integer, ByVal sPagesRange As String) As Integer
        If IsNothing(sPagesRange) OrElse sPagesRange.Length = 0 Then sPagesRange = "all"
        Dim crTotalRange As New CRange(1, nPages)
        Dim crgPagesRange As New CRangesCollection()
        crgPagesRange.Add(sPagesRange)
        Dim list As New List(Of Integer)
        For i As Integer = 0 To crgPagesRange.GetItemsQuantity() - 1
            AddRangeToList(crgPagesRange.GeItem(i).IntersectionWith(crTotalRange), list)
        Next
        Return list.Count
    End Function

    ''' <summary>
    ''' Adds the pages range.m_nFirst..range.m_nLast to list; Nothing adds nothing.
    ''' </summary>
    Public Shared Sub AddRangeToList(ByVal range As CRange, ByVal list As List(Of Integer))
        If IsNothing(range) Then Return
        For n As Integer = range.m_nFirst To range.m_nLast
            list.Add(n)
        Next
    End Sub

    Public Shared Function GetFileEncoding(ByVal sFile As String) As Text.Encoding
        Dim i4Bs(0 To 4) As Byte
        Using stmFile As IO.FileStream = New IO.FileStream(sFile, IO.FileMode.Open, IO.FileAccess.Read)
            stmFile.Read(i4Bs, 0, 4)
        End Using
        ' Byte order marks decide the encoding before any scan. Unread bytes stay zero when the
        ' file is shorter than four bytes.
        If i4Bs(0) = &H2B AndAlso i4Bs(1) = &H2F AndAlso i4Bs(2) = &H76 Then Return System.Text.Encoding.UTF7
        If i4Bs(0) = &HEF AndAlso i4Bs(1) = &HBB AndAlso i4Bs(2) = &HBF Then Return System.Text.Encoding.UTF8
        If i4Bs(0) = &HFF AndAlso i4Bs(1) = &HFE Then Return System.Text.Encoding.Unicode
        If i4Bs(0) = &HFE AndAlso i4Bs(1) = &HFF Then Return System.Text.Encoding.BigEndianUnicode
        If i4Bs(0) = 0 AndAlso i4Bs(1) = 0 AndAlso i4Bs(2) = &HFE AndAlso i4Bs(3) = &HFF Then Return System.Text.Encoding.UTF32
        Dim FileArray As Byte() = System.IO.File.ReadAllBytes(sFile)
        Dim length As Long = New System.IO.FileInfo(sFile).Length
        Dim pos As Integer = 0

        Dim type8 As Boolean = False

        ' Scans the bytes as UTF-8. Any byte that is not a valid lead byte with the right
        ' continuation bytes ends the scan and gives the system ANSI code page. Pure ASCII never
        ' sets type8, so it also gets the ANSI page. For example, C3 A9 counts as one character
        ' and moves pos by 2. The loop stops at length - 1, so a lone last byte is never checked.
        While (pos < length - 1)
            If FileArray(pos) <= &H7F Then
                pos += 1
            ElseIf (FileArray(pos) >= &HC2 And FileArray(pos) <= &HDF And FileArray(pos + 1) >= &H80 And
                FileArray(pos + 1) < &HC0) Then
                pos += 2
                type8 = True
            ElseIf (pos + 2 < length AndAlso FileArray(pos) >= &HE0 AndAlso FileArray(pos) <= &HF0 AndAlso FileArray(pos + 1) >= &H80 AndAlso
                    FileArray(pos + 1) < &HC0 AndAlso FileArray(pos + 2) >= &H80 AndAlso FileArray(pos + 2) < &HC0) Then

                pos += 3
                type8 = True
            ElseIf (pos + 3 < length AndAlso FileArray(pos) >= &HF0 AndAlso FileArray(pos) <= &HF4 AndAlso FileArray(pos + 1) >= &H80 AndAlso
                    FileArray(pos + 1) < &HC0 AndAlso FileArray(pos + 2) >= &H80 AndAlso FileArray(pos + 2) < &HC0 AndAlso
                    FileArray(pos + 3) >= &H80 AndAlso FileArray(pos + 3) < &HC0) Then
                pos += 4
                type8 = True
            Else
                type8 = False
                Exit While
            End If
        End While

        If type8 Then
            Return System.Text.Encoding.UTF8
        Else
            Return System.Text.Encoding.Default
        End If
    End Function

    ''' <summary>
    ''' Wraps plain text in an HTML page whose pre block shows it as written.
    ''' </summary>
    Public Shared Function HtmlEncode(ByVal s As String) As String
        If IsNothing(s) Then Return Nothing
        ' Capacity allows about 20% growth for entities, and the builder grows further if needed.
        Dim sb As New System.Text.StringBuilder(Convert.ToInt32(s.Length * 1.2 + 4))

        sb.Append("<html><head><meta charset=""UTF-8""></head><body><pre>")

        Dim nLineLength As Integer = 0
        For Each c As Char In s
            Select Case c
                Case "<"c
                    sb.Append("&lt;")
                Case ">"c
                    sb.Append("&gt;")
                Case """"c
                    sb.Append("&quot;")
                Case "'"c
                    sb.Append("&#39;")
                Case "&"c
                    sb.Append("&amp;")
                Case " "c
                    ' Counts every character since the last CR, not only spaces. Once more than 85
                    ' have passed, the next space becomes a CR, so long lines wrap at a word
                    ' boundary inside the pre block. Only CR resets the count; LF does not.
                    If nLineLength > 85 Then
                        sb.Append(ControlChars.Cr)
                        nLineLength = 0
                    Else
                        sb.Append(" ")
                    End If
                Case Else
                    ' Characters 160 to 255 are written as numeric references, so 'é' (233)
                    ' becomes "&#233;".
                    If (c >= Convert.ToChar(160)) AndAlso (c < Convert.ToChar(256)) Then
                        sb.Append("&#")
                        sb.Append(Convert.ToInt16(c).ToString(System.Globalization.CultureInfo.InvariantCulture))
                        sb.Append(";")
                    Else
                        sb.Append(c)
                    End If
            End Select
            If c <> ControlChars.Cr Then
                nLineLength += 1
            Else
                nLineLength = 0
            End If
        Next

        sb.Append("</pre></body></html>")
        Return sb.ToString()
    End Function

End Class
