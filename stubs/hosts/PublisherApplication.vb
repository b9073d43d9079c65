' Stand-in for the COM server "Publisher.Application": Open reads a publication from the file itself
' (its text split on form feeds, one page per part) and answers its Pages.Count.
Imports System.Runtime.InteropServices

<ProgId("Publisher.Application")>
Public Class CPublisherApplication
    Public ReadOnly Property Version As String = "16.0"

    Public Function Open(ByVal Filename As String, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal AddToRecentFiles As Object = Nothing, _
      Optional ByVal SaveChanges As Object = Nothing) As CHostPagedDocument
        Return New CHostPagedDocument(CHostDocument.ReadPages(Filename).Count)
    End Function

    Public Sub Quit()
    End Sub
End Class
