''' <summary>
''' A page range first..last. A last page of -1 means "to the last page"; "all" is the range 0..-1.
''' </summary>
Public Class CRange
    Public m_nFirst As Integer = 0
    Public m_nLast As Integer = -1

    Public Sub New(ByVal nFirst As Integer, ByVal nLast As Integer)
        m_nFirst = nFirst
        m_nLast = nLast
    End Sub

    Public Sub New(ByVal range As CRange)
        m_nFirst = range.m_nFirst
        m_nLast = range.m_nLast
    End Sub

    ''' <summary>
    ''' The common part of both ranges, or Nothing when they don't meet. A last page of -1 has no
    ''' upper bound: 3..-1 with 1..10 gives 3..10.
    ''' </summary>
    Public Function IntersectionWith(ByVal range As CRange) As CRange
        Dim nFirst As Integer = Math.Max(m_nFirst, range.m_nFirst)
        Dim nLast As Integer
        If m_nLast = -1 Then
            nLast = range.m_nLast
        ElseIf range.m_nLast = -1 Then
            nLast = m_nLast
        Else
            nLast = Math.Min(m_nLast, range.m_nLast)
        End If
        If nLast <> -1 And nLast < nFirst Then
            Return Nothing
        End If
        Return New CRange(nFirst, nLast)
    End Function

End Class

''' <summary>
''' Ranges read from strings such as "1-3, 5, 8-" or "all", kept in the given order.
''' </summary>
Public Class CRangesCollection
    Private m_Ranges As New List(Of CRange)

    ''' <summary>
    ''' Adds every comma-separated item of sRanges: "N", "N-M", "N-" (N to the last page) or "all"
    ''' (0..-1). Items that are not numbers are skipped.
    ''' </summary>
    Public Sub Add(ByVal sRanges As String)
        If IsNothing(sRanges) Then Return
        For Each sItem As String In sRanges.Split(","c)
            sItem = sItem.Trim()
            If sItem.ToLower = "all" Then
                m_Ranges.Add(New CRange(0, -1))
                Continue For
            End If
            Dim nFirst As Integer
            Dim nLast As Integer
            Dim nDashPos As Integer = sItem.IndexOf("-"c)
            If nDashPos < 0 Then
                If Integer.TryParse(sItem, nFirst) Then m_Ranges.Add(New CRange(nFirst, nFirst))
                Continue For
            End If
            If Not Integer.TryParse(sItem.Substring(0, nDashPos).Trim(), nFirst) Then Continue For
            Dim sLast As String = sItem.Substring(nDashPos + 1).Trim()
            If sLast.Length = 0 Then
                m_Ranges.Add(New CRange(nFirst, -1))
            ElseIf Integer.TryParse(sLast, nLast) Then
                m_Ranges.Add(New CRange(nFirst, nLast))
            End If
        Next
    End Sub

    Public Function GetItemsQuantity() As Integer
        Return m_Ranges.Count
    End Function

    Public Function GeItem(ByVal i As Integer) As CRange
        Return m_Ranges(i)
    End Function

    Public Sub Clear()
        m_Ranges.Clear()
    End Sub

    ''' <summary>
    ''' True when some range holds nPage; "all" holds every page.
    ''' </summary>
    Public Function IsItemInCollection(ByVal nPage As Integer) As Boolean
        For Each r As CRange In m_Ranges
            If nPage >= r.m_nFirst And (r.m_nLast = -1 Or nPage <= r.m_nLast) Then
                Return True
            End If
        Next
        Return False
    End Function

End Class
