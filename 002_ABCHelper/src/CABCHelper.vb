' Runs one helper session. The constructor records the start time, installs the ABCpdf license and
' builds the shared CABCHelperData from the command-line arguments. ProcessFile turns its argument
' into a list of paths and passes it to CABCFilesProcessor. CloseHelper then deletes the helper
' folder and logs timing. It writes a block of key=value results and ends the process through
' kernel32 ExitProcess. The calls run in that order: New, then ProcessFile, then CloseHelper.
Imports System.Runtime.InteropServices

Public Class CABCHelper

    ''' <summary>
    ''' Set in the constructor; CloseHelper subtracts it from the current time to get elapsed
    ''' seconds and pages per second.
    ''' </summary>
    Private m_HelperStartTime As DateTime = Date.MinValue

    ''' <summary>
    ''' Shared state for the session: command settings (m_cmdSet), run counters and error code
    ''' (m_hlpVars), document info (m_InfoData) and the log writers. Other classes receive this same
    ''' object.
    ''' </summary>
    Public m_Data As CABCHelperData = Nothing

	Private Sub Clean()
		Try
			' A failed delete is only logged, so CloseHelper still writes its summary and exits.
			CFileTools2.RemoveFolder(m_Data.m_hlpVars.m_sHelperFolder)
		Catch ex As Exception
			m_Data.ErrorMsgToLog("Clean() failed! Exception message: '" & ex.Message & "'")
		End Try
	End Sub
	
	Public Sub New(ByRef cmdArgs As String())
		m_HelperStartTime = Now.ToLocalTime

		' A failed license install is only reported on the console; construction continues.
		If Not WebSupergoo.ABCpdf10.XSettings.InstallLicense("YOUR-ABCPDF-LICENSE-KEY") Then
			Console.WriteLine("Sub New(): XSettings.InstallLicense(...) failed!")
		End If

		Try
			' If this throws, m_Data stays Nothing, so the caller ends at once and the process exits
			' with irc_Uncknown.
			m_Data = New CABCHelperData(cmdArgs)
		Catch ex As Exception
			Console.WriteLine("Sub New(): New CABCHelperData(cmdArgs) failed! Exception message: " & ex.Message)
			' Setting ExitCode here gives the process a failure code even though CloseHelper
			' cannot run without m_Data.
			Environment.ExitCode = iRetcode.irc_Uncknown
		End Try
	End Sub

	''' <summary>
	''' rc True means success: the action-specific lines are written and the exit code is 0.
	''' Otherwise m_nErrorCode becomes the exit code. The method does not return normally, because
	''' ExitProcess ends the process.
	''' </summary>
	Public Sub CloseHelper(Optional ByVal rc As Boolean = False)

		Clean()

		If IsNothing(m_HelperStartTime) Then
			m_Data.ErrorMsgToLog("'m_HelperStartTime' has invalid value")
		Else
			' Example: 50 pages in 12.5 seconds gives an average of 4.0 pages/sec on the line
			' below.
			Dim TimeSpent As Double = (Now.ToLocalTime - m_HelperStartTime).TotalSeconds
			m_Data.SpannedMsgToLog("TimeSpent = " & TimeSpent.ToString("N1") & " sec")
			m_Data.SpannedMsgToLog("Processed Pages Counter = " & m_Data.m_hlpVars.m_nProcessedPagesCounter.ToString)
			If m_Data.m_hlpVars.m_nProcessedPagesCounter > 0 Then
				m_Data.SpannedMsgToLog("Average performance = " & (m_Data.m_hlpVars.m_nProcessedPagesCounter / TimeSpent).ToString("N1") & " pages/sec")
			End If
		End If


		' The lines between the data markers are key=value pairs. The action-specific lines appear
		' only on success, and ErrorCode is written in every case.
		m_Data.TextMsgToLog("<!--data-->")

		Select Case (m_Data.m_cmdSet.m_nHelperAction)
			Case HelperAction.GETINFO
				If rc Then
					m_Data.TextMsgToLog("SourceFilesCounter=" & m_Data.m_hlpVars.m_nSourceFilesCounter.ToString)
					m_Data.TextMsgToLog("PageCount=" & m_Data.m_hlpVars.m_nProcessedPagesCounter.ToString)
					' A Nothing attachment list is reported as zero attachments.
					If IsNothing(m_Data.m_InfoData.m_saAttachedFilesList) Then
						m_Data.TextMsgToLog("AttachmentsCount=0")
					Else
						m_Data.TextMsgToLog("AttachmentsCount=" & m_Data.m_InfoData.m_saAttachedFilesList.Count.ToString)
					End If
					m_Data.TextMsgToLog("FirstPageWidth=" & m_Data.m_InfoData.m_FirstPageSize.Width.ToString)
					m_Data.TextMsgToLog("FirstPageHeight=" & m_Data.m_InfoData.m_FirstPageSize.Height.ToString)
					m_Data.TextMsgToLog("Title=""" & m_Data.m_InfoData.m_sTitle & """")
					m_Data.TextMsgToLog("Author=""" & m_Data.m_InfoData.m_sAuthor & """")
					m_Data.TextMsgToLog("Subject=""" & m_Data.m_InfoData.m_sSubject & """")
					m_Data.TextMsgToLog("Creator=""" & m_Data.m_InfoData.m_sCreator & """")
					m_Data.TextMsgToLog("Producer=""" & m_Data.m_InfoData.m_sProducer & """")
					m_Data.TextMsgToLog("CreationDate=""" & m_Data.m_InfoData.m_sCreationDate & """")
					m_Data.TextMsgToLog("ModDate=""" & m_Data.m_InfoData.m_sModDate & """")
				End If
			Case HelperAction.CONVERT
				If rc Then
					m_Data.TextMsgToLog("SourceFilesCounter=" & m_Data.m_hlpVars.m_nSourceFilesCounter.ToString)
					m_Data.TextMsgToLog("PageCount=" & m_Data.m_hlpVars.m_nProcessedPagesCounter.ToString)
					m_Data.TextMsgToLog("OutFilesCounter=" & m_Data.m_hlpVars.m_saOutFilesList.Count.ToString)
					' Output files are numbered from 1, giving keys f1, f2 and so on, each with
					' the path quoted.
					Dim idx As Integer = 1
					For Each f As String In m_Data.m_hlpVars.m_saOutFilesList
						m_Data.TextMsgToLog("f" & idx.ToString & "=""" & f & """")
						idx += 1
					Next f
				End If
			Case HelperAction.PRINT
				If rc Then
					m_Data.TextMsgToLog("SourceFilesCounter=" & m_Data.m_hlpVars.m_nSourceFilesCounter.ToString)
					m_Data.TextMsgToLog("PageCount=" & m_Data.m_hlpVars.m_nProcessedPagesCounter.ToString)
				End If
		End Select

		m_Data.TextMsgToLog("ErrorCode=" & Convert.ToInt32(m_Data.m_hlpVars.m_nErrorCode).ToString)
		m_Data.TextMsgToLog("<!--/data-->")

		If rc Then
			m_Data.SpannedMsgToLog("CABCHelper succeed")
			m_Data.SpannedMsgToLog("------------------------------")
			ExitProcess(0)
		End If

		m_Data.SpannedMsgToLog("CABCHelper FAILED!")
		m_Data.SpannedMsgToLog("------------------------------")
		' Reached only when rc is False, since the success branch has already ended the process.
		ExitProcess(m_Data.m_hlpVars.m_nErrorCode)

	End Sub

	Public Function ProcessFile(ByVal sFile As String) As Boolean
		Try
			Dim sFiles As New Generic.List(Of String)

			' A leading "@" marks a list file. Each line becomes one path, so "@list.txt" with
			' three lines yields three entries, with blank lines kept as they are.
			If sFile.StartsWith("@") Then
				Dim sListFile As String = sFile.TrimStart("@"c)
				If Not CFileTools2.IsFileExists(sListFile) Then
					m_Data.ErrorMsgToLog("ProcessFile('" & sFile & "') failed! File '" & sListFile & "' not found")
				End If
				' The file's encoding comes from CCommon.GetFileEncoding before it is read.
				Using sr As IO.StreamReader = New IO.StreamReader(sListFile, CCommon.GetFileEncoding(sListFile))
					While sr.Peek() >= 0
						sFiles.Add(sr.ReadLine)
					End While
				End Using
			Else
				sFiles.Add(sFile)
			End If

			Dim FilesPro As New CABCFilesProcessor(m_Data)
			Return FilesPro.ProcessListOfFiles(sFiles)
		Catch ex As Exception
			m_Data.ErrorMsgToLog("ProcessFile('" & sFile & "') failed! Exception message: '" & ex.Message & "'")
			' Setting the error code lets CloseHelper(False) end the process with irc_Uncknown.
			m_Data.m_hlpVars.m_nErrorCode = iRetcode.irc_Uncknown
		End Try
		Return False
	End Function

	Private Declare Sub ExitProcess Lib "kernel32" (ByVal uExitCode As Long)

End Class
