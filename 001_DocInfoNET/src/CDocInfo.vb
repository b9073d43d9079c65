''' <summary>
''' Guards access to a lazily created CDIHelper. InitDocInfo creates the helper once, and
''' ReleaseDocInfo disposes it and clears it. GetDocInfo and ConvertFile forward to the helper only
''' while it exists and the exchange object is set; otherwise they return rc_NotInitialized or
''' rc_InvalidDataExchangePtr.
''' </summary>
Public Class CDocInfo
    Implements IDocInfo

    Private m_DIHelper As CDIHelper = Nothing

#Region "Helper functions"

    ''' <summary>
    ''' Disposes the helper and sets the field to Nothing, so a later InitDocInfo builds a fresh
    ''' one; a second call finds Nothing and does nothing.
    ''' </summary>
    Private Sub RaleaseDI()
        If False = IsNothing(m_DIHelper) Then
            m_DIHelper.Dispose()
            m_DIHelper = Nothing
        End If
    End Sub

#End Region 'Helper functions

#Region "IDocInfo"

    Public Sub InitDocInfo() Implements IDocInfo.InitDocInfo
        If IsNothing(m_DIHelper) Then
            m_DIHelper = New CDIHelper
        End If
    End Sub

    Public Sub ReleaseDocInfo() Implements IDocInfo.ReleaseDocInfo
        If False = IsNothing(m_DIHelper) Then
            RaleaseDI()
        End If
    End Sub

    Public Function GetDocInfo(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode Implements IDocInfo.GetDocInfo
        ' The initialization check comes first, so a null exchange passed before InitDocInfo
        ' reports rc_NotInitialized.
        If True = IsNothing(m_DIHelper) Then
            Return ERetCode.rc_NotInitialized
        ElseIf True = IsNothing(dataExchange) Then
            Return ERetCode.rc_InvalidDataExchangePtr
        End If
        Return m_DIHelper.GetDocInfo(dataExchange)
    End Function

    Public Function ConvertFile(ByRef dataExchange As IDocInfo.Convert_DataExchange) As ERetCode Implements IDocInfo.ConvertFile
        If True = IsNothing(m_DIHelper) Then
            Return ERetCode.rc_NotInitialized
        ElseIf True = IsNothing(dataExchange) Then
            Return ERetCode.rc_InvalidDataExchangePtr
        End If
        Return m_DIHelper.ConvertFile(dataExchange)
    End Function

#End Region 'IDocInfo

End Class
