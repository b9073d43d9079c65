' Stand-in for the COM server "SolidEdge.Application": Documents.Open reads a draft from the file
' itself (its text split on form feeds, one sheet per part) and SaveAs writes it as PDF.
Imports System.Runtime.InteropServices

<ProgId("SolidEdge.Application")>
Public Class CSolidEdgeApplication
    Public Property Visible As Boolean = False
    Public ReadOnly Property Documents As New CSolidEdgeDocuments()

    Public Sub Quit()
    End Sub
End Class

Public Class CSolidEdgeDocuments
    Public Function Open(ByVal Filename As String) As CSolidEdgeDocument
        Return New CSolidEdgeDocument(CHostDocument.ReadPages(Filename))
    End Function
End Class

Public Class CSolidEdgeDocument
    Private ReadOnly m_lstPages As List(Of CHostPage)
    Friend Sub New(ByVal lstPages As List(Of CHostPage))
        m_lstPages = lstPages
    End Sub

    ''' <summary>
    ''' The format follows the extension; only ".pdf" is written.
    ''' </summary>
    Public Sub SaveAs(ByVal NewName As String)
        If IO.Path.GetExtension(NewName).ToLower() <> ".pdf" Then Throw New NotSupportedException("Only PDF is written.")
        CHostDocument.WritePdf(m_lstPages, NewName)
    End Sub

    Public Sub Close()
    End Sub
End Class
