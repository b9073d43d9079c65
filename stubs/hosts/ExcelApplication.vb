' Stand-in for the COM server "Excel.Application": opens a workbook from the file itself (xlsx by the
' worksheets xl/workbook.xml names, its active tab active, each printing on one page; other files as
' text split on form feeds, one worksheet per part), saves it as xlsx and exports PDF and XPS.
Imports System.Runtime.InteropServices

<ProgId("Excel.Application")>
Public Class CExcelApplication
    Public Property Visible As Boolean = False
    Public ReadOnly Property Hwnd As Integer = 0            ' no window here
    ''' <summary>
    ''' Fixed here, where Excel reports its installed version.
    ''' </summary>
    Public ReadOnly Property Version As String = "16.0"
    Public Property UserControl As Boolean = False
    Public Property Interactive As Boolean = True
    Public Property AskToUpdateLinks As Boolean = True
    Public Property DisplayAlerts As Boolean = True
    Public Property EnableLargeOperationAlert As Boolean = True
    Public Property AlertBeforeOverwriting As Boolean = True
    Public Property FeatureInstall As Integer = 1
    Public Property AutomationSecurity As Integer = 1
    Public Property FileValidation As Integer = 0
    Public ReadOnly Property Workbooks As New CExcelWorkbooks()

    Public Sub Quit()
        Workbooks.Close()
    End Sub
End Class

Public Class CExcelWorkbooks
    Friend ReadOnly m_lstOpen As New List(Of CExcelWorkbook)

    Public ReadOnly Property Count As Integer
        Get
            Return m_lstOpen.Count
        End Get
    End Property

    ''' <summary>1-based.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As CExcelWorkbook
        Get
            Return m_lstOpen(Index - 1)
        End Get
    End Property

    Public Sub Close()
        m_lstOpen.Clear()
    End Sub

    ''' <summary>
    ''' All optional arguments, Password and ReadOnly among them, are ignored here; Excel applies
    ''' them when it opens the file.
    ''' </summary>
    Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, _
      Optional ByVal Format As Object = Nothing, Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing, _
      Optional ByVal IgnoreReadOnlyRecommended As Object = Nothing, Optional ByVal Origin As Object = Nothing, Optional ByVal Delimiter As Object = Nothing, _
      Optional ByVal Editable As Object = Nothing, Optional ByVal Notify As Object = Nothing, Optional ByVal Converter As Object = Nothing, _
      Optional ByVal AddToMru As Object = Nothing) As CExcelWorkbook
        Dim oBook As New CExcelWorkbook(Me, CHostDocument.ReadPages(Filename), CHostDocument.ActiveTab(Filename))
        m_lstOpen.Add(oBook)
        Return oBook
    End Function

    ''' <summary>
    ''' Opens a text file as a new workbook, which becomes the last one; returns nothing.
    ''' </summary>
    Public Sub OpenText(ByVal Filename As String, Optional ByVal Origin As Object = Nothing, Optional ByVal StartRow As Object = Nothing, _
      Optional ByVal DataType As Object = Nothing, Optional ByVal TextQualifier As Object = Nothing, Optional ByVal ConsecutiveDelimiter As Object = Nothing, _
      Optional ByVal Tab As Object = Nothing, Optional ByVal Semicolon As Object = Nothing, Optional ByVal Comma As Object = Nothing, _
      Optional ByVal Space As Object = Nothing, Optional ByVal Other As Object = Nothing, Optional ByVal OtherChar As Object = Nothing, _
      Optional ByVal FieldInfo As Object = Nothing, Optional ByVal TextVisualLayout As Object = Nothing, Optional ByVal DecimalSeparator As Object = Nothing, _
      Optional ByVal ThousandsSeparator As Object = Nothing, Optional ByVal TrailingMinusNumbers As Object = Nothing, Optional ByVal Local As Object = Nothing)
        ' The parsing options are ignored, so no line is split into columns as Excel would split
        ' it.
        m_lstOpen.Add(New CExcelWorkbook(Me, CHostDocument.ReadPages(Filename), 0))
    End Sub
End Class

Public Class CExcelWorkbook
    Private ReadOnly m_Books As CExcelWorkbooks
    Private ReadOnly m_nActiveTab As Integer
    Public ReadOnly Property Worksheets As New CExcelWorksheets()
    Public Property Saved As Boolean = True

    Friend Sub New(ByVal oBooks As CExcelWorkbooks, ByVal lstSheets As List(Of CHostPage), ByVal nActiveTab As Integer)
        m_Books = oBooks
        m_nActiveTab = nActiveTab
        For Each oSheet As CHostPage In lstSheets
            Worksheets.m_lstSheets.Add(New CExcelWorksheet(oSheet))
        Next
    End Sub

    Public ReadOnly Property ActiveSheet As CExcelWorksheet
        Get
            Return Worksheets(m_nActiveTab + 1)
        End Get
    End Property

    Private Function Pages() As List(Of CHostPage)
        Return Worksheets.m_lstSheets.Select(Function(s) s.m_Sheet).ToList()
    End Function

    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
        ' SaveChanges is ignored and nothing is written, where Excel saves the workbook first when
        ' it is True.
        m_Books.m_lstOpen.Remove(Me)
    End Sub

    Public Sub SaveAs(ByVal Filename As String, Optional ByVal FileFormat As Object = Nothing)
        ' Any other format throws here, an omitted one included, where Excel picks a format itself
        ' when none is given.
        If CInt(FileFormat) <> 51 Then Throw New NotSupportedException("Only xlOpenXMLWorkbook is written.")
        CHostDocument.WriteXlsx(Pages(), Filename)
    End Sub

    ''' <summary>
    ''' Every worksheet prints on one page.
    ''' </summary>
    Public Sub ExportAsFixedFormat(ByVal Type As Integer, Optional ByVal Filename As Object = Nothing, Optional ByVal Quality As Object = Nothing, _
      Optional ByVal IncludeDocProperties As Object = Nothing, Optional ByVal IgnorePrintAreas As Object = Nothing, Optional ByVal From As Object = Nothing, _
      Optional ByVal [To] As Object = Nothing, Optional ByVal OpenAfterPublish As Object = Nothing)
        ' Quality, From, To and the other options are ignored; Excel exports only the pages from
        ' From to To.
        Select Case Type
            Case 0 : CHostDocument.WritePdf(Pages(), CStr(Filename))     ' xlTypePDF
            Case 1 : CHostDocument.WriteXps(Pages(), CStr(Filename))     ' xlTypeXPS
            Case Else : Throw New ArgumentException("Unknown export type " & Type)
        End Select
    End Sub
End Class

Public Class CExcelWorksheets
    Friend ReadOnly m_lstSheets As New List(Of CExcelWorksheet)

    Public ReadOnly Property Count As Integer
        Get
            Return m_lstSheets.Count
        End Get
    End Property

    ''' <summary>1-based.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As CExcelWorksheet
        Get
            Return m_lstSheets(Index - 1)
        End Get
    End Property
End Class

Public Class CExcelWorksheet
    Friend ReadOnly m_Sheet As CHostPage
    Public ReadOnly Property PageSetup As New CExcelPageSetup()

    Friend Sub New(ByVal oSheet As CHostPage)
        m_Sheet = oSheet
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return m_Sheet.sName
        End Get
    End Property
End Class

Public Class CExcelPageSetup
    Public ReadOnly Property Pages As New CExcelPages()
End Class

Public Class CExcelPages
    ''' <summary>
    ''' Fixed at 1; Excel counts the pages the sheet actually prints on.
    ''' </summary>
    Public ReadOnly Property Count As Integer = 1
End Class
