' Keeps state shared by page handlers, including counters, an output file list, the last error
' code and a PrintDocument with its printer's paper sizes and sources. SetPrinterData must run
' with a non-empty name before the printer methods: DeterminatePageFormat returns Nothing without
' m_PD, and SetPageSource uses m_PD and m_PaperSources without checks. DeterminatePageFormat picks
' a paper size for page dimensions with help from GetPageFormatTolerance. SetPageSource then
' applies a tray and a size to the document's default page settings.
Imports System.Drawing.Printing

Public Class CHelperVariables
    ' Переменные, полезные для обработчиков

    ' Каталог помощника
    Public m_sHelperFolder As String = Nothing

    ' Счетчик обработанных страниц при обработке входного файла или вообще всех фалов
    Public m_nProcessedPagesCounter As Integer = 0

    ' Счетчик входных файлов из параметров коммандной строки
    Public m_nSourceFilesCounter As Integer = 0

    ' Поле, в котором можно сложить коллекцию всех сгенерированных файлов
    Public m_saOutFilesList As List(Of String) = Nothing

    ' Поле, в котором держать PrintDocument
    Public m_PD As PrintDocument = Nothing
    Public m_sOldPrinterName As String = Nothing

    ' Поля, в которых списки допустимых форматов и листоисточников можно держать
    Public m_PaperSizes As List(Of Printing.PaperSize) = Nothing
    Public m_PaperSources As List(Of Printing.PaperSource) = Nothing

    ' Последняя ошибка
    Public m_nErrorCode As iRetcode = iRetcode.irc_Uncknown

    ' Watermark image object ids by image file
    Public m_WMObjectsTable As Hashtable = Nothing

	' Количество страниц в документе
	Public m_nPagesQty As Integer = 0

    Public Sub New()
        m_sHelperFolder = CFileTools2.GetProcessableFolder("ABCHelper2")
    End Sub

    ''' <summary>
    ''' Lists are rebuilt as new lists holding the same elements, while m_PD is the same
    ''' PrintDocument, so printer changes made through either object show in both; m_WMObjectsTable
    ''' is not copied and stays Nothing.
    ''' </summary>
    Public Sub New(ByRef hlpVars As CHelperVariables)
        m_sHelperFolder = hlpVars.m_sHelperFolder
        m_nProcessedPagesCounter = hlpVars.m_nProcessedPagesCounter
        m_nSourceFilesCounter = hlpVars.m_nSourceFilesCounter
        m_nPagesQty = hlpVars.m_nPagesQty

        If (Not IsNothing(hlpVars.m_saOutFilesList)) Then
            m_saOutFilesList = New List(Of String)
            For Each s As String In hlpVars.m_saOutFilesList
                m_saOutFilesList.Add(s)
            Next
        End If

        m_sOldPrinterName = hlpVars.m_sOldPrinterName
        m_PD = hlpVars.m_PD

        If (Not IsNothing(hlpVars.m_PaperSizes)) Then
            m_PaperSizes = New List(Of Printing.PaperSize)
            For Each ps As Printing.PaperSize In hlpVars.m_PaperSizes
                m_PaperSizes.Add(ps)
            Next
        End If

        If (Not IsNothing(hlpVars.m_PaperSources)) Then
            m_PaperSources = New List(Of Printing.PaperSource)
            For Each ps As Printing.PaperSource In hlpVars.m_PaperSources
                m_PaperSources.Add(ps)
            Next
        End If

        m_nErrorCode = hlpVars.m_nErrorCode
    End Sub

    ''' <summary>
    ''' An empty name leaves every printer field unchanged. A new PrintDocument starts on the system
    ''' default printer, whose name is saved in m_sOldPrinterName before switching, so the size and
    ''' source lists describe the requested printer.
    ''' </summary>
    Public Sub SetPrinterData(ByVal sPrinterName As String)
        If sPrinterName.Length <> 0 Then
            m_PD = New Printing.PrintDocument()
            m_sOldPrinterName = m_PD.PrinterSettings.PrinterName
            m_PD.PrinterSettings.PrinterName = sPrinterName

            m_PaperSizes = New List(Of Printing.PaperSize)
            For Each o As Object In m_PD.PrinterSettings.PaperSizes
                m_PaperSizes.Add(CType(o, Printing.PaperSize))
            Next

            m_PaperSources = New List(Of Printing.PaperSource)
            For Each o As Object In m_PD.PrinterSettings.PaperSources
                m_PaperSources.Add(CType(o, Printing.PaperSource))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Picks the allowed per-side difference from the larger side: below 590 gives 6, 590 to 2360
    ''' inclusive gives 8, above that gives 12; e.g. 595x842 has larger side 842 and gets 8. The
    ''' three ranges cover every integer, so Return 0 is not reached.
    ''' </summary>
    Public Function GetPageFormatTolerance(ByVal w As Integer, ByVal h As Integer) As Integer
        Dim nMaxSize As Integer = Math.Max(w, h)

        If (nMaxSize < 590) Then Return 6

        If (nMaxSize >= 590 AndAlso nMaxSize <= 2360) Then Return 8

        If (nMaxSize > 2360) Then Return 12

        Return 0

    End Function

    ''' <summary>
    ''' Sides are compared as a shorter and a longer one, so orientation does not matter, and
    ''' closeness is the Euclidean distance between those pairs. Starting from the default paper
    ''' size, the first pass keeps the closest size seen but stops at the first one strictly larger
    ''' than the page on both sides.
    ''' </summary>
    Public Function DeterminatePageFormat(ByVal w As Integer, ByVal h As Integer) As PaperSize
        If (IsNothing(m_PD)) Then Return Nothing

        ' Нужно определить наиболее подходящий (для пдф) формат листа
        Dim nMinSize As Integer = Math.Min(w, h)
        Dim nMaxSize As Integer = Math.Max(w, h)
        Dim DefPaperSize As Printing.PaperSize = m_PD.DefaultPageSettings.PaperSize

        Dim nMinSizeFirst As Integer = Math.Min(DefPaperSize.Width, DefPaperSize.Height)
        Dim nMaxSizeFirst As Integer = Math.Max(DefPaperSize.Width, DefPaperSize.Height)
        Dim nDiaFirst As Double = Math.Sqrt((nMinSizeFirst - nMinSize) * (nMinSizeFirst - nMinSize) + (nMaxSizeFirst - nMaxSize) * (nMaxSizeFirst - nMaxSize))
        Dim bLargerSizeFound As Boolean = False

        For Each ps As Printing.PaperSize In m_PaperSizes
            Dim nMinSizeOther As Integer = Math.Min(ps.Width, ps.Height)
            Dim nMaxSizeOther As Integer = Math.Max(ps.Width, ps.Height)
            Dim nDiaOther As Double = Math.Sqrt((nMinSizeOther - nMinSize) * (nMinSizeOther - nMinSize) + (nMaxSizeOther - nMaxSize) * (nMaxSizeOther - nMaxSize))

            If (nMinSizeOther > nMinSize) And (nMaxSizeOther > nMaxSize) Then
                DefPaperSize = ps
                nDiaFirst = nDiaOther
                bLargerSizeFound = True
                Exit For
            End If

            If (nDiaOther < nDiaFirst) Then
                DefPaperSize = ps
                nDiaFirst = nDiaOther
            End If
        Next

        ' Ищу максимально близкий размер в смысле абс. разности сторон не больше чем nTolerance
        Dim nTolerance As Integer = GetPageFormatTolerance(nMinSize, nMaxSize)
        ' Only after a larger size was found, a second pass returns the first size within
        ' nTolerance on both sides, or else the closest size larger on both sides; e.g. page
        ' 826x1168 gets tolerance 8, so a 827x1169 size matches and is returned.
        If (bLargerSizeFound) Then

            For Each ps As Printing.PaperSize In m_PaperSizes
                Dim nMinSizeSecond As Integer = Math.Min(ps.Width, ps.Height)
                Dim nMaxSizeSecond As Integer = Math.Max(ps.Width, ps.Height)

                If (Math.Abs(nMinSize - nMinSizeSecond) <= nTolerance) And (Math.Abs(nMaxSize - nMaxSizeSecond) <= nTolerance) Then
                    DefPaperSize = ps
                    Exit For
                End If

                Dim nDiaSecond As Double = Math.Sqrt((nMinSizeSecond - nMinSize) * (nMinSizeSecond - nMinSize) + (nMaxSizeSecond - nMaxSize) * (nMaxSizeSecond - nMaxSize))

                If (nMinSizeSecond > nMinSize) And (nMaxSizeSecond > nMaxSize) Then
                    If (nDiaSecond < nDiaFirst) Then
                        DefPaperSize = ps
                        nDiaFirst = nDiaSecond
                    End If
                End If
            Next

        End If

        ' Without a larger size this is the first pass's closest size, which may be smaller than
        ' the page.
        Return DefPaperSize

    End Function

    ''' <summary>
    ''' nTray -2 selects the first automatic-feed source and, if papSize is given, sets the paper
    ''' size; -1 changes nothing; other values select the source whose RawKind equals nTray and
    ''' ignore papSize. With no matching source the current source stays.
    ''' </summary>
    Public Sub SetPageSource(ByVal nTray As Integer, ByVal papSize As PaperSize)
        Select Case nTray
            Case -2
                For Each ps As PaperSource In m_PaperSources
                    If (ps.Kind = Drawing.Printing.PaperSourceKind.AutomaticFeed) Then
                        m_PD.DefaultPageSettings.PaperSource = ps
                        Exit For
                    End If
                Next
                If (IsNothing(papSize)) Then Exit Sub
                m_PD.DefaultPageSettings.PaperSize = papSize

            Case -1

            Case Else
                For Each ps As PaperSource In m_PaperSources
                    If (ps.RawKind = nTray) Then
                        m_PD.DefaultPageSettings.PaperSource = ps
                        Exit For
                    End If
                Next

        End Select

    End Sub

End Class ' class CHelperVariables
