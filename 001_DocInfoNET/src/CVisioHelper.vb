''' <summary>
''' Counts the pages of drawings in one invisible Visio instance, reused across calls; Dispose
''' quits it.
''' </summary>
Public Class CVisioHelper
    Implements IDisposable

    ''' <summary>
    ''' ProgID of Visio's invisible application, so no window is shown while files are processed.
    ''' </summary>
    Private Const m_sCOMServerID As String = "Visio.InvisibleApp"
    ''' <summary>
    ''' The Visio instance, created lazily by ProcessFile, shared by every later call and quit only
    ''' in Dispose.
    ''' </summary>
    Private m_COMSrv As Object = Nothing
    ''' <summary>
    ''' Log path of the current request, set by ProcessFile before OpenFile can need it.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Nothing to quit if no instance was ever started.
        If IsNothing(m_COMSrv) Then Exit Sub
        Try
            m_COMSrv.Quit()
            CCOMHelper.ReleaseCOMServer(m_COMSrv)
        Catch ex As Exception
        End Try
    End Sub

    Private Function Ping(ByVal appServer As Object) As Boolean
        If IsNothing(appServer) Then Return False
        Try
            ' Version is read as the liveness probe. An exception means the instance is gone and
            ' must be recreated.
            Dim x As Object = appServer.Version
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As ERetCode
        ' Cleared before creation, so failure leaves Nothing.
        appServer = Nothing
        Try
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return ERetCode.rc_COMServerCreationFailed
        End Try
        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' Opens read-only, hidden, with macros off and not in the recent files.
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, ByRef visDoc As Object) As ERetCode
        visDoc = Nothing
        Try
            ' The open flags are added together into one options value.
            visDoc = m_COMSrv.Documents.OpenEx(sFile, Constants.visOpenRO + Constants.visOpenDontList + Constants.visOpenMacrosDisabled + Constants.visOpenHidden)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CVisioHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileLoadingFailed
        End Try
        ' No exception but no document object still counts as a load failure.
        If Not CCOMHelper.ValidateObject(visDoc) Then Return ERetCode.rc_FileLoadingFailed
        Return ERetCode.rc_Ok
    End Function

    Private Sub CloseDoc(ByRef visDoc As Object)
        ' Nothing to close when opening failed.
        If Not CCOMHelper.ValidateObject(visDoc) Then Exit Sub
        Try
            ' Errors from Close or release are swallowed, so the processing result is what the
            ' caller gets.
            visDoc.Close()
            CCOMHelper.ReleaseCOMServer(visDoc)
            visDoc = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Private Function ProcessFile(ByRef dataExchange As IDocInfo.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        Dim rc As ERetCode = ERetCode.rc_UndefinedError
        ' Set first, so OpenFile logs to this request's log.
        m_sLogFilePath = dataExchange.sLogFilePath

        ' The instance is recreated only when the ping fails, never for each file.
        If Not Ping(m_COMSrv) Then
            rc = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If rc <> ERetCode.rc_Ok Then Return rc
        End If

        Dim visDoc As Object = Nothing
        rc = OpenFile(dataExchange.sFile, visDoc)
        If rc <> ERetCode.rc_Ok Then Return rc

        ' fpf runs on the open document, and the document is closed before its code is returned.
        rc = fpf(visDoc, dataExchange)

        CloseDoc(visDoc)
        Return rc
    End Function

    Private Function CalculateTotalPagesQuantity(ByVal visDoc As Object, ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Try
            ' The document's page count, narrowed by sPagesRange through CCommon.
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(visDoc.Pages.Count, dataExchange.sPagesRange)
            Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "CVisioHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        Return ERetCode.rc_UndefinedError
    End Function

    ''' <summary>
    ''' Public entry: ProcessFile supplies the open Visio document to the private overload above.
    ''' </summary>
    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

End Class
