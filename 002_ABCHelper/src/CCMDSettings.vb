' Holds the options for one helper run as public fields with defaults: the action to take, plus
' printing, conversion, page-number, image-resize, watermark and logging settings. The
' command-line constructor sets up logging first. It then reads each switch through CCmdLineParser
' and maps text or integer values onto library enums, falling back to a default for anything it
' does not recognise. The copy constructor builds a second instance with the same field values.
' The four log wrappers write to the log file only while m_sLogFilePath is set, so a failed
' logging setup silences them instead of raising errors.
Imports WebSupergoo.ABCpdf10
Imports WebSupergoo.ABCpdf10.XRendering
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.IO
Imports System.Text


Public Class CCMDSettings
    ''' <summary>
    ''' Stays UNKNOWN when -verb is missing or is not one of print, convert or getinfo, because the
    ''' parsing constructor has no assignment for that case.
    ''' </summary>
    Public m_nHelperAction As HelperAction = HelperAction.UNKNOWN

#Region "Creating worker threads parameter"
    ''' <summary>
    ''' The parsing constructor also uses -1 as the fallback when -maxthreads is absent, so a parsed
    ''' instance and a default-constructed one agree here.
    ''' </summary>
    Public m_nMaxThreadsQty As Integer = -1
#End Region

#Region "Printing parameters"
    Public m_sPrinterName As String = Nothing
    Public m_nCopiesToPrint As Integer = 0
    Public m_bCollatePrintedCopies As Boolean = True
    Public m_bPrintAnnotations As Object = True 'Not being actually used in the code. Backward compatibility only
    Public m_bAutoRotate As Object = True
    Public m_bCenter As Object = True
    Public m_nScaleMode As Integer = 0
    Public m_nPrintAsImage As Integer = 0
    Public m_bVectorizeText As Object = False
    Public m_nDuplexMode As DuplexMode = DuplexMode.PrinterDefault
    Public m_bFlattenPage As Boolean = False
    Public m_sSrcDocFile As String = Nothing
    Public m_PagesRange As CRangesCollection = Nothing
    Public m_SrcPasswords As List(Of String) = Nothing
    Public m_sAttachedFileName As String = Nothing
    Public m_bPrintPortfolioCover As Object = True
    Public m_nPaperSourceTray As Integer
    Public m_bDisplayPrintArea As Object = False
#End Region

#Region "Conversion parameters"
    Public m_nOutputFMT As FileFormat = FileFormat.Pdf
    Public m_sOutputFolderPath As String = Nothing
    Public m_bOwervriteExistingFile As Boolean = False
    ''' <summary>
    ''' -1 is cast into the enum rather than picking a named member; the parser keeps this value for
    ''' a missing -cs switch and for any unrecognised colour-space text.
    ''' </summary>
    Public m_nCS As ColorSpaceType = -1
    Public m_bKeepAlphaChannel As Object = False
    Public m_nCompression As Compression = Compression.Lzw
    Public m_nMultipage As Multipage = Multipage.asis
    Public m_nVRes As Object = 0
    Public m_nHRes As Object = 0
    Public m_nBPC As Object = 0

    '#IT26363
    Public m_sOutPassword As String = Nothing
    Public m_sOutputFileName As String = Nothing

    Public m_bValidateSignatures As Boolean = True
#End Region

#Region "GetInfo"
    Public m_nPageProcMode As PagePreprocessingMode = PagePreprocessingMode.GDI
#End Region

#Region "XPS unpacking and pagination"
    Public m_nHorOffset As Integer = 0
    Public m_nVerOffset As Integer = 0
    Public m_bXPS2MSXPS As Object = True
    Public m_nSpliStep As Integer = 0
#End Region

#Region "Image resizing"
    Public m_fNewWidth As Single = 0.0F
    Public m_fNewHeight As Single = 0.0F
    Public m_nNewSizeMeasure As SizeMeasure = SizeMeasure.Pixels
    Public m_bKeepProportins As Boolean = True
#End Region

    Public m_nRotationAngle As Integer = 0 'In degrees
    Public m_nJPGQuality As Integer = 0

    '#IT32223
    '#IT28041
    Public m_PageNumber As New CPageNumber
    '#IT34338
    Public m_sLogFilePath As String = Nothing
    Public m_sLogDir As String = Nothing

    'IT#33410
    Public m_Watermarks As List(Of CWatermark) = Nothing

    Public m_nPageOrientation As EPageOrientation = EPageOrientation.PrinterDefault

    '#IT33616
    Public m_bSingleJobPrinting As Boolean = False

    'IT#33616_5
    Public m_nPaperSizeID As Integer = -1

    'IT#27220
    Public m_bOverPrint As Boolean = False

    'IT#33910
    Public m_nStaplingMode As Stapling = Stapling.PrinterDefault

    'IT#33261
    Public m_sCertsFolderPath As String = Nothing

    Public m_bPrintCutMarks As Boolean = False

    'IT#26426
    Public m_bCompactingFiles As Boolean = False

    ''' <summary>
    ''' All four log wrappers share one guard: when m_sLogFilePath is Nothing they return without
    ''' writing. That happens after a default construction, or when logging could not be prepared.
    ''' </summary>
    Public Sub SpannedMsgToLog(ByRef msg As String)
        If IsNothing(m_sLogFilePath) = False Then
            CLogging.SpannedMsgToLog(m_sLogFilePath, msg)
        End If
    End Sub

    Public Sub ErrorMsgToLog(ByRef msg As String)
        If IsNothing(m_sLogFilePath) = False Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, msg)
        End If
    End Sub

    Public Sub WarningMsgToLog(ByRef msg As String)
        If IsNothing(m_sLogFilePath) = False Then
            CLogging.WarningMsgToLog(m_sLogFilePath, msg)
        End If
    End Sub

    Public Sub TextMsgToLog(ByRef msg As String)
        If IsNothing(m_sLogFilePath) = False Then
            CLogging.TextMsgToLog(m_sLogFilePath, msg)
        End If

    End Sub

    ''' <summary>
    ''' Leaves every field at its declared initializer, so m_PagesRange, m_SrcPasswords and
    ''' m_Watermarks stay Nothing until the caller fills them.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies each field in turn. The List fields (m_SrcPasswords, m_Watermarks) are assigned by
    ''' reference, so the copy and its source share the same list objects, and adding to one list is
    ''' seen through both instances.
    ''' </summary>
    Public Sub New(ByRef cmdSet As CCMDSettings)
        m_nHelperAction = cmdSet.m_nHelperAction
        m_nMaxThreadsQty = cmdSet.m_nMaxThreadsQty
        m_sPrinterName = cmdSet.m_sPrinterName
        m_nCopiesToPrint = cmdSet.m_nCopiesToPrint
        m_bCollatePrintedCopies = cmdSet.m_bCollatePrintedCopies
        m_bPrintAnnotations = cmdSet.m_bPrintAnnotations
        m_bAutoRotate = cmdSet.m_bAutoRotate
        m_bCenter = cmdSet.m_bCenter
        m_nScaleMode = cmdSet.m_nScaleMode
        m_nPrintAsImage = cmdSet.m_nPrintAsImage
        m_bVectorizeText = cmdSet.m_bVectorizeText
        m_nDuplexMode = cmdSet.m_nDuplexMode
        m_PageNumber = cmdSet.m_PageNumber '#IT32223
        m_bFlattenPage = cmdSet.m_bFlattenPage
        m_sSrcDocFile = cmdSet.m_sSrcDocFile
        m_PagesRange = cmdSet.m_PagesRange
        m_SrcPasswords = cmdSet.m_SrcPasswords
        m_sAttachedFileName = cmdSet.m_sAttachedFileName
        m_bPrintPortfolioCover = cmdSet.m_bPrintPortfolioCover
        m_nPaperSourceTray = cmdSet.m_nPaperSourceTray
        m_bDisplayPrintArea = cmdSet.m_bDisplayPrintArea
        m_nOutputFMT = cmdSet.m_nOutputFMT
        m_sOutputFolderPath = cmdSet.m_sOutputFolderPath
        m_bOwervriteExistingFile = cmdSet.m_bOwervriteExistingFile
        m_nCS = cmdSet.m_nCS
        m_bKeepAlphaChannel = cmdSet.m_bKeepAlphaChannel
        m_nCompression = cmdSet.m_nCompression
        m_nMultipage = cmdSet.m_nMultipage
        m_nVRes = cmdSet.m_nVRes
        m_nHRes = cmdSet.m_nHRes
        m_nBPC = cmdSet.m_nBPC
        m_sOutPassword = cmdSet.m_sOutPassword
        m_sOutputFileName = cmdSet.m_sOutputFileName
        m_bValidateSignatures = cmdSet.m_bValidateSignatures
        m_nPageProcMode = cmdSet.m_nPageProcMode
        m_nHorOffset = cmdSet.m_nHorOffset
        m_nVerOffset = cmdSet.m_nVerOffset
        m_bXPS2MSXPS = cmdSet.m_bXPS2MSXPS
        m_nSpliStep = cmdSet.m_nSpliStep
        m_fNewWidth = cmdSet.m_fNewWidth
        m_fNewHeight = cmdSet.m_fNewHeight
        m_nNewSizeMeasure = cmdSet.m_nNewSizeMeasure
        m_bKeepProportins = cmdSet.m_bKeepProportins
        m_nRotationAngle = cmdSet.m_nRotationAngle
        m_nJPGQuality = cmdSet.m_nJPGQuality
        m_sLogFilePath = cmdSet.m_sLogFilePath
        m_sLogDir = cmdSet.m_sLogDir

        'IT#33410
        m_Watermarks = cmdSet.m_Watermarks
        m_nPageOrientation = cmdSet.m_nPageOrientation
        m_bSingleJobPrinting = cmdSet.m_bSingleJobPrinting
        m_nPaperSizeID = cmdSet.m_nPaperSizeID
        m_bOverPrint = cmdSet.m_bOverPrint
        m_nStaplingMode = cmdSet.m_nStaplingMode
        m_sCertsFolderPath = cmdSet.m_sCertsFolderPath
        m_bPrintCutMarks = cmdSet.m_bPrintCutMarks

        'IT#26426 _04
        m_bCompactingFiles = cmdSet.m_bCompactingFiles
    End Sub

    ''' <summary>
    ''' Builds the settings from the process command line. Logging is prepared before anything else,
    ''' so later parse steps and the copies check can write to the log.
    ''' </summary>
    Public Sub New(ByRef cmdArgs As String())

        ' The parser is fed System.Environment.GetCommandLineArgs, the arguments of the running
        ' process.
        Dim cmdParser As New CCmdLineParser(System.Environment.GetCommandLineArgs)

        '#IT34338
        m_sLogFilePath = cmdParser.GetFeatureValue("-log", "no").Trim(New Char() {" "c, ControlChars.Cr, ControlChars.Lf})
        ' The -log value has surrounding spaces, CR and LF stripped so a path pasted from a script
        ' still resolves. Its folder is derived here before MakeLoggingReady is asked to prepare
        ' both.
        m_sLogDir = CFileTools2.GetFileDirectory(m_sLogFilePath)
        ' If preparation fails, the path is cleared, which turns every later SpannedMsgToLog,
        ' ErrorMsgToLog and the other wrappers into no-ops instead of errors.
        If CLogging.MakeLoggingReady(m_sLogFilePath, m_sLogDir) = False Then
            m_sLogFilePath = Nothing
        End If

        Dim msg As String
        Dim sCheck As String

        msg = "CCMDSettings::New('cmdArgs') begins"
        SpannedMsgToLog(msg)
        msg = "Received command line:"
        SpannedMsgToLog(msg)
        msg = cmdParser.GetCommandLine()
        SpannedMsgToLog(msg)

        'Get waht to do first
        Select Case cmdParser.GetFeatureValue("-verb", "").ToLower
            ' The verb is lower-cased before matching, so "-verb Print" and "-verb PRINT" both
            ' select PRINT.
            Case "print"
                m_nHelperAction = HelperAction.PRINT
            Case "convert"
                m_nHelperAction = HelperAction.CONVERT
            Case "getinfo"
                m_nHelperAction = HelperAction.GETINFO
            Case Else
                'already set as unknown
        End Select


        m_nMaxThreadsQty = cmdParser.GetIntegerFeatureValue("-maxthreads", -1)

        m_sSrcDocFile = cmdParser.GetFeatureValue("-src", "")

        'Check if the document is encrypted and if it really is the case, 
        'should we ask for a password 
        sCheck = cmdParser.GetFeatureValue("-spwd", "")
        ' The list is always created, so it is never Nothing after parsing. Without -spwd it holds
        ' one empty string.
        m_SrcPasswords = New List(Of String)
        ' A value starting with "@" names a text file read with its detected encoding, one
        ' password per line. For example, "@pw.txt" containing two lines yields a two-entry list.
        ' Any other value is added as the single entry.
        If sCheck.StartsWith("@") = True Then
            Dim sFilePath As String = sCheck.TrimStart(New Char() {"@"c})
            Using sr As StreamReader = New StreamReader(sFilePath, CCommon.GetFileEncoding(sFilePath))
                Do While sr.Peek() >= 0
                    m_SrcPasswords.Add(sr.ReadLine)
                Loop
            End Using
        Else
            m_SrcPasswords.Add(sCheck)
        End If

        'Check if the portfolio should be processed as a separate document  QC#6107
        m_sAttachedFileName = cmdParser.GetFeatureValue("-attfn", "+")

        m_sPrinterName = cmdParser.GetFeatureValue("-prn", "")
        m_nCopiesToPrint = cmdParser.GetIntegerFeatureValue("-copies", 1)
        ' A copies value below 1, e.g. "-copies 0", is logged and then thrown, so construction
        ' fails and no settings object is produced.
        If m_nCopiesToPrint < 1 Then
            msg = "m_nCopiesToPrint = " + m_nCopiesToPrint.ToString
            ErrorMsgToLog(msg)
            Throw New System.Exception(msg)
        End If
        ' The -prange text, "all" when absent, is handed to the collection as one entry for
        ' CRangesCollection to interpret.
        m_PagesRange = New CRangesCollection
        m_PagesRange.Add(cmdParser.GetFeatureValue("-prange", "all"))
        m_bPrintPortfolioCover = cmdParser.GetBooleanFeatureValue("-cover", True)
        m_bCollatePrintedCopies = cmdParser.GetBooleanFeatureValue("-collate", True)

        ' Integer codes map as 1 to Simplex, 2 to Vertical and 3 to Horizontal. Any other number,
        ' including the absent-switch value -1, leaves the choice to the printer.
        Select Case cmdParser.GetIntegerFeatureValue("-duplex", -1)        '#IT32841
            Case 1
                m_nDuplexMode = DuplexMode.Simplex
            Case 3
                m_nDuplexMode = DuplexMode.Horizontal
            Case 2
                m_nDuplexMode = DuplexMode.Vertical
            Case Else
                m_nDuplexMode = DuplexMode.PrinterDefault
        End Select

        m_bPrintAnnotations = cmdParser.GetBooleanFeatureValue("-annotations", True)
        m_bAutoRotate = cmdParser.GetBooleanFeatureValue("-autorotate", True)
        m_bCenter = cmdParser.GetBooleanFeatureValue("-center", True)
        m_nScaleMode = cmdParser.GetIntegerFeatureValue("-scale", 0) 'orig doc - 0, to fit - 1, fixed zoom - 2
        ' Codes 0, 1 and 3 are kept. Any other positive code becomes 2, so "-scale 7" gives 2.
        ' Zero or negative values are not matched by either case, so "-scale -4" stays -4.
        Select Case m_nScaleMode
            Case 0, 1, 3
                'OK. Do nothing
            Case Is > 0
                m_nScaleMode = 2
        End Select

        '#IT32223
        '#IT28041
        m_PageNumber.m_nFontSize = cmdParser.GetIntegerFeatureValue("-pnfontsize", 0)
        ' Page-number settings are written straight into the CPageNumber instance created by the
        ' field initializer. The font colour goes through SetFontBrush rather than a field, and
        ' the positions default to bottom and right.
        m_PageNumber.m_sFontName = cmdParser.GetFeatureValue("-pnfontname", "Arial")
        m_PageNumber.SetFontBrush(cmdParser.GetColorFeatureValue("-pnfontcolor", Color.Black))
        m_PageNumber.m_nVertPosition = cmdParser.GetPositionFeatureValue("-pnvertpos", "bottom")
        m_PageNumber.m_nHorPosition = cmdParser.GetPositionFeatureValue("-pnhorpos", "right")
        m_PageNumber.m_sTemplate = cmdParser.GetFeatureValue("-pntemplate", "%PAGENO%")

        m_bFlattenPage = cmdParser.GetBooleanFeatureValue("-flatten", False)

        ' With no -tray switch the tray value comes from
        ' ESpecPaperSourceId.spsChoosePaperSourceByDocPageSize, not from a zero default.
        m_nPaperSourceTray = cmdParser.GetIntegerFeatureValue("-tray", ESpecPaperSourceId.spsChoosePaperSourceByDocPageSize)

        ' Both "tif"/"tiff" and "jpg"/"jpeg" are accepted. An unknown format name such as "bmp"
        ' silently falls back to Pdf instead of failing.
        Select Case cmdParser.GetFeatureValue("-outfmt", "pdf").ToLower
            Case "pdfa1a"
                m_nOutputFMT = FileFormat.PdfA1a
            Case "pdfa1b"
                m_nOutputFMT = FileFormat.PdfA1b
            Case "xps"
                m_nOutputFMT = FileFormat.XPS
            Case "tif", "tiff"
                m_nOutputFMT = FileFormat.TIFF
            Case "emf"
                m_nOutputFMT = FileFormat.EMF
            Case "png"
                m_nOutputFMT = FileFormat.PNG
            Case "jpg", "jpeg"
                m_nOutputFMT = FileFormat.JPEG
            Case Else
                m_nOutputFMT = FileFormat.Pdf
        End Select

        m_sOutputFolderPath = cmdParser.GetFeatureValue("-outdir", "")

        '#IT26363           
        m_sOutputFileName = cmdParser.GetFeatureValue("-outfile", "")

        m_bOwervriteExistingFile = cmdParser.GetBooleanFeatureValue("-overwrite", False)
        m_sOutPassword = cmdParser.GetFeatureValue("-outpwd", "")

        ' Both resolutions default to 100 when their switches are absent, although the field
        ' initializers are 0.
        m_nVRes = cmdParser.GetIntegerFeatureValue("-vres", 100)
        m_nHRes = cmdParser.GetIntegerFeatureValue("-hres", 100)

        ' "-1" is the fallback text, so a missing switch reaches the Case Else branch.
        Select Case cmdParser.GetFeatureValue("-cs", "-1").ToLower
            Case "gray"
                m_nCS = ColorSpaceType.Gray
            Case "indexed"
                m_nCS = ColorSpaceType.Indexed
            Case "cmyk"
                m_nCS = ColorSpaceType.Cmyk
            Case "lab"
                m_nCS = ColorSpaceType.Lab
            Case "rgb"
                m_nCS = ColorSpaceType.Rgb
            ' "rgba" is the only value that sets m_bKeepAlphaChannel. It stores Rgb as the colour
            ' space and records the alpha flag separately.
            Case "rgba"
                '-cs rgba -bpc 8 
                m_nCS = ColorSpaceType.Rgb
                m_bKeepAlphaChannel = True
            Case Else
                m_nCS = -1
        End Select

        ' Names map onto library compression members; note "flate" selects Deflate while
        ' "adobeflate" is its own member. Anything unrecognised falls back to Lzw, the same as the
        ' default.
        Select Case cmdParser.GetFeatureValue("-compression", "lzw").ToLower
            Case "g4"
                m_nCompression = Compression.G4
            Case "g3"
                m_nCompression = Compression.G3
            Case "flate"
                m_nCompression = Compression.Deflate
            Case "lzw"
                m_nCompression = Compression.Lzw
            Case "jpeg"
                m_nCompression = Compression.Jpeg
            Case "none"
                m_nCompression = Compression.None
            Case "packbits"
                m_nCompression = Compression.Packbits
            Case "adobeflate"
                m_nCompression = Compression.AdobeFlate
            Case Else
                m_nCompression = Compression.Lzw
        End Select

        Select Case cmdParser.GetFeatureValue("-multipage", "asis").ToLower
            Case "split"
                m_nMultipage = Multipage.split
            Case "append"
                m_nMultipage = Multipage.append
            Case Else
                m_nMultipage = Multipage.asis
        End Select

        ' Only 1 and 16 are kept as given. Every other depth, e.g. "-bpc 24", is forced to 8.
        Select Case cmdParser.GetIntegerFeatureValue("-bpc", 8)
            Case 1
                m_nBPC = 1
            Case 16
                m_nBPC = 16
            Case Else
                m_nBPC = 8
        End Select

        ' The parsed default "gdistream" differs from the field initializer GDI. Any unrecognised
        ' text, including an empty value, selects XPS rather than a GDI mode.
        Select Case cmdParser.GetFeatureValue("-pageproc", "gdistream").ToLower
            Case "gdi"
                m_nPageProcMode = PagePreprocessingMode.GDI
            Case "gdistream"
                m_nPageProcMode = PagePreprocessingMode.GDISTREAM
            Case Else
                m_nPageProcMode = PagePreprocessingMode.XPS
        End Select

        m_nPrintAsImage = cmdParser.GetIntegerFeatureValue("-prnasimg", 0)
        m_bVectorizeText = cmdParser.GetBooleanFeatureValue("-vectorize", False)
        m_bDisplayPrintArea = cmdParser.GetBooleanFeatureValue("-prnarea", False)
        m_nHorOffset = cmdParser.GetIntegerFeatureValue("-horoffset", 0)
        m_nVerOffset = cmdParser.GetIntegerFeatureValue("-veroffset", 0)

        m_bXPS2MSXPS = cmdParser.GetBooleanFeatureValue("-xps2msxps", True)
        m_nSpliStep = cmdParser.GetIntegerFeatureValue("-splitstep", 0)

        ' The parser returns Double, and the value is narrowed to Single for the resize fields.
        ' Zero is the value when a dimension is not given.
        m_fNewWidth = CType(cmdParser.GetDoubleFeatureValue("-width", 0.0), System.Single)
        m_fNewHeight = CType(cmdParser.GetDoubleFeatureValue("-height", 0.0), System.Single)
        ' Only the exact text "pixel" selects pixels. Any other word, such as "percent" or a
        ' misspelling, selects Percents.
        Select Case cmdParser.GetFeatureValue("-measure", "pixel").ToLower
            Case "pixel"
                m_nNewSizeMeasure = SizeMeasure.Pixels
            Case Else
                m_nNewSizeMeasure = SizeMeasure.Percents
        End Select
        m_bKeepProportins = cmdParser.GetBooleanFeatureValue("-proportions", True)

        m_nRotationAngle = cmdParser.GetIntegerFeatureValue("-rotate", 0)

        m_nJPGQuality = cmdParser.GetIntegerFeatureValue("-jpgqual", 85)

        'IT#33410
        sCheck = cmdParser.GetFeatureValue("-watermark", "")
        ' Unlike the password list, the watermark list is created only when -watermark has a
        ' value, so m_Watermarks stays Nothing without the switch. An "@file" value adds one
        ' CWatermark per line of the file.
        If sCheck <> "" Then
            m_Watermarks = New List(Of CWatermark)
            If sCheck.StartsWith("@") = True Then
                sCheck = sCheck.TrimStart(New Char() {"@"c})
                Using sr As StreamReader = New StreamReader(sCheck, CCommon.GetFileEncoding(sCheck))
                    Do While sr.Peek() >= 0
                        m_Watermarks.Add(New CWatermark(sr.ReadLine))
                    Loop
                End Using
            Else
                m_Watermarks.Add(New CWatermark(sCheck))
            End If
        End If
        ' The integer is cast to the enum without a range check, so any number the caller passes
        ' is stored as is.
        m_nPageOrientation = CType(cmdParser.GetIntegerFeatureValue("-pageorient", -1), EPageOrientation)

        '#IT33616
        m_bSingleJobPrinting = cmdParser.GetBooleanFeatureValue("-singlejob", m_bSingleJobPrinting)

        'IT#33616_5
        m_nPaperSizeID = cmdParser.GetIntegerFeatureValue("-papersize", m_nPaperSizeID)

        'IT#27220
        m_bOverPrint = cmdParser.GetBooleanFeatureValue("-overprint", m_bOverPrint)

        'IT#33910
        m_nStaplingMode = CType(cmdParser.GetIntegerFeatureValue("-stapling", m_nStaplingMode), Stapling)

        ' This switch and those around it pass the field's current value as the fallback, so the
        ' declared initializer is the result when the switch is absent.
        m_bValidateSignatures = cmdParser.GetBooleanFeatureValue("-validatesign", m_bValidateSignatures)

        'IT#33261
        m_sCertsFolderPath = cmdParser.GetFeatureValue("-certsdir", "")

        ' An absent -cutmarks switch leaves the initializer False in place.
        m_bPrintCutMarks = cmdParser.GetBooleanFeatureValue("-cutmarks", m_bPrintCutMarks)

        'IT#26426_04
        m_bCompactingFiles = cmdParser.GetBooleanFeatureValue("-compacting", m_bCompactingFiles)

    End Sub
End Class
