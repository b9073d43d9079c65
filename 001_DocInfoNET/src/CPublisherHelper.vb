''' <summary>
''' Counts the pages of publications in one hidden Publisher instance, reused across calls;
''' Dispose quits it.
''' </summary>
Public Class CPublisherHelper
    Implements IDisposable

    ''' <summary>
    ''' The ProgID passed to CreateObject.
    ''' </summary>
    Private Const m_sCOMServerID As String = "Publisher.Application"
    ''' <summary>
    ''' Created lazily by ProcessFile, reused across calls, and quit in Dispose.
    ''' </summary>
    Private m_COMSrv As Object = Nothing
    Private m_sLogFilePath As String = Nothing

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Does nothing if no server exists; errors from Quit or release are swallowed.
        If IsNothing(m_COMSrv) Then Exit Sub
        Try
            m_COMSrv.Quit()
            CCOMHelper.ReleaseCOMServer(m_COMSrv)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reading Version probes the server; an exception makes ProcessFile create a new one.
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
    ''' Opens read-only, not added to the recent files; an open publication is closed without
    ''' saving.
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, ByRef pubDoc As Object) As ERetCode
        pubDoc = Nothing
        Try
            pubDoc = m_COMSrv.Open(sFile, True, False, Constants.pbDoNotSaveChanges)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPublisherHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileLoadingFailed
        End Try
        ' An Open call that returns an invalid object also counts as a load failure.
        If Not CCOMHelper.ValidateObject(pubDoc) Then Return ERetCode.rc_FileLoadingFailed
        Return ERetCode.rc_Ok
    End Function

    Private Sub CloseDoc(ByRef pubDoc As Object)
        If Not CCOMHelper.ValidateObject(pubDoc) Then Exit Sub
        Try
            ' The publication is closed, then its COM reference is released and the caller's
            ' variable cleared; errors are ignored.
            pubDoc.Close()
            CCOMHelper.ReleaseCOMServer(pubDoc)
            pubDoc = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Private Function ProcessFile(ByRef dataExchange As IDocInfo.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        ' The order is: log path, live server, open, fpf, close. A failed open returns before
        ' anything needs closing.
        Dim rc As ERetCode = ERetCode.rc_UndefinedError
        m_sLogFilePath = dataExchange.sLogFilePath

        If Not Ping(m_COMSrv) Then
            rc = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If rc <> ERetCode.rc_Ok Then Return rc
        End If

        Dim pubDoc As Object = Nothing
        rc = OpenFile(dataExchange.sFile, pubDoc)
        If rc <> ERetCode.rc_Ok Then Return rc

        rc = fpf(pubDoc, dataExchange)

        CloseDoc(pubDoc)
        Return rc
    End Function

    Private Function CalculateTotalPagesQuantity(ByVal pubDoc As Object, ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Try
            ' The page count comes straight from the publication and is filtered by the range; for
            ' example, 2 pages with a blank range gives 2.
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(pubDoc.Pages.Count, dataExchange.sPagesRange)
            Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "CPublisherHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        ' Only an exception reaches this line, and here it is answered with rc_UndefinedError.
        Return ERetCode.rc_UndefinedError
    End Function

    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        ' AddressOf binds the private two-argument overload to FileProcessingFunc.
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

End Class
