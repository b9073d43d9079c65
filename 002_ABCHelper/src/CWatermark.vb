''' <summary>
''' Loads watermark settings from a text file and stores them in public fields. The constructor
''' reads the whole file and uses FindStringVariable to pull out each keyed value. Each value then
''' goes through CCmdLineParser.StrToValue with a fallback and is normalized or range-checked. Field
''' initializers run before the constructor body, so fallbacks such as m_nScaleMode.ToString use the
''' declared defaults.
''' </summary>
Public Class CWatermark

    ''' <summary>
    ''' Returns the text after the first occurrence of key, skipping spaces, '=' and tabs, up to a
    ''' CR, LF or '&lt;'; returns an empty string when key is absent. Example: "ImageFile =
    ''' logo.png" followed by CR LF yields "logo.png".
    ''' </summary>
    Public Function FindStringVariable(ByRef buff As String, ByVal key As String) As String
        Dim sep() As Char = {Chr(13), Chr(10), "<"c}
        Dim nPos As Integer = buff.IndexOf(key)
        If nPos < 0 Then Return ""
        nPos = nPos + key.Length
        Dim sTail As String = buff.Substring(nPos)
        sTail = sTail.TrimStart(" "c, "="c, Convert.ToChar(vbTab))
        Dim nIndexOfAny As Integer = sTail.IndexOfAny(sep)
        If nIndexOfAny < 0 Then
            nIndexOfAny = sTail.Length
        End If
        Return sTail.Substring(0, nIndexOfAny)
    End Function

    Public Sub New(ByVal sWMFile As String)
        Using Sr As New IO.StreamReader(sWMFile, CCommon.GetFileEncoding(sWMFile))
            Dim buff As String = Sr.ReadToEnd

            m_sImageFile = CCmdLineParser.StrToValue(FindStringVariable(buff, "ImageFile"), "")
            m_sURL = CCmdLineParser.StrToValue(FindStringVariable(buff, "URL"), "")

            Dim sBGColor As String
            ' Non-numeric text makes Convert.ToInt32 throw, so the file must hold a number for
            ' this key or omit it.
            m_nScaleMode = Convert.ToInt32(CCmdLineParser.StrToValue(FindStringVariable(buff, "ScaleMode"), m_nScaleMode.ToString))
            'July 10, 2010 !!!Do NOT change order of below case statements!!!
            Select Case m_nScaleMode
                ' Negative values and 0 or 1 are kept as read; anything above 1 becomes 2, so 5
                ' becomes 2.
                Case Is < 0
                Case 0, 1
                Case Else
                    m_nScaleMode = 2
            End Select

            m_nScalePicMode = Convert.ToInt32(CCmdLineParser.StrToValue(FindStringVariable(buff, "ScalePicMode"), m_nScalePicMode.ToString))
            ' Only a negative picture mode scales further, so any other value is stored as 2.
            If m_nScalePicMode >= 0 Then
                m_nScalePicMode = 2
            End If

            sBGColor = FindStringVariable(buff, "BGColor")
            ' A present, non-empty BGColor both turns on background filling and sets the colour;
            ' without it the fill stays off and white remains the colour.
            If sBGColor <> "" Then
                m_bFillBackground = True
                m_nBGColor.String = CCmdLineParser.StrToValue(sBGColor, m_nBGColor.String)
            End If

            m_nBGAlpha = Convert.ToInt32(CCmdLineParser.StrToValue(FindStringVariable(buff, "BGAlpha"), m_nBGAlpha.ToString))
            ' Values outside 0 to 255 fall back to 0, so 300 becomes 0.
            If m_nBGAlpha < 0 Or m_nBGAlpha > 255 Then m_nBGAlpha = 0

            m_nVertPosition = CCmdLineParser.StrToPosition(CCmdLineParser.StrToValue(FindStringVariable(buff, "VertPosition"), "center"))
            m_nHorPosition = CCmdLineParser.StrToPosition(CCmdLineParser.StrToValue(FindStringVariable(buff, "HorPosition"), "center"))

            m_PagesRange = New CRangesCollection
            m_PagesRange.Add(CCmdLineParser.StrToValue(FindStringVariable(buff, "PagesRange"), "all"))

            m_nVertOffset = Convert.ToInt32(CCmdLineParser.StrToValue(FindStringVariable(buff, "VertOffset"), m_nVertOffset.ToString))
            m_nHorOffset = Convert.ToInt32(CCmdLineParser.StrToValue(FindStringVariable(buff, "HorOffset"), m_nHorOffset.ToString))

            ' Only "alphablend" in any letter case selects alpha blending; every other value,
            ' including misspellings, selects Overdraw.
            Select Case CCmdLineParser.StrToValue(FindStringVariable(buff, "WMMethod"), "Alphablend").ToLower
                Case "alphablend"
                    m_nEWMMethod = EWMMethod.Alphablend
                Case Else
                    m_nEWMMethod = EWMMethod.Overdraw
            End Select

            ' A missing key defaults to "Pixels", so Percents results only from an explicit value
            ' other than pixels.
            Select Case CCmdLineParser.StrToValue(FindStringVariable(buff, "OffsetMeasure"), "Pixels").ToLower
                Case "pixels"
                    m_nOffsetMeasure = SizeMeasure.Pixels
                Case Else
                    m_nOffsetMeasure = SizeMeasure.Percents
            End Select
        End Using
    End Sub

    Public m_sImageFile As String = Nothing
    Public m_sURL As String = Nothing
    Public m_nScaleMode As Integer = 0
    Public m_nScalePicMode As Integer = 2
    Public m_nBGColor As WebSupergoo.ABCpdf10.XColor = WebSupergoo.ABCpdf10.XColor.FromRgb(255, 255, 255)
    Public m_bFillBackground As Boolean = False
    Public m_nBGAlpha As Integer = 0
    Public m_nVertPosition As Position = Position.bottom
    Public m_nHorPosition As Position = Position.right
    Public m_PagesRange As CRangesCollection = Nothing
    Public m_nVertOffset As Integer = 0
    Public m_nHorOffset As Integer = 0
    Public m_nOffsetMeasure As SizeMeasure = SizeMeasure.Percents
    Public m_nEWMMethod As EWMMethod = EWMMethod.Alphablend
End Class
