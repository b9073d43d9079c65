''' <summary>
''' Opens mail files in one hidden Outlook instance, saves each as a Word document in the helper
''' folder and counts its pages through the Word helper; colour pages are counted by the ABC
''' helper on the PDF that the Word helper makes of that document.
''' </summary>
Public Class COutlookHelper
    Implements IDisposable

#Region "members"
    ''' <summary>
    ''' The ProgID passed to CreateObject.
    ''' </summary>
    Private Const m_sCOMServerID As String = "Outlook.Application"
    ''' <summary>
    ''' Created only when ProcessFile finds no live server, then reused across calls until Dispose
    ''' quits it.
    ''' </summary>
    Private m_COMSrv As Object = Nothing
    ''' <summary>
    ''' Receives the saved .doc files and the per-call PDF subfolders.
    ''' </summary>
    Private m_sHelperFolder As String = Nothing
    Private m_WordHelper As CWordHelper = Nothing
    Private m_ABCHelper As CABCHelper = Nothing
    ''' <summary>
    ''' Set from each exchange in ProcessFile, so OpenFile logs to the current caller's log.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing
#End Region

    Public Sub New(ByVal sHelperFolder As String, ByVal wordHelper As CWordHelper, ByVal abcHelper As CABCHelper)
        m_sHelperFolder = sHelperFolder
        m_WordHelper = wordHelper
        m_ABCHelper = abcHelper
    End Sub

    ''' <summary>
    ''' Does nothing if no server was ever created; errors from Quit or release are swallowed, so
    ''' Dispose does not throw from them.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If IsNothing(m_COMSrv) Then Exit Sub
        Try
            m_COMSrv.Quit()
            CCOMHelper.ReleaseCOMServer(m_COMSrv)
        Catch ex As Exception
        End Try
    End Sub

#Region "private part"

    ''' <summary>
    ''' Reading Version is a cheap late-bound call; any exception counts as a dead server, and
    ''' ProcessFile then creates a new one.
    ''' </summary>
    Private Function Ping(ByVal appServer As Object) As Boolean
        If IsNothing(appServer) Then Return False
        Try
            Dim x As Object = appServer.Version
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As ERetCode
        ' Reset first so a failed CreateObject leaves no stale reference behind.
        appServer = Nothing
        Try
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return ERetCode.rc_COMServerCreationFailed
        End Try
        Return ERetCode.rc_Ok
    End Function

    Private Function OpenFile(ByVal sFile As String, ByRef mailItem As Object) As ERetCode
        mailItem = Nothing
        Try
            ' The session opens the file as a standalone item; an exception is logged and mapped
            ' to rc_FileLoadingFailed.
            mailItem = m_COMSrv.Session.OpenSharedItem(sFile)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "COutlookHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileLoadingFailed
        End Try
        If Not CCOMHelper.ValidateObject(mailItem) Then Return ERetCode.rc_FileLoadingFailed
        Return ERetCode.rc_Ok
    End Function

    Private Sub CloseDoc(ByRef mailItem As Object)
        If Not CCOMHelper.ValidateObject(mailItem) Then Exit Sub
        Try
            ' Discarding ensures nothing is written back to the mail file. ByRef lets the caller's
            ' variable be cleared, and errors are ignored.
            mailItem.Close(Constants.olDiscard)
            CCOMHelper.ReleaseCOMServer(mailItem)
            mailItem = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Private Function ProcessFile(ByRef dataExchange As IDocInfo.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        ' The order is: take the log path, make sure a server answers, open the item, run fpf,
        ' then close. If opening fails it returns early with nothing to close.
        Dim rc As ERetCode = ERetCode.rc_UndefinedError
        m_sLogFilePath = dataExchange.sLogFilePath

        If Not Ping(m_COMSrv) Then
            rc = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If rc <> ERetCode.rc_Ok Then Return rc
        End If

        Dim mailItem As Object = Nothing
        rc = OpenFile(dataExchange.sFile, mailItem)
        If rc <> ERetCode.rc_Ok Then Return rc

        rc = fpf(mailItem, dataExchange)

        CloseDoc(mailItem)
        Return rc
    End Function

    ''' <summary>
    ''' Saves the message as a Word document in the helper folder and returns its path.
    ''' </summary>
    Private Function SaveAsDoc(ByVal mailItem As Object, ByVal sFile As String) As String
        ' The .doc path is built in the helper folder from the mail's file name plus ".doc" and
        ' passed through CreateUnicueFileName.
        Dim sDocFile As String = CFileTools2.CreateUnicueFileName(CFileTools2.CombinePath(m_sHelperFolder, CFileTools2.GetFileName(sFile) & ".doc"), False)
        mailItem.SaveAs(sDocFile, Constants.olDOC)
        Return sDocFile
    End Function

    ''' <summary>
    ''' The Word helper counts the saved document's pages and applies the page range.
    ''' </summary>
    Private Function CalculateTotalPagesQuantity(ByVal mailItem As Object, ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Try
            ' Built from the caller's exchange; only its file is replaced by the saved document,
            ' and only nPages is carried back.
            Dim wordExchange As New IDocInfo.GetInfo_DataExchange(dataExchange)
            wordExchange.sFile = SaveAsDoc(mailItem, dataExchange.sFile)
            Dim rc As ERetCode = m_WordHelper.CalculateTotalPagesQuantity(wordExchange)
            dataExchange.nPages = wordExchange.nPages
            Return rc
        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "COutlookHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        ' Reached only after an exception has been logged.
        Return ERetCode.rc_FileConvertingFailed
    End Function

    ''' <summary>
    ''' The Word helper converts the saved document to PDF in a folder of its own, so the PDF is
    ''' the only file there; the ABC helper counts its colour and grey pages within the range.
    ''' </summary>
    Private Function CalculateColorPagesQuantity(ByVal mailItem As Object, ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Try
            Dim convertExchange As New IDocInfo.Convert_DataExchange
            convertExchange.sFile = SaveAsDoc(mailItem, dataExchange.sFile)
            convertExchange.sLogFilePath = dataExchange.sLogFilePath
            convertExchange.nTimeoutInMilliseconds = dataExchange.nTimeoutInMilliseconds
            convertExchange.helperID = IDocInfo.EHelperID.Word
            convertExchange.outFileType = IDocInfo.EFileType.pdf
            ' A fresh random subfolder, so the "*.pdf" search below finds this conversion's PDF.
            convertExchange.sOutFolder = CFileTools2.CombinePath(m_sHelperFolder, "outlook-" & IO.Path.GetRandomFileName())
            CFileTools2.CreateFolder(convertExchange.sOutFolder)
            Dim rc As ERetCode = m_WordHelper.ConvertFile(convertExchange)
            ' A failed conversion is returned as it is, and no colour count is made.
            If rc <> ERetCode.rc_Ok Then Return rc

            Dim abcExchange As New IDocInfo.GetInfo_DataExchange(dataExchange)
            abcExchange.sFile = IO.Directory.GetFiles(convertExchange.sOutFolder, "*.pdf")(0)
            ' Any password given for the mail is not passed on for the PDF made here.
            abcExchange.sPassword = ""
            rc = m_ABCHelper.CalculateColorPagesQuantity(abcExchange)
            dataExchange.nColorPages = abcExchange.nColorPages
            dataExchange.nGrayPages = abcExchange.nGrayPages
            Return rc
        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "COutlookHelper::CalculateColorPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        Return ERetCode.rc_FileConvertingFailed
    End Function

#End Region

#Region "public part"

    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        ' AddressOf picks the private two-argument overload, the one that matches the
        ' FileProcessingFunc delegate.
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

    Public Function CalculateColorPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Return ProcessFile(dataExchange, AddressOf CalculateColorPagesQuantity)
    End Function

#End Region

End Class
