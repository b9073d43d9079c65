' Builds the helper from the command line and processes the source document it names.
Imports System.Printing
Imports System.Windows.Xps.Packaging

Module Module1
    <STAThread()>
    Sub Main()

        'sjob.exe -DST=C:\test = -SRC=A:\QAStudio\Test\20110323_test_page_sizes.pdf -XPS

        Dim cl As String() = System.Environment.GetCommandLineArgs()
        Dim currInstance As New CABCHelper(cl)

        ' A Nothing m_Data means setup failed, so nothing is processed.
        If IsNothing(currInstance.m_Data) Then
            Return ' do not put here any code!!!
        End If

        ' ProcessFile's result is passed to CloseHelper.
        currInstance.CloseHelper(currInstance.ProcessFile(currInstance.m_Data.m_cmdSet.m_sSrcDocFile))

    End Sub
End Module
