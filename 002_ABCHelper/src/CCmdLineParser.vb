Imports System.Drawing
Imports System.Globalization

''' <summary>
''' Reads "-name=value" arguments. Names match without regard to case, and a missing argument
''' gives the caller's default. Element 0 of the arguments is the program and is not read.
''' </summary>
Public Class CCmdLineParser

    Private m_saArgs As String() = Nothing

    Public Sub New(ByVal cmdArgs As String())
        m_saArgs = cmdArgs
    End Sub

    ''' <summary>
    ''' The value of the first argument named sName: the text after its first "=", or "" for a
    ''' bare "-name". Nothing when there is no such argument.
    ''' </summary>
    Private Function FindValue(ByVal sName As String) As String
        For i As Integer = 1 To m_saArgs.Length - 1
            Dim sArg As String = m_saArgs(i)
            Dim nEqPos As Integer = sArg.IndexOf("="c)
            Dim sArgName As String = If(nEqPos < 0, sArg, sArg.Substring(0, nEqPos))
            If String.Compare(sArgName.Trim(), sName, True) = 0 Then
                If nEqPos < 0 Then Return ""
                Return sArg.Substring(nEqPos + 1)
            End If
        Next
        Return Nothing
    End Function

    Public Function GetFeatureValue(ByVal sName As String, ByVal sDefault As String) As String
        Dim sValue As String = FindValue(sName)
        If IsNothing(sValue) Then Return sDefault
        Return sValue
    End Function

    Public Function GetIntegerFeatureValue(ByVal sName As String, ByVal nDefault As Integer) As Integer
        Dim nValue As Integer
        If Integer.TryParse(GetFeatureValue(sName, ""), NumberStyles.Integer, CultureInfo.InvariantCulture, nValue) Then
            Return nValue
        End If
        Return nDefault
    End Function

    Public Function GetDoubleFeatureValue(ByVal sName As String, ByVal dDefault As Double) As Double
        Dim dValue As Double
        If Double.TryParse(GetFeatureValue(sName, ""), NumberStyles.Float, CultureInfo.InvariantCulture, dValue) Then
            Return dValue
        End If
        Return dDefault
    End Function

    ''' <summary>
    ''' 1/0, true/false and yes/no; a bare "-name" is True. Anything else gives the default.
    ''' </summary>
    Public Function GetBooleanFeatureValue(ByVal sName As String, ByVal bDefault As Boolean) As Boolean
        Dim sValue As String = FindValue(sName)
        If IsNothing(sValue) Then Return bDefault
        Select Case sValue.Trim().ToLower
            Case "", "1", "true", "yes"
                Return True
            Case "0", "false", "no"
                Return False
        End Select
        Return bDefault
    End Function

    ''' <summary>
    ''' "RRGGBB" hex (a leading "#" is allowed) or a colour name such as "red".
    ''' </summary>
    Public Function GetColorFeatureValue(ByVal sName As String, ByVal clrDefault As Color) As Color
        Dim sValue As String = GetFeatureValue(sName, "").Trim().TrimStart("#"c)
        Dim nRGB As Integer
        If sValue.Length = 6 AndAlso Integer.TryParse(sValue, NumberStyles.HexNumber, CultureInfo.InvariantCulture, nRGB) Then
            Return Color.FromArgb(255, Color.FromArgb(nRGB))
        End If
        Dim clr As Color = Color.FromName(sValue)
        If clr.IsKnownColor Then Return clr
        Return clrDefault
    End Function

    Public Function GetPositionFeatureValue(ByVal sName As String, ByVal sDefault As String) As Position
        Return StrToPosition(GetFeatureValue(sName, sDefault))
    End Function

    ''' <summary>
    ''' The arguments after the program as one line, for the log.
    ''' </summary>
    Public Function GetCommandLine() As String
        If m_saArgs.Length < 2 Then Return ""
        Return String.Join(" ", m_saArgs, 1, m_saArgs.Length - 1)
    End Function

    Public Shared Function StrToValue(ByVal s As String, ByVal sDefault As String) As String
        If String.IsNullOrEmpty(s) Then Return sDefault
        Return s
    End Function

    ''' <summary>
    ''' left, top, right, bottom or center in any letter case; anything else gives center.
    ''' </summary>
    Public Shared Function StrToPosition(ByVal s As String) As Position
        Select Case s.Trim().ToLower
            Case "left"
                Return Position.left
            Case "top"
                Return Position.top
            Case "right"
                Return Position.right
            Case "bottom"
                Return Position.bottom
        End Select
        Return Position.center
    End Function

End Class
