''' <summary>
''' Shared COM helpers: ReleaseCOMServer releases a COM object's runtime wrapper, then forces a
''' garbage collection and a finalizer pass. ValidateObject only checks for Nothing, and
''' FileProcessingFunc types per-document callbacks.
''' </summary>
Public Class CCOMHelper
    Public Delegate Function FileProcessingFunc(ByVal ooDoc As Object, ByRef dataExchange As IDocInfo.CDataExchange) As ERetCode

    Public Shared Sub ReleaseCOMServer(ByVal appServer As Object)
        If Not IsNothing(appServer) AndAlso True = System.Runtime.InteropServices.Marshal.IsComObject(appServer) Then
            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(appServer)
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            appServer = Nothing
        End If
    End Sub

    Public Shared Function ValidateObject(ByVal x As Object) As Boolean
        If IsNothing(x) Then Return False
        Return True
    End Function
End Class
