' Stand-in for the COM server "Word.Application": opens a document from the file itself (docx by the
' pages docProps/app.xml records, mail archives by their body, other files as text split on form
' feeds), inserts text through Range and saves as docx or exports PDF, PDF/A and XPS.
Imports System.Runtime.InteropServices

<ProgId("Word.Application")>
Public Class CWordApplication
    Public Property Visible As Boolean = True
    Public Property DisplayAlerts As Integer = -1
    Public Property FeatureInstall As Integer = 1
    Public Property DisplayDocumentInformationPanel As Boolean = True
    Public Property AutomationSecurity As Integer = 1
    Public ReadOnly Property Version As String = "16.0"
    Public ReadOnly Property Options As New CWordOptions()
    Public ReadOnly Property AddIns As New CWordAddIns()
    Public ReadOnly Property WordBasic As New CWordBasic()
    Public ReadOnly Property Documents As CWordDocuments
    Public ReadOnly Property Selection As New CWordSelection()

    Public Sub New()
        Documents = New CWordDocuments(Me)
    End Sub

    Public Sub Quit(Optional ByVal SaveChanges As Object = Nothing)
        Documents.m_lstOpen.Clear()
    End Sub
End Class

Public Class CWordOptions
    Public Property WarnBeforeSavingPrintingSendingMarkup As Boolean = True
    Public Property BackgroundSave As Boolean = False
    Public Property SavePropertiesPrompt As Boolean = True
    Public Property PromptUpdateStyle As Boolean = True
    Public Property ConfirmConversions As Boolean = True
    Public Property DoNotPromptForConvert As Boolean = False
    Public Property UpdateFieldsAtPrint As Boolean = True
    Public Property UpdateLinksAtPrint As Boolean = True
    Public Property DefaultBorderLineStyle As Integer = 1       ' wdLineStyleSingle
    Public Property DefaultBorderLineWidth As Integer = 4       ' wdLineWidth050pt
    Public Property DefaultBorderColor As Integer = -16777216   ' wdColorAutomatic
End Class

Public Class CWordAddIns
    Public Sub Unload(ByVal RemoveFromList As Boolean)
    End Sub
End Class

Public Class CWordBasic
    Public Sub DisableAutoMacros(Optional ByVal Disable As Object = Nothing)
    End Sub
End Class

''' <summary>
''' The documents hold no tables, so the selection is never inside one; its borders are kept by index.
''' </summary>
Public Class CWordSelection
    Private ReadOnly m_dicBorders As New Dictionary(Of Integer, CWordBorder)
    Public ReadOnly Property Tables As New CWordTables()
    Public Function Borders(ByVal Index As Integer) As CWordBorder
        If Not m_dicBorders.ContainsKey(Index) Then m_dicBorders(Index) = New CWordBorder()
        Return m_dicBorders(Index)
    End Function
End Class

Public Class CWordTables
    Public ReadOnly Property Count As Integer = 0
End Class

Public Class CWordBorder
    Public Property LineStyle As Integer
    Public Property LineWidth As Integer
    Public Property Color As Integer
End Class

Public Class CWordDocuments
    Friend ReadOnly m_lstOpen As New List(Of CWordDocument)
    Private ReadOnly m_App As CWordApplication

    Friend Sub New(ByVal app As CWordApplication)
        m_App = app
    End Sub

    ''' <summary>
    ''' Encoding (a code page) is used to read plain text files; a file that can't be read throws.
    ''' </summary>
    Public Function Open(ByVal FileName As Object, Optional ByVal ConfirmConversions As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, _
      Optional ByVal AddToRecentFiles As Object = Nothing, Optional ByVal PasswordDocument As Object = Nothing, Optional ByVal PasswordTemplate As Object = Nothing, _
      Optional ByVal Revert As Object = Nothing, Optional ByVal WritePasswordDocument As Object = Nothing, Optional ByVal WritePasswordTemplate As Object = Nothing, _
      Optional ByVal Format As Object = Nothing, Optional ByVal Encoding As Object = Nothing) As CWordDocument
        Dim nCodePage As Integer = If(CHostDocument.IsGiven(Encoding), CInt(Encoding), -1)
        Dim oDoc As New CWordDocument(m_App, CHostDocument.ReadPages(CStr(FileName), nCodePage))
        m_lstOpen.Add(oDoc)
        Return oDoc
    End Function
End Class

Public Class CWordWindow
    Public Property Visible As Boolean = True
End Class

Public Class CWordDocument
    Friend m_lstPages As List(Of CHostPage)
    Public ReadOnly Property Application As CWordApplication
    Public ReadOnly Property ActiveWindow As New CWordWindow()
    Public Property Saved As Boolean = True
    Public Property ShowGrammaticalErrors As Boolean = True
    Public Property ShowSpellingErrors As Boolean = True

    Friend Sub New(ByVal app As CWordApplication, ByVal lstPages As List(Of CHostPage))
        Application = app
        m_lstPages = lstPages
    End Sub

    ''' <summary>
    ''' The document's text, pages separated by form feeds.
    ''' </summary>
    Friend Property Text As String
        Get
            Return CHostDocument.JoinText(m_lstPages)
        End Get
        Set(value As String)
            m_lstPages = CHostDocument.SplitText(value)
            Saved = False
        End Set
    End Property

    Public Sub Activate()
        If Not Application.Documents.m_lstOpen.Contains(Me) Then Throw New COMException("The document is closed.")
    End Sub

    ''' <summary>
    ''' SaveChanges is ignored and nothing is saved in this stub, unlike Word, which saves the
    ''' document first when asked to.
    ''' </summary>
    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
        Application.Documents.m_lstOpen.Remove(Me)
    End Sub

    Public Sub Repaginate()
    End Sub

    ''' <summary>
    ''' Only the page count is given here; Word also counts words, lines, characters and paragraphs
    ''' for the other statistic values.
    ''' </summary>
    Public Function ComputeStatistics(ByVal Statistic As Integer) As Integer
        If Statistic <> 2 Then Throw New NotSupportedException("Only wdStatisticPages is counted.")  ' wdStatisticPages
        Return m_lstPages.Count
    End Function

    Public Function Range(Optional ByVal Start As Object = Nothing, Optional ByVal [End] As Object = Nothing) As CWordRange
        Dim nLength As Integer = Text.Length
        Return New CWordRange(Me, If(CHostDocument.IsGiven(Start), CInt(Start), 0), If(CHostDocument.IsGiven([End]), CInt([End]), nLength))
    End Function

    ''' <summary>
    ''' An omitted FileFormat becomes 0 here and throws, and only 16 is accepted, unlike Word, which
    ''' saves in the current format when FileFormat is omitted and writes many other formats.
    ''' </summary>
    Public Sub SaveAs(ByVal FileName As Object, Optional ByVal FileFormat As Object = Nothing)
        If CInt(FileFormat) <> 16 Then Throw New NotSupportedException("Only wdFormatDocumentDefault is written.")
        CHostDocument.WriteDocx(m_lstPages, CStr(FileName))
    End Sub

    ''' <summary>
    ''' Range, From, To and Item are ignored, so the whole document is always exported in this stub,
    ''' unlike Word, which can export only the pages asked for.
    ''' </summary>
    Public Sub ExportAsFixedFormat(ByVal OutputFileName As String, ByVal ExportFormat As Integer, Optional ByVal OpenAfterExport As Object = Nothing, _
      Optional ByVal OptimizeFor As Object = Nothing, Optional ByVal Range As Object = Nothing, Optional ByVal From As Object = Nothing, _
      Optional ByVal [To] As Object = Nothing, Optional ByVal Item As Object = Nothing, Optional ByVal IncludeDocProps As Object = Nothing, _
      Optional ByVal KeepIRM As Object = Nothing, Optional ByVal CreateBookmarks As Object = Nothing, Optional ByVal DocStructureTags As Object = Nothing, _
      Optional ByVal BitmapMissingFonts As Object = Nothing, Optional ByVal UseISO19005_1 As Object = Nothing)
        Select Case ExportFormat
            Case 17 : CHostDocument.WritePdf(m_lstPages, OutputFileName, CHostDocument.IsGiven(UseISO19005_1) AndAlso CBool(UseISO19005_1))  ' wdExportFormatPDF
            Case 18 : CHostDocument.WriteXps(m_lstPages, OutputFileName)                                                                      ' wdExportFormatXPS
            Case Else : Throw New ArgumentException("Unknown export format " & ExportFormat)
        End Select
    End Sub
End Class

Public Class CWordFont
    Public Property Size As Single = 11
End Class

''' <summary>
''' Start..End of the document text; setting Text replaces that span.
''' </summary>
Public Class CWordRange
    Private ReadOnly m_Doc As CWordDocument
    Public ReadOnly Property Start As Integer
    Public ReadOnly Property [End] As Integer
    Public ReadOnly Property Font As New CWordFont()

    Friend Sub New(ByVal oDoc As CWordDocument, ByVal nStart As Integer, ByVal nEnd As Integer)
        m_Doc = oDoc
        Start = nStart
        [End] = nEnd
    End Sub

    Public WriteOnly Property Text As String
        Set(value As String)
            Dim s As String = m_Doc.Text
            m_Doc.Text = s.Substring(0, Start) & value & s.Substring([End])
            _End = Start + value.Length
        End Set
    End Property

    Public Sub [Select]()
    End Sub
End Class
