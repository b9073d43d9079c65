' Stand-in for the COM server "PowerPoint.Application": opens a presentation from the file itself
' (pptx by its slides, other files as text split on form feeds, one slide per part), saves it as pptx
' and exports a slide range to PDF, PDF/A and XPS.
Imports System.Runtime.InteropServices

<ProgId("PowerPoint.Application")>
Public Class CPowerPointApplication
    Public Property DisplayAlerts As Integer = 2                 ' ppAlertsAll
    Public Property FeatureInstall As Integer = 1
    Public Property AutomationSecurity As Integer = 1
    Public Property DisplayDocumentInformationPanel As Boolean = True
    Public Property Caption As String = "PowerPoint"
    Public Property Visible As Integer = 0
    Public Property WindowState As Integer = 1                   ' ppWindowNormal
    Public ReadOnly Property Presentations As New CPptPresentations()

    Public Sub Quit()
        Presentations.m_lstOpen.Clear()
    End Sub
End Class

Public Class CPptPresentations
    Friend ReadOnly m_lstOpen As New List(Of CPptPresentation)

    ''' <summary>
    ''' Only FileName is read in this stub; ReadOnly, Untitled and WithWindow are ignored, unlike
    ''' PowerPoint, which honours them.
    ''' </summary>
    Public Function Open(ByVal FileName As String, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal Untitled As Object = Nothing, _
      Optional ByVal WithWindow As Object = Nothing) As CPptPresentation
        Dim oPres As New CPptPresentation(Me, CHostDocument.ReadPages(FileName))
        m_lstOpen.Add(oPres)
        Return oPres
    End Function
End Class

Public Class CPptPresentation
    Private ReadOnly m_Presentations As CPptPresentations
    Public ReadOnly Property Slides As New CPptSlides()
    Public ReadOnly Property PrintOptions As New CPptPrintOptions()
    Public Property Saved As Integer = -1

    Friend Sub New(ByVal oPresentations As CPptPresentations, ByVal lstPages As List(Of CHostPage))
        m_Presentations = oPresentations
        For Each oPage As CHostPage In lstPages
            Slides.m_lstSlides.Add(New CPptSlide(oPage, Slides.m_lstSlides.Count + 1))
        Next
    End Sub

    Public Sub Close()
        m_Presentations.m_lstOpen.Remove(Me)
    End Sub

    ''' <summary>
    ''' FileFormat is ignored and the slides are always written as pptx in this stub, unlike
    ''' PowerPoint, which saves in the format FileFormat names.
    ''' </summary>
    Public Sub SaveAs(ByVal FileName As String, Optional ByVal FileFormat As Object = Nothing, Optional ByVal EmbedTrueTypeFonts As Object = Nothing)
        CHostDocument.WritePptx(Slides.m_lstSlides.Select(Function(s) s.m_Page).ToList(), FileName)
    End Sub

    ''' <summary>
    ''' RangeType 4 (ppPrintSlideRange) exports the slides of PrintRange, any other the whole deck.
    ''' </summary>
    Public Sub ExportAsFixedFormat(ByVal Path As String, ByVal FixedFormatType As Integer, Optional ByVal Intent As Object = Nothing, _
      Optional ByVal FrameSlides As Object = Nothing, Optional ByVal HandoutOrder As Object = Nothing, Optional ByVal OutputType As Object = Nothing, _
      Optional ByVal PrintHiddenSlides As Object = Nothing, Optional ByVal PrintRange As Object = Nothing, Optional ByVal RangeType As Object = Nothing, _
      Optional ByVal SlideShowName As Object = Nothing, Optional ByVal IncludeDocProperties As Object = Nothing, Optional ByVal KeepIRM As Object = Nothing, _
      Optional ByVal DocStructureTags As Object = Nothing, Optional ByVal BitmapMissingFonts As Object = Nothing, Optional ByVal UseISO19005_1 As Object = Nothing, _
      Optional ByVal ExternalExporter As Object = Nothing)
        Dim lstSlides As IEnumerable(Of CPptSlide) = Slides.m_lstSlides
        If CHostDocument.IsGiven(RangeType) AndAlso CInt(RangeType) = 4 Then
            Dim oRange As CPptPrintRange = CType(PrintRange, CPptPrintRange)
            lstSlides = lstSlides.Where(Function(s) s.SlideNumber >= oRange.Start AndAlso s.SlideNumber <= oRange.End)
        End If
        Dim lstPages As List(Of CHostPage) = lstSlides.Select(Function(s) s.m_Page).ToList()
        Select Case FixedFormatType
            Case 2 : CHostDocument.WritePdf(lstPages, Path, CHostDocument.IsGiven(UseISO19005_1) AndAlso CBool(UseISO19005_1))  ' ppFixedFormatTypePDF
            Case 1 : CHostDocument.WriteXps(lstPages, Path)                                                                      ' ppFixedFormatTypeXPS
            Case Else : Throw New ArgumentException("Unknown fixed format type " & FixedFormatType)
        End Select
    End Sub
End Class

Public Class CPptSlides
    Friend ReadOnly m_lstSlides As New List(Of CPptSlide)

    Public ReadOnly Property Count As Integer
        Get
            Return m_lstSlides.Count
        End Get
    End Property

    ''' <summary>1-based.</summary>
    Public Function Item(ByVal Index As Integer) As CPptSlide
        Return m_lstSlides(Index - 1)
    End Function
End Class

Public Class CPptSlide
    Friend ReadOnly m_Page As CHostPage
    Public ReadOnly Property SlideNumber As Integer

    Friend Sub New(ByVal oPage As CHostPage, ByVal nNumber As Integer)
        m_Page = oPage
        SlideNumber = nNumber
    End Sub
End Class

Public Class CPptPrintOptions
    Public ReadOnly Property Ranges As New CPptPrintRanges()
End Class

Public Class CPptPrintRanges
    ''' <summary>
    ''' This stub only builds the range and does not store it in Ranges, unlike PowerPoint, where
    ''' Add puts it in the collection.
    ''' </summary>
    Public Function Add(ByVal Start As Integer, ByVal [End] As Integer) As CPptPrintRange
        Return New CPptPrintRange(Start, [End])
    End Function
End Class

Public Class CPptPrintRange
    Public ReadOnly Property Start As Integer
    Public ReadOnly Property [End] As Integer
    Friend Sub New(ByVal nStart As Integer, ByVal nEnd As Integer)
        Start = nStart
        [End] = nEnd
    End Sub
End Class
