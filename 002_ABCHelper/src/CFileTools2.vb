' Shared file and folder helpers built on System.IO and LongFilePathIO. Paths are split at the
' last backslash or slash by GetFileDirectory, GetFileNameExt, GetFileName and GetFileExt, and
' those parts feed the length checks and CreateUnicueFileName, which cut names so paths stay
' within m_nMaxPathLen. GetProcessableDocumentFile combines them to return either the original
' file or a renamed copy in a helper folder, such as one made by GetProcessableFolder. Existence
' checks, copies and deletes go through LongFilePathIO with extended-length paths.
Imports System
Imports System.IO

Public Class CFileTools2

	''' <summary>
	''' 259 - 1 - 40 = 218 characters, the limit every length check in this class compares against.
	''' </summary>
	Private Const m_nMaxPathLen As Integer = 259 - 1 - 40 '40 chars buffer

	Public Shared Function CombinePath(sPath1 As String, sPath2 As String) As String
		Return Path.Combine(sPath1, sPath2)
	End Function

	''' <summary>
	''' Tries names of the form "&lt;sHelperID&gt;-&lt;random name&gt;" in the system temp folder
	''' until one does not exist, then creates that folder; RemoveFolder can later delete it with
	''' its contents.
	''' </summary>
	Public Shared Function GetProcessableFolder(sHelperID As String) As String
		Dim sTempDirName As String = Nothing
		Dim sSysTemp As String = Path.GetTempPath
		Do
			sTempDirName = CombinePath(sSysTemp, sHelperID & "-" & Path.GetRandomFileName)
		Loop While (Directory.Exists(sTempDirName))
		CreateFolder(sTempDirName)
		Return sTempDirName
	End Function

	Public Shared Sub CreateFolder(ByRef sFolderPath As String)
		If Directory.Exists(sFolderPath) Then
			Return
		End If
		Directory.CreateDirectory(sFolderPath)
		' CreateDirectory is followed by a second existence check, so a folder that still is not
		' there turns into an exception naming the path.
		If Not Directory.Exists(sFolderPath) Then
			Throw New Exception("CreateFolder() is unable to create folder '" & sFolderPath & "'")
		End If
	End Sub

	''' <summary>
	''' Deletes recursively; any failure is swallowed, so the folder may remain after the call.
	''' </summary>
	Public Shared Sub RemoveFolder(ByRef sFolderPath As String)
		If Directory.Exists(sFolderPath) Then
			Try
				Directory.Delete(sFolderPath, True)
			Catch ex As Exception
				'do nothing
			End Try
		End If
	End Sub

	Public Shared Function GetFileLength(ByRef sFilePath As String) As Long
		Return FileLen(sFilePath)
	End Function

	Public Shared Function IsFileExists(ByRef sSrcPath As String) As Boolean
		Return LongFilePathIO.PathExists(sSrcPath)
	End Function

	''' <summary>
	''' Probes access by opening and closing the file at once: Read uses File.OpenRead, Write and
	''' ReadWrite use File.OpenWrite. Any exception, such as a locked file, gives False, and any
	''' other nAccess value leaves fstr Nothing so Close throws and the result is False.
	''' </summary>
	Public Shared Function CanOpenFile(ByRef sSrcPath As String, nAccess As Integer) As Boolean
		If Not IsFileExists(sSrcPath) Then
			Return False
		End If
		Dim fstr As FileStream = Nothing
		Try
			Select Case nAccess
				Case OpenAccess.Read
					fstr = File.OpenRead(sSrcPath)
				Case OpenAccess.Write, OpenAccess.ReadWrite
					fstr = File.OpenWrite(sSrcPath)
			End Select
			fstr.Close()
			Return True
		Catch ex As Exception
		End Try
		Return False
	End Function

	''' <summary>
	''' True for paths of at most 218 characters.
	''' </summary>
	Public Shared Function ValidatePathLength(sFile As String) As Boolean
		Return sFile.Length <= m_nMaxPathLen
	End Function

	''' <summary>
	''' Returns the text after the last backslash or slash, or the whole string when there is none.
	''' For example, "C:\d\a.pdf" gives "a.pdf".
	''' </summary>
	Public Shared Function GetFileNameExt(ByRef sSrcPath As String) As String
		If IsNothing(sSrcPath) Then
			Return Nothing
		End If
		Return sSrcPath.Substring(sSrcPath.LastIndexOfAny({"\"c, "/"c}) + 1)
	End Function

	''' <summary>
	''' Returns Nothing when there is no backslash or slash. For example, "C:\d\a.pdf" gives "C:\d".
	''' </summary>
	Public Shared Function GetFileDirectory(ByRef sSrcPath As String) As String
		If IsNothing(sSrcPath) Then
			Return Nothing
		End If
		Dim nSlashPos As Integer = sSrcPath.LastIndexOfAny({"\"c, "/"c})
		If nSlashPos < 0 Then
			Return Nothing
		End If
		Return sSrcPath.Substring(0, nSlashPos)
	End Function

	Public Shared Function GetFileExt(ByRef sSrcPath As String) As String
		If IsNothing(sSrcPath) Then
			Return Nothing
		End If
		' The result includes the dot, so "a.pdf" gives ".pdf"; a name without one gives "". A dot
		' before the last backslash or slash belongs to a folder, not to the name.
		Dim nDotPos As Integer = sSrcPath.LastIndexOf(".")
		If nDotPos <= sSrcPath.LastIndexOfAny({"\"c, "/"c}) Then
			Return ""
		End If
		Return sSrcPath.Substring(nDotPos)
	End Function

	''' <summary>
	''' Name without its extension: "C:\d\a.b.pdf" gives "a.b"; a name with no dot is returned
	''' whole.
	''' </summary>
	Public Shared Function GetFileName(ByRef sSrcPath As String) As String
		Dim sFileNameExt = GetFileNameExt(sSrcPath)
		If IsNothing(sFileNameExt) Then
			Return Nothing
		End If
		Dim nDotPos As Integer = sFileNameExt.LastIndexOf(".")
		If nDotPos < 0 Then
			Return sFileNameExt
		End If
		Return sFileNameExt.Substring(0, nDotPos)
	End Function

	''' <summary>
	''' True if the whole path exceeds 218 characters or if the name part is longer than what
	''' remains after the directory, one separator and the extension. Len gives 0 for a Nothing
	''' directory, so a bare name is checked against 217 minus the extension length.
	''' </summary>
	Public Shared Function IsFileNameTooLong(sSrcPath As String) As Boolean
		If sSrcPath.Length > m_nMaxPathLen Then
			Return True
		End If
		Dim sFileDir As String = GetFileDirectory(sSrcPath)
		Dim sFileExt As String = GetFileExt(sSrcPath)
		Dim sFileName As String = GetFileName(sSrcPath)
		Dim nFileNameMaxLen As Integer = m_nMaxPathLen - (Len(sFileDir) + 1 + sFileExt.Length)
		Return (sFileName.Length > nFileNameMaxLen)
	End Function

	''' <summary>
	''' The directory is created. The name part is cut to fit
	''' m_nMaxPathLen. On a clash, " (1)", " (2)" and so on are appended, so "a.jpg" becomes "a
	''' (1).jpg". With bCreateFile set, an empty file reserves the name.
	''' </summary>
	Public Shared Function CreateUnicueFileName(ByRef sSrcPath As String, Optional bCreateFile As Boolean = True) As String
        Dim sFileDir As String = GetFileDirectory(sSrcPath)
		Dim sFileExt As String = GetFileExt(sSrcPath)
		Dim sFileName As String = GetFileName(sSrcPath)

		CreateFolder(sFileDir)

		' Room left for the name part: a 100-character folder with ".jpg" leaves 218 - (100 + 1 +
		' 4) = 113 characters.
		Dim nFileNameMaxLen As Integer = m_nMaxPathLen - (sFileDir.Length + 1 + sFileExt.Length)
		If nFileNameMaxLen < 1 Then
			Throw New Exception("CreateUnicueFileName() is unable to create file in folder '" & sFileDir & "'. Full path length is more than 259 characters!")
		End If
		Dim s As String = CombinePath(sFileDir, sFileName.Substring(0, CMath.Minimum(sFileName.Length, nFileNameMaxLen)) + sFileExt)
		Dim nCounter As Integer = 1
		' Suffixes count up from 1 until IsFileExists reports a free name; with bCreateFile off
		' nothing is written, so the returned name is only checked, not reserved.
		While IsFileExists(s)
			Dim sCount As String = " (" + nCounter.ToString + ")"
			' The budget shrinks by the suffix length, so the name is cut further for " (10)" than
			' for " (1)" and the full path still fits the limit.
			nFileNameMaxLen = m_nMaxPathLen - (sFileDir.Length + 1 + sCount.Length + sFileExt.Length)
			s = CombinePath(sFileDir, sFileName.Substring(0, CMath.Minimum(sFileName.Length, nFileNameMaxLen)) + sCount + sFileExt)
			nCounter += 1
		End While

		If bCreateFile Then
			Dim fstr As FileStream = File.Create(s)
			fstr.Close()
		End If

		Return s
	End Function

	''' <summary>
	''' Clears only the given bits: Hidden plus ReadOnly with ReadOnly removed gives Hidden.
	''' </summary>
	Public Shared Function RemoveAttribute(attributes As FileAttributes, attributesToRemove As FileAttributes) As FileAttributes
		Return attributes And (Not attributesToRemove)
	End Function

	''' <summary>
	''' Returns sFile itself when it exists, opens with nAccess and is within 218 characters.
	''' Otherwise the file is copied under its own name, made unique, into sHelperFolder. Hidden and
	''' ReadOnly are cleared on the copy and its path is returned. Any failure along the way,
	''' including a missing file or helper folder, returns Nothing instead of throwing.
	''' </summary>
	Public Shared Function GetProcessableDocumentFile(sFile As String, sHelperFolder As String, Optional nAccess As Integer = OpenAccess.Read) As String
		Try
			If Not IsFileExists(sFile) Then
				Throw New Exception("'" & sFile & "' not found.")
			End If

			' And evaluates both sides, so CanOpenFile runs even when the path is already too
			' long.
			If CanOpenFile(sFile, nAccess) And ValidatePathLength(sFile) Then
				Return sFile
			End If

			If IsNothing(sHelperFolder) Then
				Throw New Exception("GetProcessableDocumentFile() failed: invalid helper folder path")
			End If

			Dim sFileNameExt As String = GetFileNameExt(sFile)

			Dim sTempDocument As String = CombinePath(sHelperFolder, sFileNameExt)
			Dim sNewUnicueDocPath As String = CreateUnicueFileName(sTempDocument)

			LongFilePathIO.CopyFile(sFile, sNewUnicueDocPath)

			Dim attributes As FileAttributes = File.GetAttributes(sNewUnicueDocPath)
			If (attributes And FileAttributes.Hidden) = FileAttributes.Hidden Then 'surpress hidden attribute
				attributes = RemoveAttribute(attributes, FileAttributes.Hidden)
				File.SetAttributes(sNewUnicueDocPath, attributes)
			End If

			' attributes already holds the value with Hidden cleared, so clearing ReadOnly here
			' keeps that change.
			If (attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then 'surpress read-olny attribute
				attributes = RemoveAttribute(attributes, FileAttributes.ReadOnly)
				File.SetAttributes(sNewUnicueDocPath, attributes)
			End If

			' A failed Demand is swallowed, so this check never changes the returned path.
			Dim oPerm As New System.Security.Permissions.FileIOPermission(Security.Permissions.FileIOPermissionAccess.Read Or Security.Permissions.FileIOPermissionAccess.Write, sNewUnicueDocPath)
			Try
				oPerm.Demand()
			Catch ex As Security.SecurityException
			End Try

			Return sNewUnicueDocPath
		Catch ex As Exception
			'do nothing
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Any file or subfolder makes it non-empty; a missing folder makes EnumerateFileSystemEntries
	''' throw.
	''' </summary>
	Public Shared Function IsFolderEmpty(sPath As String) As Boolean
		Return Not Directory.EnumerateFileSystemEntries(sPath).Any()
	End Function

	''' <summary>
	''' Extension with its dot for an output format, Nothing for any format not listed; with no
	''' declared return type the result is an Object.
	''' </summary>
	Public Shared Function GetFileTypeExt(fmt As FileFormat)
		Select Case fmt
			Case FileFormat.JPEG
				Return ".jpg"
			Case FileFormat.PNG
				Return ".png"
			Case FileFormat.TIFF
				Return ".tif"
			Case FileFormat.Pdf, FileFormat.PdfA1b, FileFormat.PdfA1a
				Return ".pdf"
			Case FileFormat.EMF
				Return ".emf"
			Case FileFormat.XPS
				Return ".xps"
			Case Else
				Return Nothing
		End Select
	End Function

	''' <summary>
	''' A missing file counts as removed and gives True; otherwise the result of the Win32 delete is
	''' returned.
	''' </summary>
	Public Shared Function RemoveFile(ByRef sFile As String) As Boolean
		If IsFileExists(sFile) Then
			Return LongFilePathIO.Delete(sFile)
		End If
		Return True
	End Function

	''' <summary>
	''' A source and destination equal without regard to case return True with no copying. Otherwise
	''' an existing destination is deleted first. False means the source is missing or the old
	''' destination could not be removed; a failed copy throws from LongFilePathIO.
	''' </summary>
	Public Shared Function CopyFile(ByRef sSrc As String, ByRef sDst As String) As Boolean
		If Not IsFileExists(sSrc) Then
            Return False
        End If
        If (String.Compare(sSrc, sDst, True) = 0) Then
            Return True
        End If
		If Not RemoveFile(sDst) Then
			Return False
		End If
		LongFilePathIO.CopyFile(sSrc, sDst)
		Return True
	End Function

	''' <summary>
	''' Copy first, then delete the source; the result reflects only the copy, not whether the
	''' source was removed.
	''' </summary>
	Public Shared Function MoveFile(ByRef sSrc As String, ByRef sDst As String) As Boolean
		If Not CopyFile(sSrc, sDst) Then
			Return False
		End If
		RemoveFile(sSrc)
		Return True
	End Function

	''' <summary>
	''' Each of \ / : * ? &lt; &gt; | and the double quote becomes a space, so "a:b?.pdf" becomes "a
	''' b .pdf"; the length never changes.
	''' </summary>
	Public Shared Function ClearFileName(sSrcPath As String) As String
		Dim s As String = sSrcPath
		Dim a() As Char = {CType("\", Char), CType("/", Char), CType(":", Char), CType("*", Char), CType("?", Char), CType("<", Char), CType(">", Char), CType("|", Char), CType("""", Char)}
		For Each c As Char In a
			s = s.Replace(c, " ")
		Next c
		Return s
	End Function

    Public Shared Sub AppendDirToList(ByRef srcFilesList As List(Of String), sDirPath As String, sFindMask As String, bScanSubfolders As Boolean)
        Dim dir = New DirectoryInfo(sDirPath)
        ' Only the part of sFindMask after its last backslash or slash is used as the search pattern. A dot
        ' is printed to the console for each file added.
        For Each fi As FileInfo In dir.GetFiles(GetFileNameExt(sFindMask))
            srcFilesList.Add(fi.FullName)
            Console.Write(".")
        Next

        ' Recursion is depth first, so a folder's own files are added before those of its
        ' subfolders, all into the same caller-owned list.
        If bScanSubfolders Then
            For Each sbdr As DirectoryInfo In dir.GetDirectories()
                AppendDirToList(srcFilesList, sbdr.FullName, sFindMask, bScanSubfolders)
            Next
        End If

    End Sub

End Class
