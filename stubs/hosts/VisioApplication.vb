' Stand-in for the COM server "Visio.InvisibleApp": Documents.OpenEx reads a drawing from the file
' itself (vsdx by the pages visio/pages/pages.xml lists, other files as text split on form feeds) and
' answers its Pages.Count.
Imports System.Runtime.InteropServices

<ProgId("Visio.InvisibleApp")>
Public Class CVisioApplication
    Public ReadOnly Property Version As String = "16.0"
    Public ReadOnly Property Documents As New CVisioDocuments()

    Public Sub Quit()
    End Sub
End Class

Public Class CVisioDocuments
    Public Function OpenEx(ByVal FileName As String, ByVal Flags As Integer) As CHostPagedDocument
        Return New CHostPagedDocument(CHostDocument.ReadPages(FileName).Count)
    End Function
End Class
