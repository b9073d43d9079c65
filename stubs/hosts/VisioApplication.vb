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
    Public Function OpenEx(ByVal FileName As String, ByVal Flags As Integer) As CVisioDocument
        Return New CVisioDocument(CHostDocument.ReadPages(FileName).Count)
    End Function
End Class

Public Class CVisioDocument
    Public ReadOnly Property Pages As CHostPageCollection
    Friend Sub New(ByVal nPages As Integer)
        Pages = New CHostPageCollection(nPages)
    End Sub
    Public Sub Close()
    End Sub
End Class
