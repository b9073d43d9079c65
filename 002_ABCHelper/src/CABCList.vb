Imports System.IO
Imports System.Printing
Imports System.Windows
Imports System.Drawing.Printing
Imports WebSupergoo.ABCpdf10
Imports WebSupergoo.ABCpdf10.Objects

''' <summary>
''' Wrapper for page numbers list (for MT convert.) and access function 
''' </summary>
Public Class CListOfPages
    Private m_ListPages As List(Of Integer) = Nothing
    Public m_nActualItemPos As Integer = 0

    Public Sub New(ByVal list As List(Of Integer))
        ' The list is stored as it is, so it stays shared with the caller.
        m_ListPages = list
    End Sub

    ''' <summary>
    ''' This copies positions nFrom to nTo, both included; a negative nTo means up to the last item.
    ''' For example, nFrom 2 and nTo 4 copies 3 items. If nTo is less than nFrom, the list is empty.
    ''' </summary>
    Public Sub New(ByRef src As CListOfPages, Optional nFrom As Integer = 0, Optional nTo As Integer = -1)
        If nTo < 0 Then nTo = src.GetItemsCount - 1
        m_ListPages = New List(Of Integer)
        For i As Integer = 0 To nTo - nFrom
            m_ListPages.Add(src.GetItem(nFrom + i))
        Next
    End Sub

    ''' <summary>
    ''' This also moves the current position that IsPageInRange checks.
    ''' </summary>
    Public Function GetItem(nPos As Integer) As Integer
        m_nActualItemPos = nPos
        Return m_ListPages.Item(m_nActualItemPos)
    End Function

    Public Function GetItemsCount() As Integer
        ' A list that was never set counts as empty.
        If IsNothing(m_ListPages) Then Return 0
        Return m_ListPages.Count
    End Function

    Public Function IsPageInRange() As Boolean
        Return m_nActualItemPos < GetItemsCount()
    End Function
End Class

''' <summary>
''' Helpres as a item for atomatic working thread.
''' </summary>
Public Class CABCListItem
    Public m_abcDoc As Doc = Nothing            ' loaded document
    Public m_sSrcFilePath As String = Nothing   ' path to source input file
    Public m_sLoadedFilePath As String = Nothing   ' path to loaded file
    Public m_PapSize As PaperSize = Nothing
    Public m_bAllPages As Boolean = False       ' holds only the selected pages, so all of them are taken

    Public Sub New()

    End Sub

    Public Sub New(ByVal abcDoc As Doc, ByVal srcPath As String, ByVal loadedPath As String, ByVal papSize As PaperSize)
        m_abcDoc = abcDoc
        m_sSrcFilePath = srcPath
        m_sLoadedFilePath = loadedPath
        m_PapSize = papSize
    End Sub

    Public Sub Dispose()
        ' After the first call the document is Nothing, so calling Dispose again does nothing.
        If Not IsNothing(m_abcDoc) Then
            m_abcDoc.Clear()
            m_abcDoc.Dispose()
            m_abcDoc = Nothing
        End If
    End Sub

End Class
