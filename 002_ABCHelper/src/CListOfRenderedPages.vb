''' <summary>
''' Wraps a list of rendered-page records with a position cursor. GetItem stores the requested index
''' in m_nActualItemPos even when it is past the end, returning Nothing then; Clear resets the
''' cursor to zero.
''' </summary>
Public Class CListOfRenderedPages

    Private m_List As List(Of CRenderedPageData) = New List(Of CRenderedPageData)()
    Public m_nActualItemPos As Integer = 0

    Public Function GetItem(ByVal nPos As Integer) As CRenderedPageData
        m_nActualItemPos = nPos

        If (GetItemsCount() <= m_nActualItemPos) Then
            Return Nothing
        End If

        Return m_List(m_nActualItemPos)

    End Function

    Public Function GetItemsCount() As Integer
        Return m_List.Count
    End Function

    Public Sub Add(ByVal rpd As CRenderedPageData)
        m_List.Add(rpd)
    End Sub

    Public Sub Clear()
        m_List.Clear()
        m_nActualItemPos = 0
    End Sub
End Class
