' Defines the pieces for rendering pages on several threads. CThreadItem pairs a thread with an
' integer id, and CRenderingWorker is a base whose SetData and DoRenderPage do nothing until
' overridden. CMTProcessing keeps the shared helper data and rendering settings and fixes its
' thread limit on construction.
Imports System.Threading
Public Class CThreadItem
    Public m_Thread As Thread = Nothing
    Public m_ID As Integer = -1

    Public Sub New(ByRef th As Thread, id As Integer)
        m_Thread = th
        m_ID = id
    End Sub

End Class

Public Class CRenderingWorker

    Public m_abcItem As CABCListItem = Nothing
    Public m_nPageNum As Integer = 0
    Public m_Data As CABCHelperData = Nothing
    Public m_RPS As CRenderingPageSettings = Nothing
    Public m_listOfRenderedPages As CListOfRenderedPages = Nothing

    Public Sub New()

    End Sub

    Public Overridable Sub SetData(ByRef abcItem As CABCListItem, ByVal nPage As Integer, ByRef data As CABCHelperData, ByRef rps As CRenderingPageSettings, ByRef listOfRenderedPages As CListOfRenderedPages)

    End Sub

    Public Overridable Sub DoRenderPage()

    End Sub

End Class

Class CMTProcessing

    Private m_Data As CABCHelperData = Nothing
    Private m_renderingPageSettings As CRenderingPageSettings = Nothing

    Private m_nMaxThreadsQty As Integer = -1

    Public Sub New(ByRef data As CABCHelperData, ByRef renderingPageSettings As CRenderingPageSettings)
        m_Data = data
        m_renderingPageSettings = renderingPageSettings

        ' A command-line limit of -1 means use CUtilites.GetMaxThreadsQty; any other value,
        ' including zero, is taken as given.
        If (-1 = m_Data.m_cmdSet.m_nMaxThreadsQty) Then
            m_nMaxThreadsQty = CInt(CUtilites.GetMaxThreadsQty())
        Else
            m_nMaxThreadsQty = m_Data.m_cmdSet.m_nMaxThreadsQty
        End If

    End Sub

End Class
