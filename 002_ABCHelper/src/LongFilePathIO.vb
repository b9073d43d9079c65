' Wrappers over Win32 wide-character file calls that work on extended-length paths.
' GetLongWin32Path builds those paths: one already starting with "\\?\" is kept, "\\server\share"
' becomes "\\?\UNC\server\share", and "C:\a" becomes "\\?\C:\a". PathExists reads a negative
' FindFirstFileW handle as not found and closes any other. CopyFile overwrites an existing target
' and throws with GetLastError on failure, while Delete returns the call's result.
Imports System
Imports System.IO
Imports Microsoft.Win32.SafeHandles

Public Class LongFilePathIO

	Public Shared Function IsValidHandle(ByRef h As IntPtr) As Boolean
		Return h.ToInt64() >= 0
	End Function


	Public Shared Function GetLongWin32Path(sPath As String) As String
		If sPath.StartsWith("\\?\") Then
			Return sPath
		End If
		If sPath.StartsWith("\\") Then
			Return "\\?\UNC\" & sPath.Substring(2, sPath.Length - 2)
		End If
		Return "\\?\" & sPath
	End Function

	Public Shared Function PathExists(ByRef sPath As String) As Boolean
		Dim findData As New Win32Interop.WIN32_FIND_DATAW
		Dim handle As IntPtr = Win32Interop.FindFirstFileW(GetLongWin32Path(sPath), findData)

		If Not IsValidHandle(handle) Then
			Return False
		End If
		Win32Interop.FindClose(handle)
		Return True
	End Function

	Public Shared Sub CopyFile(ByRef src As String, ByRef dst As String)
		Dim copyResult As Boolean = Win32Interop.CopyFileW(GetLongWin32Path(src), GetLongWin32Path(dst), False)
		If Not copyResult Then
			Throw New Exception("CopyFile() is unable to copy file '" & src & "' to '" & dst & "'. GetLastError() = " & Win32Interop.GetLastError().ToString)
		End If
	End Sub

	Public Shared Function Delete(ByRef sPath As String) As Boolean
		Return Win32Interop.DeleteFileW(GetLongWin32Path(sPath))
	End Function

End Class
