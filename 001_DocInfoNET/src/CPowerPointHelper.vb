' Drives PowerPoint through late-bound automation, either to count the slides in a requested range
' or to export a presentation as pptx, pdf, pdfa or xps. Both public entry points hand their own
' worker function to ProcessFile. ProcessFile checks the shared server with Ping and, when it does
' not answer, creates and configures a hidden one via CreateCOMServer. It then opens the file,
' runs the worker and closes the document. One server in m_COMSrv serves many files across calls
' until Dispose quits and releases it.
Imports System.Runtime.InteropServices
Imports System.Threading


Public Class CPowerPointHelper
    Implements IDisposable

    ''' <summary>
    ''' ProgID handed to CreateObject whenever a new server has to be started.
    ''' </summary>
    Const m_sCOMServerID As String = "PowerPoint.Application"
    ''' <summary>
    ''' Shared server: Nothing until the first ProcessFile call, and overwritten when Ping reports
    ''' it dead.
    ''' </summary>
    Dim m_COMSrv As Object = Nothing
    ''' <summary>
    ''' Refreshed from each request at the start of ProcessFile so OpenFile, which never receives
    ''' the request object, can still log.
    ''' </summary>
    Dim m_sLogFilePath As String = Nothing


#Region "========================== IDisposable Implementation ================================"

    ''' <summary>
    ''' Errors from Quit or release are swallowed so Dispose never throws, for instance when the
    ''' server process has already died.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not IsNothing(m_COMSrv) Then
            Try
                m_COMSrv.Quit()
                CCOMHelper.ReleaseCOMServer(m_COMSrv)
            Catch ex As System.Exception
            End Try
        End If
    End Sub

#End Region


#Region "============================== Common functioins ========================================"

    Public Sub HideMainWindow(ByVal appServer As Object)
        Try
            ' A fresh GUID caption makes the window title unique, so FindWindow can locate this
            ' instance by title; the sleep gives the caption time to apply before the search.
            appServer.Caption = System.Guid.NewGuid.ToString()
            Thread.Sleep(300)
            Dim hwnd As IntPtr = CWINAPI.FindWindow(Nothing, appServer.Caption)
            Try
                appServer.Visible = Constants.msoFalse
            Catch ex As System.Exception
            End Try
            'this is a trick who fakes PowerPoint.
            'The failed attempt to change the visibility property of the application doesn't affect the window visibility.
            'If we call the API function, then we are hiding the window.
            CWINAPI.ShowWindow(hwnd, 0)
        Catch exp As System.Exception

        End Try
    End Sub


    ''' <summary>
    ''' On every failure path appServer ends as Nothing and a distinct code tells creation failures
    ''' apart from configuration failures.
    ''' </summary>
    Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As ERetCode
        appServer = Nothing
        Try
            appServer = CreateObject(sCOMServerID)
        Catch exp As System.Exception
            Return ERetCode.rc_COMServerCreationFailed
        End Try

        Try
            ' Suppresses alerts, feature-install prompts, macros and the information panel so an
            ' unattended open cannot stall on a dialog.
            appServer.DisplayAlerts = Constants.ppAlertsNone
            appServer.FeatureInstall = Constants.msoFeatureInstallNone
            appServer.AutomationSecurity = Constants.msoAutomationSecurityForceDisable
            appServer.DisplayDocumentInformationPanel = False

            HideMainWindow(appServer)

        Catch exp As System.Exception
            ' A server that could not be configured is quit and released, so it is never reused.
            Try
                appServer.Quit()
            Catch exp2 As System.Exception
            End Try
            CCOMHelper.ReleaseCOMServer(appServer)
            appServer = Nothing
            Return ERetCode.rc_COMServerConfigurationFailed
        End Try

        Return ERetCode.rc_Ok
    End Function


    ''' <summary>
    ''' Reading any property is a cheap liveness probe; an exception means the server is gone or
    ''' unresponsive, so the caller starts a new one.
    ''' </summary>
    Private Function Ping(ByVal appServer As Object) As Boolean
        If IsNothing(appServer) Then Return False

        Try
            Dim windowState = appServer.WindowState
        Catch exp As System.Exception
            Return False
        End Try

        Return True
    End Function



    Private Function OpenFile(ByVal sFile As String, ByRef pptDoc As Object) As ERetCode
        pptDoc = Nothing

        Try
            ' Arguments are ReadOnly, Untitled and WithWindow, all false, so the file opens
            ' titled, editable and without a document window.
            pptDoc = m_COMSrv.Presentations.Open(sFile, Constants.msoFalse, Constants.msoFalse, Constants.msoFalse)
            ' A result that fails ValidateObject counts as a load failure but, unlike an
            ' exception, is not logged.
            If Not (CCOMHelper.ValidateObject(pptDoc)) Then Return ERetCode.rc_FileLoadingFailed
        Catch exp As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "m_COMSrv.Presentations.Open('" + sFile + "') throws an exception: '" + exp.Message + "'")
            Return ERetCode.rc_FileLoadingFailed
        End Try

        Return ERetCode.rc_Ok
    End Function


    ''' <summary>
    ''' Marking the document saved lets Close skip any save prompt for changes made while
    ''' processing, such as the print range ConvertFile adds. The final release and forced
    ''' collection drop the .NET references so PowerPoint can free the presentation.
    ''' </summary>
    Private Sub CloseDoc(ByRef pptDoc As Object)
        If CCOMHelper.ValidateObject(pptDoc) Then
            Try
                pptDoc.Saved = Constants.msoTrue
                pptDoc.Close()
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pptDoc)
                GC.Collect()
                GC.WaitForPendingFinalizers()
                pptDoc = Nothing
            Catch exp As System.Exception
            End Try
        End If
    End Sub


    ''' <summary>
    ''' When opening fails it returns early with nothing to close. Otherwise the worker's code is
    ''' returned even if closing the document fails.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As IDocInfo.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode

        Dim rc As ERetCode = ERetCode.rc_UndefinedError
        m_sLogFilePath = dataExchange.sLogFilePath

        If Not Ping(m_COMSrv) Then
            'PowerPoint crashes in some cases. This turn checks whether the existing COM server is alive, if not: tries to create a new server
            rc = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If rc <> ERetCode.rc_Ok Then Return rc
        End If

        Dim pptDoc As Object = Nothing

        rc = OpenFile(dataExchange.sFile, pptDoc)
        If rc <> ERetCode.rc_Ok Then Return rc

        ' The worker's result is held, not returned yet, so CloseDoc runs whether the worker
        ' succeeded or not.
        rc = fpf(pptDoc, dataExchange)

        Try
            CloseDoc(pptDoc)
        Catch ex As System.Exception
        End Try

        Return rc
    End Function


    Private Function CalculateTotalPagesQuantity(ByVal pptDoc As Object, ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Dim rc As ERetCode = ERetCode.rc_UndefinedError

        Try
            ' The slide count and the requested range string go to the shared counter, and only
            ' its result is written back as nPages.
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(pptDoc.Slides.Count, dataExchange.sPagesRange)
            rc = ERetCode.rc_Ok
        Catch exp As System.Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "CalculateTotalPagesQuantity('" + dataExchange.sFile + "') throws an exception: '" + exp.Message + "'")
            rc = ERetCode.rc_UndefinedError
        End Try

        Return rc
    End Function


    Private Function ConvertFile(ByVal pptDoc As Object, ByRef dataExchange As IDocInfo.Convert_DataExchange) As ERetCode
        Dim rc As ERetCode = ERetCode.rc_UndefinedError
        ' An output type without an extension is rejected before the document is touched.
        Dim sExt As String = CDIHelper.FileType2Ext(dataExchange.outFileType)

        If IsNothing(sExt) Then Return ERetCode.rc_UnsupportedFileType
        Dim sOutFile As String = CFileTools2.CreateUnicueFileName(CFileTools2.CombinePath(dataExchange.sOutFolder, CFileTools2.GetFileName(dataExchange.sFile) + sExt), False)

        Try
            Dim nSlidesCount As Object = pptDoc.Slides.Count
            ' An empty presentation yields rc_NoPagesInRange and no output file.
            If 0 = nSlidesCount Then Return ERetCode.rc_NoPagesInRange
            ' The first and last slides' numbers span the whole deck; twelve slides numbered from
            ' 1 give the range 1 to 12, added to PrintOptions for the export calls below.
            Dim startFrom As Integer = pptDoc.Slides.Item(1).SlideNumber
            Dim upTo As Integer = pptDoc.Slides.Item(nSlidesCount).SlideNumber
            Dim printOptions As Object = pptDoc.PrintOptions.Ranges.Add(startFrom, upTo)
            'definitely, not the best way to do this, but when saving in PDF format and passing only array in IntrangeIndexes()
            'we get error message: Property IntrangeIndexes is out of range

            Select Case dataExchange.outFileType
                ' Native save uses SaveAs with no format argument, and the print range is not used
                ' here.
                Case IDocInfo.EFileType.pptx
                    pptDoc.SaveAs(sOutFile)
                    rc = ERetCode.rc_Ok
                Case IDocInfo.EFileType.pdf
                    ' Positional arguments: frames off, slides as output, hidden slides included,
                    ' and the range limited to printOptions. The trailing False is UseISO19005_1,
                    ' so this produces a plain PDF.
                    pptDoc.ExportAsFixedFormat(sOutFile, Constants.ppFixedFormatTypePDF, Constants.ppFixedFormatIntentPrint, Constants.msoFalse, , Constants.PpPrintOutputType.ppPrintOutputSlides, Constants.msoTrue, printOptions, Constants.ppPrintSlideRange, , , , , , False, )
                    rc = ERetCode.rc_Ok
                Case IDocInfo.EFileType.pdfa
                    ' Identical to the pdf case except UseISO19005_1 is True, which makes
                    ' PowerPoint write PDF/A.
                    pptDoc.ExportAsFixedFormat(sOutFile, Constants.ppFixedFormatTypePDF, Constants.ppFixedFormatIntentPrint, Constants.msoFalse, , Constants.PpPrintOutputType.ppPrintOutputSlides, Constants.msoTrue, printOptions, Constants.ppPrintSlideRange, , , , , , True, )
                    rc = ERetCode.rc_Ok
                Case IDocInfo.EFileType.xps
                    pptDoc.ExportAsFixedFormat(sOutFile, Constants.ppFixedFormatTypeXPS, Constants.ppFixedFormatIntentPrint, Constants.msoFalse, , Constants.PpPrintOutputType.ppPrintOutputSlides, Constants.msoTrue, printOptions, Constants.ppPrintSlideRange, , , , , , False, )
                    rc = ERetCode.rc_Ok
                Case Else : rc = ERetCode.rc_UnsupportedFileType
            End Select

        Catch exp As System.Exception
            ' Any automation error during the export is logged with the source file and mapped to
            ' rc_FileConvertingFailed.
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "ConvertFile('" + dataExchange.sFile + "') throws an exception: '" + exp.Message + "'")
            rc = ERetCode.rc_FileConvertingFailed
        End Try

        Return rc
    End Function


#End Region


#Region "======================================== Interface ================================================"

    ''' <summary>
    ''' AddressOf binds to the private overload that matches FileProcessingFunc; the page count
    ''' comes back in dataExchange.nPages.
    ''' </summary>
    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function


    ''' <summary>
    ''' Same route as above; the output lands in sOutFolder under a name derived from the source
    ''' file.
    ''' </summary>
    Public Function ConvertFile(ByRef dataExchange As IDocInfo.Convert_DataExchange) As ERetCode
        Return ProcessFile(dataExchange, AddressOf ConvertFile)
    End Function

#End Region


End Class
