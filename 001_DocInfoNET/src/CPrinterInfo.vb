Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

''' <summary>
''' The printers the system knows, and its default one.
''' </summary>
Public Class CPrinterInfo

    ''' <summary>
    ''' Binds to the SetDefaultPrinter export of Winspool.drv with Unicode marshalling of the
    ''' printer name.
    ''' </summary>
    <DllImport("Winspool.drv", EntryPoint:="SetDefaultPrinter", CharSet:=CharSet.Unicode)>
    Private Shared Function WinspoolSetDefaultPrinter(ByVal sPrinterName As String) As Boolean
    End Function

    ''' <summary>
    ''' Nothing when there is no default printer.
    ''' </summary>
    Public Function GetDefaultPrinterName() As String
        ' A new PrinterSettings starts on the default printer, so IsDefaultPrinter is false only
        ' when there is none.
        Dim ps As New PrinterSettings
        If ps.IsDefaultPrinter AndAlso Not String.IsNullOrEmpty(ps.PrinterName) Then
            Return ps.PrinterName
        End If
        Return Nothing
    End Function

    Public Function GetInstalledPrinters() As List(Of String)
        Dim list As New List(Of String)
        ' Copies the installed printer names in the order the system reports them.
        For Each sPrinter As String In PrinterSettings.InstalledPrinters
            list.Add(sPrinter)
        Next
        Return list
    End Function

    Public Function SetDefaultPrinter(ByVal sPrinterName As String) As Boolean
        ' Returns False when Winspool does not accept the name.
        Return WinspoolSetDefaultPrinter(sPrinterName)
    End Function

End Class
