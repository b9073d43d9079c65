''' <summary>
''' Opens project plans in one Project instance, reused across calls, exports each as a PDF to
''' the helper folder and counts that PDF's pages through the ABC helper; Dispose quits it.
''' </summary>
Public Class CProjectHelper
    Implements IDisposable

    ''' <summary>
    ''' The ProgID passed to CreateObject.
    ''' </summary>
    Private Const m_sCOMServerID As String = "MSProject.Application"
    ''' <summary>
    ''' Created only when ProcessFile finds no live server, and kept until Dispose.
    ''' </summary>
    Private m_COMSrv As Object = Nothing
    Private m_sHelperFolder As String = Nothing
    Private m_ABCHelper As CABCHelper = Nothing
    ''' <summary>
    ''' Set from each exchange in ProcessFile so that OpenFile logs to the current caller's log.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing

    Public Sub New(ByVal sHelperFolder As String, ByVal abcHelper As CABCHelper)
        m_sHelperFolder = sHelperFolder
        m_ABCHelper = abcHelper
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Does nothing if no server was made; errors from Quit or release are swallowed.
        If IsNothing(m_COMSrv) Then Exit Sub
        Try
            m_COMSrv.Quit()
            CCOMHelper.ReleaseCOMServer(m_COMSrv)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reading Version probes the server; any exception means ProcessFile must create a new one.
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
        ' Reset first so a failed CreateObject leaves no stale reference.
        appServer = Nothing
        Try
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return ERetCode.rc_COMServerCreationFailed
        End Try
        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' Opens read-only (the twelfth argument opens a resource pool read-only too); the opened
    ''' plan becomes the active project.
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, ByRef projDoc As Object) As ERetCode
        projDoc = Nothing
        Try
            m_COMSrv.FileOpenEx(sFile, True, , , , , , , , , , Constants.projPoolReadOnly)
            projDoc = m_COMSrv.ActiveProject
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CProjectHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileLoadingFailed
        End Try
        ' A plan that opened without error but gives no valid active project still counts as a
        ' load failure.
        If Not CCOMHelper.ValidateObject(projDoc) Then Return ERetCode.rc_FileLoadingFailed
        Return ERetCode.rc_Ok
    End Function

    Private Sub CloseDoc(ByRef projDoc As Object)
        If Not CCOMHelper.ValidateObject(projDoc) Then Exit Sub
        Try
            ' FileCloseEx acts on the application's active project rather than on projDoc, so it
            ' must run while this plan is still active; projDoNotSave discards any changes.
            m_COMSrv.FileCloseEx(Constants.projDoNotSave)
            CCOMHelper.ReleaseCOMServer(projDoc)
            projDoc = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Private Function ProcessFile(ByRef dataExchange As IDocInfo.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        ' The order is: log path, live server, open, fpf, close. A failed open returns early with
        ' nothing to close.
        Dim rc As ERetCode = ERetCode.rc_UndefinedError
        m_sLogFilePath = dataExchange.sLogFilePath

        If Not Ping(m_COMSrv) Then
            rc = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If rc <> ERetCode.rc_Ok Then Return rc
        End If

        Dim projDoc As Object = Nothing
        rc = OpenFile(dataExchange.sFile, projDoc)
        If rc <> ERetCode.rc_Ok Then Return rc

        rc = fpf(projDoc, dataExchange)

        CloseDoc(projDoc)
        Return rc
    End Function

    ''' <summary>
    ''' The ABC helper counts the exported PDF and applies the page range.
    ''' </summary>
    Private Function CalculateTotalPagesQuantity(ByVal projDoc As Object, ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Try
            ' The PDF path is built in the helper folder from the plan's file name plus ".pdf" and
            ' passed through CreateUnicueFileName.
            Dim sPDFFile As String = CFileTools2.CreateUnicueFileName(CFileTools2.CombinePath(m_sHelperFolder, CFileTools2.GetFileName(dataExchange.sFile) & ".pdf"), False)
            ' DocumentExport is called on the application, so it exports whichever project
            ' OpenFile left active.
            m_COMSrv.DocumentExport(sPDFFile, Constants.projPDF)
            Dim abcExchange As New IDocInfo.GetInfo_DataExchange(dataExchange)
            abcExchange.sFile = sPDFFile
            Dim rc As ERetCode = m_ABCHelper.CalculateTotalPagesQuantity(abcExchange)
            ' Only nPages is carried back to the caller's exchange.
            dataExchange.nPages = abcExchange.nPages
            Return rc
        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "CProjectHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        ' Reached only after an exception has been logged.
        Return ERetCode.rc_FileConvertingFailed
    End Function

    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        ' AddressOf selects the private two-argument overload, the one that matches
        ' FileProcessingFunc.
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

End Class
