' Stand-in for the COM server "com.sun.star.ServiceManager" of the office suite: its Desktop loads a
' component from a file URL (ODF by the page count meta.xml records, other files as text split on
' form feeds), text documents answer their page count through the view cursor, and storeToURL with a
' *_pdf_Export filter writes that many pages as PDF.
Imports System.Runtime.InteropServices

<ProgId("com.sun.star.ServiceManager")>
Public Class COOServiceManager
    Public Function createInstance(ByVal ServiceSpecifier As String) As Object
        If ServiceSpecifier <> "com.sun.star.frame.Desktop" Then Throw New COMException("Unknown service " & ServiceSpecifier)
        Return New COODesktop()
    End Function

    Public Function Bridge_GetStruct(ByVal StructName As String) As COOPropertyValue
        If StructName <> "com.sun.star.beans.PropertyValue" Then Throw New COMException("Unknown struct " & StructName)
        Return New COOPropertyValue()
    End Function
End Class

Public Class COOPropertyValue
    Public Property Name As String
    Public Property Value As Object
End Class

Public Class COODesktop

    Public Function loadComponentFromURL(ByVal URL As String, ByVal TargetFrameName As String, ByVal SearchFlags As Integer, ByVal Arguments As Object()) As COOComponent
        Dim sFile As String = New Uri(URL).LocalPath
        Return New COOComponent(CHostDocument.ReadPages(sFile), CHostDocument.OdfMediaType(sFile))
    End Function

    Public Sub terminate()
    End Sub
End Class

Public Class COOComponent
    Private ReadOnly m_lstPages As List(Of CHostPage)
    Public ReadOnly Property currentController As COOController

    Friend Sub New(ByVal lstPages As List(Of CHostPage), ByVal sMediaType As String)
        m_lstPages = lstPages
        currentController = New COOController(lstPages.Count, IsNothing(sMediaType) OrElse sMediaType.EndsWith(".text"))
    End Sub

    ''' <summary>
    ''' Only the PDF export filters (writer_pdf_Export, draw_pdf_Export, ...) are written.
    ''' </summary>
    Public Sub storeToURL(ByVal URL As String, ByVal Arguments As Object())
        Dim oFilter As COOPropertyValue = Arguments.Cast(Of COOPropertyValue)().FirstOrDefault(Function(p) p.Name = "FilterName")
        If IsNothing(oFilter) OrElse Not CStr(oFilter.Value).EndsWith("_pdf_Export") Then Throw New COMException("No PDF export filter given.")
        CHostDocument.WritePdf(m_lstPages, New Uri(URL).LocalPath)
    End Sub

    Public Sub close(ByVal DeliverOwnership As Boolean)
    End Sub
End Class

''' <summary>
''' Only text documents have a view cursor; other components throw from getViewCursor.
''' </summary>
Public Class COOController
    Private ReadOnly m_nPages As Integer
    Private ReadOnly m_bText As Boolean

    Friend Sub New(ByVal nPages As Integer, ByVal bText As Boolean)
        m_nPages = nPages
        m_bText = bText
    End Sub

    Public Function getViewCursor() As COOViewCursor
        If Not m_bText Then Throw New COMException("The component has no text view cursor.")
        Return New COOViewCursor(m_nPages)
    End Function
End Class

Public Class COOViewCursor
    Private ReadOnly m_nPages As Integer
    Private m_nPage As Integer = 1

    Friend Sub New(ByVal nPages As Integer)
        m_nPages = nPages
    End Sub

    Public Function jumpToLastPage() As Boolean
        m_nPage = m_nPages
        Return True
    End Function

    Public Function getPage() As Short
        Return CShort(m_nPage)
    End Function
End Class
