Imports System.Threading

''' <summary>
''' Renders the pages of one list item with rendering workers on at most m_nMaxThreadsQty threads
''' at once. The constructor is in ClassRenderingWorker.vb.
''' </summary>
Partial Class CMTProcessing

    ''' <summary>
    ''' A new T gets SetData for each listed page, one after another, because SetData moves the
    ''' shared document to its page. Then DoRenderPage runs on the worker threads. Returns the list
    ''' the workers filled, in page order. An exception of a worker is thrown again once all threads
    ''' have ended.
    ''' </summary>
    Public Function CallMTProcessing(Of T As {CRenderingWorker, New})(ByRef abcItem As CABCListItem, ByRef listOfPages As CListOfPages) As CListOfRenderedPages
        Dim listOfRenderedPages As New CListOfRenderedPages
        Dim workers As New List(Of T)
        For i As Integer = 0 To listOfPages.GetItemsCount - 1
            Dim worker As New T
            worker.SetData(abcItem, listOfPages.GetItem(i), m_Data, m_renderingPageSettings, listOfRenderedPages)
            workers.Add(worker)
        Next

        Dim threadError As Exception = Nothing
        Dim running As New List(Of CThreadItem)
        For i As Integer = 0 To workers.Count - 1
            If running.Count >= CMath.Maximum(1, m_nMaxThreadsQty) Then
                running(0).m_Thread.Join()
                running.RemoveAt(0)
            End If
            Dim worker As T = workers(i)
            Dim th As New Thread(Sub()
                                     Try
                                         worker.DoRenderPage()
                                     Catch ex As Exception
                                         threadError = ex
                                     End Try
                                 End Sub)
            th.Start()
            running.Add(New CThreadItem(th, i))
        Next
        For Each ti As CThreadItem In running
            ti.m_Thread.Join()
        Next

        If Not IsNothing(threadError) Then Throw threadError
        Return listOfRenderedPages
    End Function

End Class
