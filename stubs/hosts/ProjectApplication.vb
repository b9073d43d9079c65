' Stand-in for the COM server "MSProject.Application": FileOpenEx reads a plan from the file itself
' (its text split on form feeds, one printed page per part) as the active project, DocumentExport
' writes that many pages as PDF or XPS, FileCloseEx closes it.
Imports System.Runtime.InteropServices

<ProgId("MSProject.Application")>
Public Class CProjectApplication
    Public ReadOnly Property Version As String = "16.0"
    Public ReadOnly Property ActiveProject As CProjectDocument

    Public Function FileOpenEx(ByVal Name As String, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal Merge As Object = Nothing, _
      Optional ByVal TaskInformation As Object = Nothing, Optional ByVal Table As Object = Nothing, Optional ByVal Sheet As Object = Nothing, _
      Optional ByVal NoAuto As Object = Nothing, Optional ByVal UserID As Object = Nothing, Optional ByVal DatabasePassWord As Object = Nothing, _
      Optional ByVal FormatID As Object = Nothing, Optional ByVal Map As Object = Nothing, Optional ByVal openPool As Object = Nothing) As Boolean
        _ActiveProject = New CProjectDocument(CHostDocument.ReadPages(Name))
        Return True
    End Function

    ''' <summary>
    ''' FileType 0 (projPDF) or 1 (projXPS); the active project's pages.
    ''' </summary>
    Public Sub DocumentExport(ByVal FileName As String, Optional ByVal FileType As Object = Nothing)
        If IsNothing(ActiveProject) Then Throw New InvalidOperationException("No project is open.")
        If CHostDocument.IsGiven(FileType) AndAlso CInt(FileType) = 1 Then
            CHostDocument.WriteXps(ActiveProject.m_lstPages, FileName)
        Else
            CHostDocument.WritePdf(ActiveProject.m_lstPages, FileName)
        End If
    End Sub

    Public Function FileCloseEx(Optional ByVal Save As Object = Nothing) As Boolean
        _ActiveProject = Nothing
        Return True
    End Function

    Public Sub Quit()
        _ActiveProject = Nothing
    End Sub
End Class

Public Class CProjectDocument
    Friend ReadOnly m_lstPages As List(Of CHostPage)
    Friend Sub New(ByVal lstPages As List(Of CHostPage))
        m_lstPages = lstPages
    End Sub
End Class
