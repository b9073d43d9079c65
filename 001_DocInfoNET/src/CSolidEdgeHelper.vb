''' <summary>
''' Opens drafts in one Solid Edge instance, reused across calls, saves each as a PDF in the
''' helper folder and counts that PDF's pages through the ABC helper; Dispose quits it.
''' </summary>
Public Class CSolidEdgeHelper
    Implements IDisposable

    ''' <summary>
    ''' ProgID handed to CreateObject whenever Ping finds no live instance in m_COMSrv.
    ''' </summary>
    Private Const m_sCOMServerID As String = "SolidEdge.Application"
    ''' <summary>
    ''' The single Solid Edge instance. It stays Nothing until the first ProcessFile call creates
    ''' it, is then reused for every later file, and is quit only by Dispose.
    ''' </summary>
    Private m_COMSrv As Object = Nothing
    ''' <summary>
    ''' Folder where each draft's intermediate PDF is written before the ABC helper counts its
    ''' pages.
    ''' </summary>
    Private m_sHelperFolder As String = Nothing
    Private m_ABCHelper As CABCHelper = Nothing
    ''' <summary>
    ''' Log path of the request being processed. ProcessFile sets it first, so that OpenFile can log
    ''' without being given the request.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing

    Public Sub New(ByVal sHelperFolder As String, ByVal abcHelper As CABCHelper)
        m_sHelperFolder = sHelperFolder
        m_ABCHelper = abcHelper
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' If no instance was ever created, there is nothing to quit or release.
        If IsNothing(m_COMSrv) Then Exit Sub
        Try
            ' Failures in Quit or in the release are swallowed, so Dispose never throws.
            m_COMSrv.Quit()
            CCOMHelper.ReleaseCOMServer(m_COMSrv)
        Catch ex As Exception
        End Try
    End Sub

    Private Function Ping(ByVal appServer As Object) As Boolean
        If IsNothing(appServer) Then Return False
        Try
            ' Reading Visible is a cheap round-trip to the server. If the instance has died or was
            ' closed, the call throws and Ping returns False, which makes ProcessFile create a new
            ' instance.
            Dim x As Object = appServer.Visible
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As ERetCode
        ' Cleared first, so the caller sees Nothing whenever creation fails.
        appServer = Nothing
        Try
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return ERetCode.rc_COMServerCreationFailed
        End Try
        Return ERetCode.rc_Ok
    End Function

    Private Function OpenFile(ByVal sFile As String, ByRef seDoc As Object) As ERetCode
        seDoc = Nothing
        Try
            ' A throwing Open is logged with the file name and reported as a load failure; seDoc
            ' stays Nothing.
            seDoc = m_COMSrv.Documents.Open(sFile)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidEdgeHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileLoadingFailed
        End Try
        ' An Open that returns without throwing but yields no usable object still counts as a load
        ' failure.
        If Not CCOMHelper.ValidateObject(seDoc) Then Return ERetCode.rc_FileLoadingFailed
        Return ERetCode.rc_Ok
    End Function

    Private Sub CloseDoc(ByRef seDoc As Object)
        ' A document that never opened is skipped, so CloseDoc can be called unconditionally.
        If Not CCOMHelper.ValidateObject(seDoc) Then Exit Sub
        Try
            ' Close, release and clearing happen in this order. Errors are swallowed so they
            ' cannot replace the code that fpf returned.
            seDoc.Close()
            CCOMHelper.ReleaseCOMServer(seDoc)
            seDoc = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Private Function ProcessFile(ByRef dataExchange As IDocInfo.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        Dim rc As ERetCode = ERetCode.rc_UndefinedError
        m_sLogFilePath = dataExchange.sLogFilePath

        ' The running instance is reused; a new one is started only when the ping fails.
        If Not Ping(m_COMSrv) Then
            rc = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If rc <> ERetCode.rc_Ok Then Return rc
        End If

        Dim seDoc As Object = Nothing
        rc = OpenFile(dataExchange.sFile, seDoc)
        If rc <> ERetCode.rc_Ok Then Return rc

        ' fpf does the per-format work on the open document. Its code is kept and returned after
        ' the document is closed.
        rc = fpf(seDoc, dataExchange)

        CloseDoc(seDoc)
        Return rc
    End Function

    ''' <summary>
    ''' The draft is saved as PDF by the extension of the path; the ABC helper counts it and
    ''' applies the page range.
    ''' </summary>
    Private Function CalculateTotalPagesQuantity(ByVal seDoc As Object, ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Try
            ' The PDF gets the draft's file name plus ".pdf" inside m_sHelperFolder, and the name
            ' is passed through CreateUnicueFileName before Solid Edge saves to it. SaveAs picks
            ' PDF from that extension.
            Dim sPDFFile As String = CFileTools2.CreateUnicueFileName(CFileTools2.CombinePath(m_sHelperFolder, CFileTools2.GetFileName(dataExchange.sFile) & ".pdf"), False)
            seDoc.SaveAs(sPDFFile)
            ' A copy of the request keeps the mode, page range and log path but points at the PDF.
            ' The caller's sFile still names the draft for the error message below.
            Dim abcExchange As New IDocInfo.GetInfo_DataExchange(dataExchange)
            abcExchange.sFile = sPDFFile
            Dim rc As ERetCode = m_ABCHelper.CalculateTotalPagesQuantity(abcExchange)
            ' Only the page count is carried back into the caller's request.
            dataExchange.nPages = abcExchange.nPages
            Return rc
        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "CSolidEdgeHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        ' Any exception in saving or counting is reported as a conversion failure.
        Return ERetCode.rc_FileConvertingFailed
    End Function

    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        ' The public entry point: ProcessFile opens the draft and passes it to the private
        ' overload above.
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

End Class
