''' <summary>
''' Class TAbcHelperData
''' </summary>
''' <remarks></remarks>
Public Class CABCHelperData

    ' "сырые" настройки из ком строки
    Public m_cmdSet As CCMDSettings = Nothing
    Public m_hlpVars As CHelperVariables = Nothing
    Public m_InfoData As CInfoData = Nothing

    ''' <summary>
    ''' Copies by building new CCMDSettings, CHelperVariables and CInfoData from the source's
    ''' members, so the copy shares none of these three objects with the source.
    ''' </summary>
    Public Sub New(ByRef data As CABCHelperData)
        m_cmdSet = New CCMDSettings(data.m_cmdSet)
        m_hlpVars = New CHelperVariables(data.m_hlpVars)
        m_InfoData = New CInfoData(data.m_InfoData)
    End Sub

    Public Sub New(ByRef cmdArgs() As String)

        ' Settings are built first because the printer name handed to the helper variables below
        ' is read from them.
        m_cmdSet = New CCMDSettings(cmdArgs)
        m_hlpVars = New CHelperVariables()
        m_InfoData = New CInfoData()

        ' Handle enum printer settings
        m_hlpVars.SetPrinterData(m_cmdSet.m_sPrinterName)

    End Sub

    ''' <summary>
    ''' This and the three log methods below only forward the message to the settings object.
    ''' </summary>
    Public Sub SpannedMsgToLog(ByRef msg As String)
        m_cmdSet.SpannedMsgToLog(msg)
    End Sub

    Public Sub ErrorMsgToLog(ByRef msg As String)
        m_cmdSet.ErrorMsgToLog(msg)
    End Sub

    Public Sub WarningMsgToLog(ByRef msg As String)
        m_cmdSet.WarningMsgToLog(msg)
    End Sub

    Public Sub TextMsgToLog(ByRef msg As String)
        m_cmdSet.TextMsgToLog(msg)
    End Sub

End Class ' class TABCHelperData
