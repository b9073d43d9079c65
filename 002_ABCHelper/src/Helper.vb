''' <summary>
''' Numeric settings shared by the helper's command set and printing code. Several enums use -1 for
''' "leave the printer's own setting", a value that the Select blocks in DoWork do not match.
''' </summary>
Public Enum DuplexMode
    PrinterDefault = -1
    Simplex = 1
    Vertical = 2
    Horizontal = 3
End Enum

Public Enum ScaleMode
    Shrink = 0
    Fit = 1
    AsIs = 2
    Fill = 3
End Enum

Public Enum EWMMethod
    Overdraw = 0
    Alphablend = 1
End Enum

Public Enum SizeMeasure
    Pixels = 0
    Percents = 1
End Enum

Public Enum Position
    left = 0
    top = 1
    right = 2
    bottom = 3
    center = 4
End Enum

Public Enum FileFormat
    Pdf = 0
    PdfA1b = 1
    PdfA1a = 2
    XPS = 3
    TIFF = 4
    EMF = 5 'Enhanced Metafile (*.EMF)
    JPEG = 6
    PNG = 7
    DOC = 8
    XLS = 9
    UNKNOWN = -1
End Enum

''' <summary>
''' Both values are negative, and SetPageSource treats every other value of the tray field as a
''' user-default tray.
''' </summary>
Public Enum ESpecPaperSourceId
    spsDefaultPaperSource = -1 ' attention: negative value!
    spsChoosePaperSourceByDocPageSize = -2
End Enum

Public Enum HelperAction
    UNKNOWN = -1
    PRINT = 0
    GETINFO = 1
    CONVERT = 2
End Enum

Public Enum PagePreprocessingMode
    GDI
    XPS
    GDISTREAM
End Enum

Public Enum Multipage
    asis
    split
    append
End Enum

Public Enum iRetcode
    irc_Ok = 0
    irc_Uncknown = 1
    irc_IncorrectPassword = 1230009207
    irc_NoPagesInRange = 1313884498
    irc_StampFileLoadingFailed = 1397115974
End Enum

''' <summary>
''' DoWork casts these numbers straight to System.Printing.Stapling, so each value must stay equal
''' to its counterpart there.
''' </summary>
Public Enum Stapling
    Unknown = 0
    SaddleStitch = 1
    StapleBottomLeft = 2
    StapleBottomRight = 3
    StapleDualLeft = 4
    StapleDualRight = 5
    StapleDualTop = 6
    StapleDualBottom = 7
    StapleTopLeft = 8
    StapleTopRight = 9
    None = 10
    PrinterDefault = -1
End Enum

''' <summary>
''' PrinterDefault matches no Case in DoWork, so the ticket orientation stays unchanged.
''' </summary>
Public Enum EPageOrientation
    Portright = 0
    Landscape = 1
    PrinterDefault = -1
End Enum

Public Enum AutorotationMode
    AutoPortright = -1
    AutoLandscape = -2
End Enum
