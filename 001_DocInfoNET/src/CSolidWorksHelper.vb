''' <summary>
''' Counts the sheets of drawings in one SolidWorks instance, reused across calls; Dispose quits
''' it.
''' </summary>
Public Class CSolidWorksHelper
    Implements IDisposable

    ''' <summary>
    ''' ProgID used to create SolidWorks whenever Ping finds no live instance.
    ''' </summary>
    Private Const m_sCOMServerID As String = "SldWorks.Application"
    ''' <summary>
    ''' The one SolidWorks instance, created lazily by ProcessFile, reused across files and ended
    ''' only by Dispose via ExitApp.
    ''' </summary>
    Private m_COMSrv As Object = Nothing
    ''' <summary>
    ''' Log path copied from the current request at the start of ProcessFile, so OpenFile can log.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Nothing was created, so there is nothing to exit or release.
        If IsNothing(m_COMSrv) Then Exit Sub
        Try
            m_COMSrv.ExitApp()
            CCOMHelper.ReleaseCOMServer(m_COMSrv)
        Catch ex As Exception
        End Try
    End Sub

    Private Function Ping(ByVal appServer As Object) As Boolean
        If IsNothing(appServer) Then Return False
        Try
            ' Reading Visible fails once the application has gone away. ProcessFile then creates a
            ' fresh instance instead of using a dead reference.
            Dim x As Object = appServer.Visible
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As ERetCode
        ' Set to Nothing first, so a failed CreateObject leaves no stale reference.
        appServer = Nothing
        Try
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return ERetCode.rc_COMServerCreationFailed
        End Try
        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' Opens silently as a drawing; the errors and warnings the call reports are logged when
    ''' no document comes back.
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, ByRef swDoc As Object) As ERetCode
        swDoc = Nothing
        Dim nErrors As Integer = 0
        Dim nWarnings As Integer = 0
        Try
            ' OpenDoc6 reports its problems through the nErrors and nWarnings ByRef counters
            ' rather than by throwing. They stay 0 if the call throws.
            swDoc = m_COMSrv.OpenDoc6(sFile, Constants.swDocDRAWING, Constants.swOpenDocOptions_Silent, "", nErrors, nWarnings)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidWorksHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileLoadingFailed
        End Try
        ' Both counters are logged only in this case, when no document came back without an
        ' exception.
        If Not CCOMHelper.ValidateObject(swDoc) Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidWorksHelper::OpenFile('" & sFile & "') failed: errors " & nErrors & ", warnings " & nWarnings)
            Return ERetCode.rc_FileLoadingFailed
        End If
        Return ERetCode.rc_Ok
    End Function

    Private Sub CloseDoc(ByRef swDoc As Object)
        ' Skips a document that was never opened.
        If Not CCOMHelper.ValidateObject(swDoc) Then Exit Sub
        Try
            ' SolidWorks closes documents by title through the application, not on the document
            ' object. The title is read before the reference is released.
            m_COMSrv.CloseDoc(swDoc.GetTitle())
            CCOMHelper.ReleaseCOMServer(swDoc)
            swDoc = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Private Function ProcessFile(ByRef dataExchange As IDocInfo.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        Dim rc As ERetCode = ERetCode.rc_UndefinedError
        ' Must come before OpenFile, which logs to m_sLogFilePath.
        m_sLogFilePath = dataExchange.sLogFilePath

        ' Reuses the instance across calls and recreates it only after a failed ping.
        If Not Ping(m_COMSrv) Then
            rc = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If rc <> ERetCode.rc_Ok Then Return rc
        End If

        Dim swDoc As Object = Nothing
        rc = OpenFile(dataExchange.sFile, swDoc)
        If rc <> ERetCode.rc_Ok Then Return rc

        ' fpf receives the open drawing. Its result is returned after the drawing is closed.
        rc = fpf(swDoc, dataExchange)

        CloseDoc(swDoc)
        Return rc
    End Function

    Private Function CalculateTotalPagesQuantity(ByVal swDoc As Object, ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Try
            ' The sheet count is the page total, and CCommon applies sPagesRange to it. An empty
            ' range or "all" means every sheet.
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(swDoc.GetSheetCount(), dataExchange.sPagesRange)
            Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "CSolidWorksHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        ' Reached only after an exception, which has been logged.
        Return ERetCode.rc_UndefinedError
    End Function

    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        ' Public entry: ProcessFile opens the drawing and hands it to the private overload above.
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

End Class
