''' <summary>
''' Holds shared numeric and string values for the program's Office automation and export code,
''' grouped by application under comment headings. It also holds a default timeout and PowerPoint's
''' print output types as an enum. Each value is a compile-time constant, so it is substituted at
''' every use, and changing one requires recompiling its callers. Constants declared without As take
''' their type from the literal, here Integer.
''' </summary>
Public Class Constants
    ''' <summary>
    ''' 10 * 60 * 1000 evaluates to 600,000, which is ten minutes when read as milliseconds.
    ''' </summary>
    Public Const nTimeoutDefault = 10 * 60 * 1000

    Public Const msoFalse As Integer = 0
    ''' <summary>
    ''' In VB and COM, True is numerically -1 and False is 0, so the true value here is -1 rather
    ''' than 1.
    ''' </summary>
    Public Const msoTrue As Integer = -1

    Public Enum PpPrintOutputType As Integer
        ppPrintOutputFourSlideHandouts = 8
        ppPrintOutputNineSlideHandouts = 9
        ppPrintOutputNotesPages = 5
        ppPrintOutputOneSlideHandouts = 10
        ppPrintOutputOutline = 6
        ppPrintOutputSixSlideHandouts = 4
        ppPrintOutputSlides = 1
        ppPrintOutputThreeSlideHandouts = 3
        ppPrintOutputTwoSlideHandouts = 2
    End Enum

    ''' <summary>
    ''' These marker strings stand for all worksheets or the default one instead of a sheet name. An
    ''' Excel sheet name cannot contain an asterisk, so the markers cannot collide with a real
    ''' sheet.
    ''' </summary>
    Public Const exAllWorksheets As String = "*all*"
    Public Const exDafaultWorksheet As String = "*default*"

    Public Const msoFeatureInstallNone As Integer = 0
    Public Const msoAutomationSecurityForceDisable As Integer = 3
    Public Const msoFileValidationSkip As Integer = 1
    Public Const msoEncodingUTF8 As Integer = 65001
    Public Const msoEncodingKOI8R As Integer = 20866
    Public Const msoEncodingUSASCII As Integer = 20127
    Public Const msoEncodingWestern As Integer = 1252

    'MS Word
    Public Const wdAlertsNone As Integer = 0
    Public Const wdDoNotSaveChanges As Integer = 0
    Public Const wdStatisticPages As Integer = 2
    Public Const wdPrintRangeOfPages As Integer = 4
    Public Const wdPrintWholeDocument As Integer = 0
    Public Const wdOrientLandscape As Integer = 1
    Public Const wdOrientPortrait As Integer = 0
    Public Const wdExportFormatPDF As Integer = 17
    Public Const wdExportFormatXPS As Integer = 18
    Public Const wdExportOptimizeForPrint As Integer = 0
    Public Const wdExportAllDocument As Integer = 0
    Public Const wdExportFromTo As Integer = 3
    Public Const wdExportCreateWordBookmarks As Integer = 2
    Public Const wdExportDocumentContent As Integer = 0
    Public Const wdFormatDocumentDefault As Integer = 16  '.docx

    'MS PowerPoint
    Public Const ppAlertsNone As Integer = 1
    Public Const ppWindowMinimized As Integer = 2
    Public Const ppFixedFormatTypeXPS As Integer = 1
    Public Const ppFixedFormatTypePDF As Integer = 2
    Public Const ppFixedFormatIntentPrint As Integer = 2
    Public Const ppPrintSlideRange As Integer = 4

    'MS Publisher
    Public Const pbDoNotSaveChanges As Integer = 3

    'MS Visio
    Public Const visOpenRO As Integer = 2
    Public Const visOpenDontList As Integer = 8
    Public Const visOpenMacrosDisabled As Integer = 128
    Public Const visOpenHidden As Integer = 64

    'MS Project
    Public Const projDoNotSave As Integer = 0
    Public Const projPoolReadOnly As Integer = 1
    Public Const projPDF As Integer = 0
    Public Const projXPS As Integer = 1

    ' Outlook Constants
    Public Const olDOC As Integer = 4 'Microsoft Office Word
    Public Const olDiscard As Integer = 1

    Public Const swDocDRAWING As Integer = 3
    Public Const swOpenDocOptions_Silent As Integer = 1

    'MS Excel
    Public Const xlTypePDF = 0
    Public Const xlTypeXPS = 1
    Public Const xlTypeXLS = 56
    Public Const xlTypeXLSX = 51

    Public Const xlQualityStandard As Integer = 0

End Class
