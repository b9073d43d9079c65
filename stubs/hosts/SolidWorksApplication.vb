' Stand-in for the COM server "SldWorks.Application": OpenDoc6 reads a drawing from the file itself
' (its text split on form feeds, one sheet per part), answering GetSheetCount and GetTitle; CloseDoc
' closes it by title.
Imports System.Runtime.InteropServices

<ProgId("SldWorks.Application")>
Public Class CSldWorksApplication
    Public Property Visible As Boolean = False
    Private ReadOnly m_lstOpen As New List(Of CSldWorksDocument)

    Public Function OpenDoc6(ByVal FileName As String, ByVal Type As Integer, ByVal Options As Integer, ByVal Configuration As String, _
      ByRef Errors As Integer, ByRef Warnings As Integer) As CSldWorksDocument
        Dim oDoc As New CSldWorksDocument(IO.Path.GetFileName(FileName), CHostDocument.ReadPages(FileName).Count)
        m_lstOpen.Add(oDoc)
        Errors = 0
        Warnings = 0
        Return oDoc
    End Function

    Public Sub CloseDoc(ByVal Name As String)
        m_lstOpen.RemoveAll(Function(d) d.GetTitle() = Name)
    End Sub

    Public Sub ExitApp()
        m_lstOpen.Clear()
    End Sub
End Class

Public Class CSldWorksDocument
    Private ReadOnly m_sTitle As String
    Private ReadOnly m_nSheets As Integer
    Friend Sub New(ByVal sTitle As String, ByVal nSheets As Integer)
        m_sTitle = sTitle
        m_nSheets = nSheets
    End Sub
    Public Function GetTitle() As String
        Return m_sTitle
    End Function
    Public Function GetSheetCount() As Integer
        Return m_nSheets
    End Function
End Class
