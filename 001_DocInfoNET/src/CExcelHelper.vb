' Counts the printed pages of a workbook or converts it to XLSX, PDF or XPS by driving a
' late-bound spreadsheet automation server through COM. Each public entry point hands ProcessFile
' a worker function. ProcessFile reuses the cached server if it still answers, otherwise creates
' and configures a new one, then opens the file, runs the worker and closes the document. The
' server lives in m_COMSrv across calls, and the thread culture is switched to en-US when it is
' created, so Dispose must be called to restore the culture and to quit and release the server.
Imports System.Globalization

Public Class CExcelHelper
    Implements IDisposable

#Region "members"
    Private Const m_sCOMServerID As String = "Excel.Application"
    ''' <summary>
    ''' Shared by every call; created lazily in ProcessFile when Ping fails, and quit and released
    ''' only in Dispose.
    ''' </summary>
    Private m_COMSrv As Object = Nothing
    Private m_sHelperFolder As String = Nothing
    Private m_ABCHelper As CABCHelper = Nothing
    ''' <summary>
    ''' Overwritten from each request in ProcessFile, so OpenFile logs to the current request's log
    ''' file.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing
    Private m_oldCI As CultureInfo = Nothing
#End Region

#Region "IDisposable Interface Implementation"
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Runs even when no server was ever created, in which case m_oldCI is still Nothing;
            ' the Try absorbs that failure.
            System.Threading.Thread.CurrentThread.CurrentCulture = m_oldCI
        Catch ex As Exception

        End Try

        If IsNothing(m_COMSrv) Then Exit Sub

        Try
            ' The Workbooks collection is closed and fully released, and collection plus
            ' finalizers are forced, before Quit, so no runtime wrapper still references the
            ' server when it is released.
            Dim workBooks As Object = m_COMSrv.Workbooks
            If CCOMHelper.ValidateObject(workBooks) Then
                workBooks.Close()
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(workBooks)
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End If
            m_COMSrv.Quit()
            CCOMHelper.ReleaseCOMServer(m_COMSrv)
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "private Part"

    ''' <summary>
    ''' Liveness check: reading Visible is a cross-process COM call, which throws if the server has
    ''' gone away, and ProcessFile then creates a new server.
    ''' </summary>
    Private Function Ping(ByVal appServer As Object) As Boolean
        If (IsNothing(appServer)) Then Return False
        Try
            Dim bVisible = appServer.Visible
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function


    Private Sub HideMainWindow(ByVal appServer As Object)
        Try
            ' The window is minimized through its handle before Visible is set, so the server
            ' shows up only as a minimized window.
            CWINAPI.ShowWindow(New IntPtr(CInt(appServer.Hwnd)), 6) ' SW_MINIMIZE
            appServer.Visible = True
        Catch ex As Exception

        End Try
    End Sub

    Private Function GetAppVersionInternal(ByVal appServer As Object) As Integer
        ' appServer.Version may be like "x.y.z" as well as "xx.yy.zz"
        If IsNothing(appServer) Then Return -1
        ' For a version such as "16.0", IndexOfAny finds the separator at 2, so Substring(0, 2)
        ' yields 16.
        Dim nPos = appServer.Version.IndexOfAny(New Char() {CChar(","), CChar(".")})
        Return Convert.ToInt32(appServer.Version.Substring(0, nPos))
    End Function

    Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As ERetCode
        appServer = Nothing
        Try
            ' The thread culture stays en-US for the lifetime of this helper. Dispose restores the
            ' culture saved here when the first server was created.
            If IsNothing(m_oldCI) Then m_oldCI = System.Threading.Thread.CurrentThread.CurrentCulture
            System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Catch ex As Exception

        End Try

        Try
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return ERetCode.rc_COMServerCreationFailed
        End Try

        Try
            HideMainWindow(appServer)
            ' The version is read first because the two settings below are only applied for
            ' version 14 and above.
            Dim nAppVersion = GetAppVersionInternal(appServer)
            ' These writes turn off prompts and alerts so that unattended calls are not held up by
            ' dialogs; any failure takes the catch below.
            appServer.UserControl = True
            appServer.Interactive = False
            appServer.AskToUpdateLinks = False
            appServer.DisplayAlerts = False
            appServer.EnableLargeOperationAlert = False
            appServer.AlertBeforeOverwriting = False
            appServer.FeatureInstall = Constants.msoFeatureInstallNone
            If nAppVersion >= 14 Then
                appServer.AutomationSecurity = Constants.msoAutomationSecurityForceDisable
                appServer.FileValidation = Constants.msoFileValidationSkip
            End If
        Catch ex As Exception
            ' A server that could not be configured is quit and released, so it is never reused.
            Try
                appServer.Quit()
            Catch ex2 As Exception
            End Try
            CCOMHelper.ReleaseCOMServer(appServer)
            appServer = Nothing
            Return ERetCode.rc_COMServerConfigurationFailed
        End Try

        Return ERetCode.rc_Ok
    End Function

    Private Function OpenFile(ByVal sFile As String, _
                         ByRef excelDoc As Object) As ERetCode

        ' A default printer is required before any file is opened. If none is set, the first
        ' installed printer becomes the default, and with no printers installed the call returns
        ' without opening anything.
        Dim pi As New CPrinterInfo
        If (IsNothing(pi.GetDefaultPrinterName())) Then
            Dim installedPrinters = pi.GetInstalledPrinters()
            If (installedPrinters.Count > 0) Then
                pi.SetDefaultPrinter(installedPrinters(0))
            Else
                Return ERetCode.rc_NoPrintersFound
            End If
        End If

        Try
            Select Case CFileTools2.GetFileExt(sFile).ToLower
                Case ".csv"
                    ' The text import does not return the workbook, so the first workbook is
                    ' taken. This relies on ProcessFile closing each document after use, which
                    ' leaves only the new one open.
                    m_COMSrv.Workbooks.OpenText(sFile, , , , , , , , , , , , , , , , , True)
                    If (m_COMSrv.Workbooks.Count > 0) Then
                        excelDoc = m_COMSrv.Workbooks.Item(1)
                    End If
                Case Else
                    ' Opened read-only, ignoring the read-only recommendation and without adding
                    ' to the recent-files list, so the source file is not modified.
                    excelDoc = m_COMSrv.Workbooks.Open(sFile, , True, , , , True, , , , , , False)
            End Select

            If (CCOMHelper.ValidateObject(excelDoc)) Then Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileLoadingFailed
        End Try

        ' Reached when no exception occurred but no valid workbook was obtained, for example a CSV
        ' import that produced no workbook.
        Return ERetCode.rc_FileLoadingFailed
    End Function

    Private Sub CloseDoc(ByRef excelDoc As Object)
        If Not CCOMHelper.ValidateObject(excelDoc) Then Exit Sub
        Try
            ' Marking the workbook saved and closing with False discards any changes without a
            ' prompt. The release and forced collection drop the runtime wrapper, and ByRef lets
            ' the caller's variable be cleared.
            excelDoc.Saved = True
            excelDoc.Close(False)
            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(excelDoc)
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            excelDoc = Nothing
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "constructor"
    Public Sub New(ByVal sHelperFolder As String, _
                   ByVal abcHelper As CABCHelper)
        m_sHelperFolder = sHelperFolder
        m_ABCHelper = abcHelper
    End Sub


    Private Function ProcessFile(ByRef dataExchange As IDocInfo.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        Dim rc = ERetCode.rc_UndefinedError
        ' Set before the server is created or the file is opened, so failures in this request are
        ' logged to its own path.
        m_sLogFilePath = dataExchange.sLogFilePath

        If (Not Ping(m_COMSrv)) Then
            rc = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If (rc <> ERetCode.rc_Ok) Then Return rc
        End If

        Dim document As Object = Nothing
        rc = OpenFile(dataExchange.sFile, document)
        If (rc <> ERetCode.rc_Ok) Then Return rc

        ' The worker catches its own exceptions and returns a code. The document is closed
        ' whatever that code is, and the worker's code is returned rather than anything from
        ' closing.
        rc = fpf(document, dataExchange)

        Try
            CloseDoc(document)
        Catch ex As Exception

        End Try

        Return rc
    End Function

#End Region

#Region "public part"

    Private Function CalculateTotalPagesQuantity(ByVal excelDoc As Object, _
                                                 ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Dim rc As ERetCode = ERetCode.rc_UndefinedError

        Try
            ' Both the requested name and each sheet name are lowercased, so matching a named
            ' sheet ignores case.
            Dim sExcelWorksheetName = dataExchange.sExcelWorksheetName.ToLower()
            Dim nOfSheets As Integer = excelDoc.Worksheets.Count
            Select Case sExcelWorksheetName
                Case Constants.exAllWorksheets 'том си има книги, но брои и страниците
                    For i = 1 To nOfSheets
                        ' The all-worksheets case adds each sheet's count to whatever nPages
                        ' already holds instead of starting from zero, while the other two cases
                        ' overwrite it.
                        dataExchange.nPages += CCommon.CalculateTotalPagesQuantity(excelDoc.Worksheets(i).PageSetup.Pages.Count, dataExchange.sPagesRange)
                    Next
                Case Constants.exDafaultWorksheet
                    dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(excelDoc.ActiveSheet.PageSetup.Pages.Count, dataExchange.sPagesRange)
                ' If no sheet name matches, nPages is left unchanged and rc_Ok is still returned.
                Case Else
                    For i = 1 To nOfSheets
                        If (sExcelWorksheetName = excelDoc.Worksheets(i).name.ToLower()) Then
                            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(excelDoc.Worksheets(i).PageSetup.Pages.Count, dataExchange.sPagesRange)
                            Exit For
                        End If
                    Next
            End Select
            Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_UndefinedError
        End Try

        Return rc
    End Function

    Private Function ConvertFile(ByVal excelDoc As Object, ByRef dataExchange As IDocInfo.Convert_DataExchange) As ERetCode
        Dim rc = ERetCode.rc_UndefinedError

        Dim sExt = CDIHelper.FileType2Ext(dataExchange.outFileType)
        If (IsNothing(sExt)) Then Return ERetCode.rc_UnsupportedFileType

        ' The output name is the source file's name from GetFileName plus the target extension,
        ' placed in sOutFolder. It is then passed through CreateUnicueFileName before anything is
        ' written.
        Dim sTempFile = CFileTools2.CombinePath(dataExchange.sOutFolder, CFileTools2.GetFileName(dataExchange.sFile) & sExt)
        Dim sOutFile = CFileTools2.CreateUnicueFileName(sTempFile, False)

        Try
            Select Case dataExchange.outFileType
                Case IDocInfo.EFileType.xlsx 'XLSX
                    excelDoc.SaveAs(sOutFile, Constants.xlTypeXLSX) '  FileFormat:=xlOpenXMLWorkbook
                    rc = ERetCode.rc_Ok
                Case IDocInfo.EFileType.pdf
                    ' Arguments: standard quality, document properties included, print areas
                    ' respected and the output not opened afterwards. The XPS branch differs only
                    ' in format type.
                    excelDoc.ExportAsFixedFormat(Constants.xlTypePDF, sOutFile, Constants.xlQualityStandard, True, False, , , False)
                    rc = ERetCode.rc_Ok
                Case IDocInfo.EFileType.xps
                    excelDoc.ExportAsFixedFormat(Constants.xlTypeXPS, sOutFile, Constants.xlQualityStandard, True, False, , , False)
                    rc = ERetCode.rc_Ok
                Case Else
                    rc = ERetCode.rc_UnsupportedFileType
            End Select
        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileConvertingFailed
        End Try

        Return rc
    End Function


    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        ' AddressOf resolves to the private overload that takes the open document, so ProcessFile
        ' runs the page count between opening and closing the file.
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

    Public Function ConvertFile(ByRef dataExchange As IDocInfo.Convert_DataExchange) As ERetCode
        ' Same pattern as above: ProcessFile opens the file, the private ConvertFile writes the
        ' output, and ProcessFile then closes the document.
        Return ProcessFile(dataExchange, AddressOf ConvertFile)
    End Function

#End Region

End Class 'CExcelHelper
