' Drives a hidden Word instance through COM automation to count the pages of a document or to
' convert it to DOCX, PDF, PDF/A or XPS. Both public operations hand a private worker of the same
' name to ProcessFile. ProcessFile pings the cached server and recreates and configures it if it
' stopped answering, opens the file read-only, runs the worker and then closes the document. The
' server in m_COMSrv is kept between calls and is quit by Dispose or by ProcessFile when a ping
' fails. ProcessFile copies the timeout and log path of each request into fields that OpenFile and
' AddMessageHeader read.
Imports System.IO
Imports System.Threading
Imports X_File = DocInfoNET.CFileTools2

Public Class CWordHelper
	Implements IDisposable

	'
	'	Public part..
	'
	Public Sub Dispose() Implements System.IDisposable.Dispose
		' Quits the cached Word instance without saving and releases it; any failure is swallowed
		' so disposal never throws.
		If IsNothing(m_COMSrv) = False Then
			Try
				m_COMSrv.Quit(Constants.wdDoNotSaveChanges)
				CCOMHelper.ReleaseCOMServer(m_COMSrv)
			Catch ex As Exception
			End Try
		End If
	End Sub

	Public Function GetAppVersionInternal(ByVal appServer As Object) As Integer
		If IsNothing(appServer) Then
			Return -1
		End If
		' Takes the major number before the first comma or dot, e.g. a Version of "16.0" gives
		' index 2, Substring(0, 2) = "16", result 16.
		Dim nVersionDelimiterIndex As Object = appServer.Version.IndexOfAny(New [Char]() {","c, "."c})
		Return Convert.ToInt32(appServer.Version.Substring(0, nVersionDelimiterIndex))
	End Function

	''' <summary>
	''' Does nothing for a Nothing or empty header, so callers may pass the optional header
	''' unchecked.
	''' </summary>
	Public Sub AddMessageHeader(ByVal wordDoc As Object, ByVal sMessageHeader As String)
		If IsNothing(sMessageHeader) Then Return
		If sMessageHeader.Length = 0 Then Return
		Try
			' Splits tables while the selection is inside one, so there is a paragraph outside
			' any table at the document start for the header; the selection then moves to that
			' paragraph, since SplitTable leaves it in the table.
			While wordDoc.Application.Selection.Tables.Count > 0
				wordDoc.Application.Selection.SplitTable()
				wordDoc.Range(Start:=0, [End]:=0).Select()
			End While
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::AddMessageHeader() throws an exception: '" + ex.Message + "'")
		End Try

		' Inserting message header
		Try
			' A blank 10-point paragraph is inserted at the start first; the header text inserted
			' next at the same position lands before it, so the header ends up in its own
			' paragraph above the original content.
			Dim _docRange As Object = wordDoc.Range(Start:=0, [End]:=0)
			_docRange.Font.Size = 10
			_docRange.Text = vbCrLf
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::AddMessageHeader() throws an exception: '" + ex.Message + "'")
		End Try

		Try
			Dim _docRange As Object = wordDoc.Range(Start:=0, [End]:=0)
			_docRange.Font.Size = 10
			_docRange.Text = sMessageHeader
			' Selecting the header range makes the Selection-based border call below apply to the
			' header paragraph only.
			_docRange.Select()
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::AddMessageHeader() throws an exception: '" + ex.Message + "'")
		End Try

		Try
			' Each step has its own Try, so a failed border still leaves the inserted header in
			' place and is only logged.
			Dim _borders As Object = wordDoc.Application.Selection.Borders(-3)		' wdBorderBottom
			_borders.LineStyle = wordDoc.Application.Options.DefaultBorderLineStyle
			_borders.LineWidth = wordDoc.Application.Options.DefaultBorderLineWidth
			_borders.Color = wordDoc.Application.Options.DefaultBorderColor
			_borders = Nothing
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::AddMessageHeader() throws an exception: '" + ex.Message + "'")
		End Try
	End Sub

	Public Function CalculateTotalPagesQuantity( _
	  ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode

		' AddressOf picks the private overload whose signature matches
		' CCOMHelper.FileProcessingFunc; ConvertFile below relies on the same resolution.
		Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
	End Function

	Public Function ConvertFile( _
	  ByRef dataExchange As IDocInfo.Convert_DataExchange) As ERetCode

		Return ProcessFile(dataExchange, AddressOf ConvertFile)
	End Function

	Public Sub New()
	End Sub

	'
	'	Private part..
	'
	Private Function Ping(ByVal appServer As Object) As Boolean
		' Trying to access any property of the target server..
		If IsNothing(appServer) Then Return False
		Try
			' Reading any property forces a round trip to the server; an exception here, for
			' example because the Word process is gone, is reported as a dead server.
			Dim x As Object = appServer.Visible
		Catch ex As Exception
			Return False
		End Try

		Return True
	End Function

	Private Function CreateCOMServer(ByVal sCOMServerID As String, _
	  ByRef appServer As Object) As ERetCode

		appServer = Nothing

		' Try to create the COM Server instance
		Try
			' The server is stored only by reference. If configuration fails, the instance
			' created here is quit and released below, so it is never reused unconfigured.
			appServer = CreateObject(sCOMServerID)
		Catch ex As Exception
			Return ERetCode.rc_COMServerCreationFailed
		End Try

		' Try to configure the COM Server instance
		Try
			' The version is read before the options are set because the options under the version
			' check below exist only on newer Word releases.
			Dim nVersion As Integer = GetAppVersionInternal(appServer)

			appServer.Visible = False
			appServer.DisplayAlerts = Constants.wdAlertsNone
			appServer.FeatureInstall = Constants.msoFeatureInstallNone
			Dim appServer_Options As Object = appServer.Options
			appServer_Options.WarnBeforeSavingPrintingSendingMarkup = False
			appServer_Options.BackgroundSave = True
			appServer_Options.SavePropertiesPrompt = False
			appServer_Options.PromptUpdateStyle = False
			appServer_Options.ConfirmConversions = False
			If nVersion >= 12 Then					' MS Office 2007 and higher
				appServer_Options.DoNotPromptForConvert = True
				appServer_Options.UpdateFieldsAtPrint = False
				appServer_Options.UpdateLinksAtPrint = False
				appServer.DisplayDocumentInformationPanel = False
			End If
			appServer.AddIns.Unload(False)
			appServer.AutomationSecurity = Constants.msoAutomationSecurityForceDisable
			' Together with the forced-disable automation security above, this keeps macros in
			' opened documents from running.
			appServer.WordBasic.DisableAutoMacros(True)
		Catch ex As Exception
			Try
				' Quit may fail on a half-configured instance, so it is tried separately and the
				' release still happens.
				appServer.Quit(Constants.wdDoNotSaveChanges)
			Catch ex2 As Exception
			End Try
			CCOMHelper.ReleaseCOMServer(appServer)
			appServer = Nothing
			Return ERetCode.rc_COMServerConfigurationFailed
		End Try

		Return ERetCode.rc_Ok
	End Function

	Private Function EncodingName2ID(ByVal sEnc As String) As Integer
		' Matching is case-insensitive; any other name gives -1, which OpenFile treats as no
		' encoding override.
		Dim sEncoding As String = sEnc.ToLower()

		Select Case sEncoding
			Case "utf-8"
				Return Constants.msoEncodingUTF8
			Case "koi8-r"
				Return Constants.msoEncodingKOI8R
			Case "us-ascii"
				Return Constants.msoEncodingUSASCII
			Case "windows-1252"
				Return Constants.msoEncodingWestern
		End Select

		Return -1
	End Function

	Private Function GetMHTEncoding(ByVal sFile As String) As Integer
		' The whole file is read as text just to find the first quoted charset declaration; the
		' search is case-sensitive and an unquoted charset=... is not matched.
		Dim sData As String = File.ReadAllText(sFile)

		Dim sPattern_1 As String = "charset="""
		Dim cEnclosures_1 As Char() = {""""c}
		Dim cSeparators_1 As Char() = {ControlChars.Cr, ControlChars.Lf, ","c, ";"c, ">"c, ")"c}

		Dim nIndex As Integer = sData.IndexOf(sPattern_1)
		If nIndex < 0 Then
			Return -1
		End If

		sData = sData.Substring(nIndex + sPattern_1.Length)
		Dim nEnd As Integer = sData.IndexOfAny(cSeparators_1)
		' Example: for charset="utf-8" followed by CR LF, the remainder starts utf-8" and stops at
		' the CR, the quote is trimmed, giving "utf-8" and the UTF-8 code.
		Dim sSubData As String = sData.Substring(0, If(nEnd < 0, sData.Length, nEnd))
		sSubData = sSubData.Trim(cEnclosures_1)
		Return EncodingName2ID(sSubData)
	End Function

	Private Function ActivateDOC(ByVal wordDoc As Object) As Boolean
		Try
			wordDoc.Activate()
		Catch ex As Exception
			Return False
		End Try

		Return True
	End Function

	Private Function OpenFile( _
	  ByVal sFile As String, _
	  ByVal sPassword As String, _
	  ByRef wordDoc As Object) As ERetCode

		wordDoc = Nothing
		Dim nMHTEnc As Integer = -1
		Dim sFileExt As String = X_File.GetFileExt(sFile).ToLower()
		' Only MHT/MHTML files are scanned for a charset; other files open without an Encoding
		' argument.
		If ".mht" = sFileExt Or ".mhtml" = sFileExt Then
			nMHTEnc = GetMHTEncoding(sFile)
		End If

		' A missing or empty password becomes a single space, so Open always gets a non-empty
		' PasswordDocument argument.
		If IsNothing(sPassword) Then
			sPassword = " "
		Else
			If sPassword.Length = 0 Then
				sPassword = " "
			End If
		End If
		' Open file..
		Try
			If Not (-1 = nMHTEnc) Then
				' Arguments are positional: the file is opened read-only (third) with the password
				' (fifth), and the detected encoding goes in the eleventh slot, Encoding.
				wordDoc = m_COMSrv.Documents.Open(sFile, , True, _
				  , sPassword, , , , , , nMHTEnc)
			Else
				wordDoc = m_COMSrv.Documents.Open(sFile, , True, _
				  , sPassword)
			End If
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::OpenFile('" _
			  + sFile + "') throws an exception: '" + ex.Message + "'")
			Return ERetCode.rc_FileLoadingFailed
		End Try

		If CCOMHelper.ValidateObject(wordDoc) = False Then
			Return ERetCode.rc_FileLoadingFailed
		End If

		' Waiting for (word_Timeout / 1000) seconds...
		Dim nSec As Integer = 1
		' CInt rounds to even, e.g. 5000 ms gives 5, allowing five one-second sleeps before the
		' sixth failed activation returns rc_PluginTimeout; 0 ms times out at the first failure,
		' and 2500 ms gives 2.
		Dim nMaxWaitSec As Integer = CInt(m_nWordTimeout / 1000)
		While Not (ActivateDOC(wordDoc))
			If nSec > nMaxWaitSec Then
				Try
					' Marking the document saved before closing keeps Word from treating it as
					' changed, so no save prompt can block the close.
					wordDoc.Saved = True
					wordDoc.Close(Constants.wdDoNotSaveChanges)
					Runtime.InteropServices.Marshal.FinalReleaseComObject(wordDoc)
				Catch ex As Exception
				End Try
				Return ERetCode.rc_PluginTimeout
			End If
			' A server that stops answering while waiting is reported as lost at once instead of
			' waiting for the timeout.
			If Ping(m_COMSrv) = False Then
				Return ERetCode.rc_COMServerLost
			End If
			Threading.Thread.Sleep(1000)
			nSec += 1
		End While

		Try
			wordDoc.ShowGrammaticalErrors = False
			wordDoc.ShowSpellingErrors = False
			' The view flags can mark the document as changed, so Saved is reset after them.
			wordDoc.Saved = True
		Catch ex As Exception
		End Try

		Try
			wordDoc.ActiveWindow.Visible = False
		Catch ex As Exception
		End Try

		Return ERetCode.rc_Ok
	End Function

	Private Sub CloseDoc(ByRef wordDoc As Object)
		' wordDoc is ByRef so the caller's variable is cleared; on any exception it keeps its old
		' reference.
		If CCOMHelper.ValidateObject(wordDoc) = True Then
			Try
				wordDoc.Saved = True
				wordDoc.Close(Constants.wdDoNotSaveChanges)
				Runtime.InteropServices.Marshal.FinalReleaseComObject(wordDoc)

				' Collecting right after the final release lets pending runtime wrappers for the
				' closed document be finalized before the next file is opened.
				GC.Collect()
				GC.WaitForPendingFinalizers()

				wordDoc = Nothing
			Catch ex As Exception
			End Try
		End If
	End Sub

	Private Function CalculateTotalPagesQuantity( _
	  ByVal wordDoc As Object, _
	  ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode

		Dim nResultCode As ERetCode = ERetCode.rc_UndefinedError

		Try
			' Repaginating first makes the page statistic reflect the current layout rather than a
			' stale count.
			wordDoc.Repaginate()
			' The raw page count and the requested page range are combined by
			' CCommon.CalculateTotalPagesQuantity into the reported number.
			dataExchange.nPages = CCommon.CalculateTotalPagesQuantity( _
			  CInt(wordDoc.ComputeStatistics(Constants.wdStatisticPages)), dataExchange.sPagesRange)
			nResultCode = ERetCode.rc_Ok
		Catch ex As Exception
			CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "CWordHelper::CalculateTotalPagesQuantity('" _
			 + dataExchange.sFile + "') throws an exception: '" + ex.Message + "'")
			nResultCode = ERetCode.rc_UndefinedError
		End Try

		Return nResultCode
	End Function

	Private Function ConvertFile( _
	  ByVal wordDoc As Object, _
	  ByRef dataExchange As IDocInfo.Convert_DataExchange) As ERetCode

		Dim nResultCode As ERetCode = ERetCode.rc_UndefinedError
		' An output type with no known extension is rejected before anything is written.
		Dim sOutExt As String = CDIHelper.FileType2Ext(dataExchange.outFileType)
		If IsNothing(sOutExt) Then
			Return ERetCode.rc_UnsupportedFileType
		End If

		' The output name is the source file name plus the target extension inside the output
		' folder, made unique so an existing file is not overwritten.
		Dim sOutFile As String = X_File.CreateUnicueFileName(X_File.CombinePath( _
		  dataExchange.sOutFolder, X_File.GetFileName(dataExchange.sFile) + (sOutExt)), False)

		' Inserting message header
		AddMessageHeader(wordDoc, dataExchange._sMessageHeader)

		' Saving the file
		Try
			' The header is added to the read-only opened document before saving, so it appears
			' only in the output file.
			Select Case dataExchange.outFileType
				Case IDocInfo.EFileType.docx
					' .DOCX (wdFormatDocumentDefault)
					wordDoc.SaveAs(sOutFile, Constants.wdFormatDocumentDefault)
					nResultCode = ERetCode.rc_Ok
				Case IDocInfo.EFileType.pdf
					' .PDF (wdExportFormatPDF)
					wordDoc.ExportAsFixedFormat(sOutFile, Constants.wdExportFormatPDF, False, Constants.wdExportOptimizeForPrint, Constants.wdExportAllDocument, , , Constants.wdExportDocumentContent, True, True, Constants.wdExportCreateWordBookmarks, True, True, False)
					nResultCode = ERetCode.rc_Ok
				Case IDocInfo.EFileType.xps
					' .XPS (wdExportFormatXPS)
					wordDoc.ExportAsFixedFormat(sOutFile, Constants.wdExportFormatXPS, False, Constants.wdExportOptimizeForPrint, Constants.wdExportAllDocument, , , Constants.wdExportDocumentContent, True, True, Constants.wdExportCreateWordBookmarks, True, True, False)
					nResultCode = ERetCode.rc_Ok
				' The last ExportAsFixedFormat argument, UseISO19005_1, is True only here, which
				' is what turns the PDF export into PDF/A.
				Case IDocInfo.EFileType.pdfa
					' .PDF/A (wdExportFormatPDF, ISO 19005-1)
					wordDoc.ExportAsFixedFormat(sOutFile, Constants.wdExportFormatPDF, False, Constants.wdExportOptimizeForPrint, Constants.wdExportAllDocument, , , Constants.wdExportDocumentContent, True, True, Constants.wdExportCreateWordBookmarks, True, True, True)
					nResultCode = ERetCode.rc_Ok
				Case Else
					nResultCode = ERetCode.rc_UnsupportedFileType
			End Select
		Catch ex As Exception
			CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "CWordHelper::ConvertFile('" _
			 + dataExchange.sFile + "') throws an exception: '" + ex.Message + "'")
			nResultCode = ERetCode.rc_FileConvertingFailed
		End Try

		Return nResultCode
	End Function

	Private Function ProcessFile(ByRef dataExchange As IDocInfo.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
		Dim nResultCode As ERetCode = ERetCode.rc_UndefinedError
		' These fields are set on every call because OpenFile and AddMessageHeader read them
		' rather than taking them as parameters.
		m_nWordTimeout = dataExchange.nTimeoutInMilliseconds
		m_sLogFilePath = dataExchange.sLogFilePath

		' Configure/check server connection first..
		If Ping(m_COMSrv) = False Then
			' .. quit and release the one that stopped answering, then try to create/configure it
			If IsNothing(m_COMSrv) = False Then
				' The old instance may already be dead, so Quit errors are ignored and the
				' reference is still released before a new one is created.
				Try
					m_COMSrv.Quit(Constants.wdDoNotSaveChanges)
				Catch ex As Exception
				End Try
				CCOMHelper.ReleaseCOMServer(m_COMSrv)
			End If
			' On failure m_COMSrv stays Nothing, so the next call pings false and tries to create
			' the server again.
			nResultCode = CreateCOMServer(m_sCOMServerID, m_COMSrv)
			If nResultCode <> ERetCode.rc_Ok Then
				Return nResultCode
			End If
		End If

		Dim wordDoc As Object = Nothing
		' When opening fails there is no document to close; OpenFile closes the document itself on
		' a timeout.
		nResultCode = OpenFile(dataExchange.sFile, dataExchange.sPassword, wordDoc)
		If nResultCode <> ERetCode.rc_Ok Then
			Return nResultCode
		End If

		'
		'	CORE PART (PROCESS)
		'
		nResultCode = fpf(wordDoc, dataExchange)

		' Closing doc...
		Try
			' The document is closed whatever the worker returned, and the worker's result code is
			' what gets returned.
			CloseDoc(wordDoc)
		Catch ex As Exception
		End Try

		Return nResultCode
	End Function

	' Data members..
	Private Const m_sCOMServerID As String = "Word.Application"
	''' <summary>
	''' Holds the one Word instance shared by all calls on this object until Dispose or a failed
	''' ping replaces it.
	''' </summary>
	Private m_COMSrv As Object = Nothing
	''' <summary>
	''' Activation wait limit in milliseconds, copied from the current request.
	''' </summary>
	Private m_nWordTimeout As Integer = 0
	Private m_sLogFilePath As String = Nothing
End Class
