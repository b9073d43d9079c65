' Holds descriptive metadata for a document as plain strings, together with attached file names
' and the size of its first page; everything starts empty or zero.
Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' TInfoData
''' </summary>
''' <remarks></remarks>
Public Class CInfoData

    Public m_saAttachedFilesList As List(Of String) = Nothing
    Public m_FirstPageSize As New SizeF()

    Public m_sTitle As String = Nothing
    Public m_sAuthor As String = Nothing
    Public m_sSubject As String = Nothing
    Public m_sCreator As String = Nothing
    Public m_sProducer As String = Nothing
    Public m_sCreationDate As String = Nothing
    Public m_sModDate As String = Nothing

    Public Sub New()

    End Sub

    ''' <summary>
    ''' A new attachment list is made only when the source has one, so adding names to the copy
    ''' leaves the source unchanged; SizeF copies by value and strings are immutable, so the copy is
    ''' independent.
    ''' </summary>
    Public Sub New(ByRef infoData As CInfoData)
        If (Not IsNothing(infoData.m_saAttachedFilesList)) Then
            m_saAttachedFilesList = New List(Of String)
            For Each sFileName As String In infoData.m_saAttachedFilesList
                m_saAttachedFilesList.Add(sFileName)
            Next
        End If

        m_FirstPageSize = infoData.m_FirstPageSize
        m_sTitle = infoData.m_sTitle
        m_sAuthor = infoData.m_sAuthor
        m_sSubject = infoData.m_sSubject
        m_sCreator = infoData.m_sCreator
        m_sProducer = infoData.m_sProducer
        m_sCreationDate = infoData.m_sCreationDate
        m_sModDate = infoData.m_sModDate

    End Sub


End Class ' class CInfoData
