''' <summary>
''' The interface CDocInfo implements for its callers, with the request and reply types it
''' exchanges and the enumerations they use.
''' </summary>
Public Interface IDocInfo

    ''' <summary>
    ''' Bit flags: several steps can be asked for at once. The DI_ names are the ones the
    ''' callers use.
    ''' </summary>
    <Flags>
    Enum EGetInfoMode As Integer
        GetPages = 1
        GetColorPages = 2
        GetAttachmentsQuantity = 4
        DI_GET_PAGES = GetPages
        DI_GET_COLORBW_PAGES = GetColorPages
        DI_GET_ATTACHMENTS = GetAttachmentsQuantity
    End Enum

    Enum EFileType As Integer
        rtf
        doc
        docx
        xls
        xlsx
        pdf
        pdfa
        xps
        ppt
        pptx
        png
        jpeg
        tiff
    End Enum

    Enum EHelperID As Integer
        Word
        Excel
        OpenOffice
        PowerPoint
        GDIImage
        Rebex
        Visio
        Outlook
        Publisher
    End Enum

    ''' <summary>
    ''' TIFF compressions; LZW is the default.
    ''' </summary>
    Enum ECompression As Integer
        LZW
        G3
        G4
        None
        PackBits
    End Enum

    ''' <summary>
    ''' What every request carries: the file, its password, the log file and the time limit.
    ''' </summary>
    Class CDataExchange
        Public sFile As String = Nothing
        Public sPassword As String = ""
        Public sLogFilePath As String = Nothing
        Public nTimeoutInMilliseconds As Integer = Constants.nTimeoutDefault

        Protected Sub CopyFrom(ByVal other As CDataExchange)
            sFile = other.sFile
            sPassword = other.sPassword
            sLogFilePath = other.sLogFilePath
            nTimeoutInMilliseconds = other.nTimeoutInMilliseconds
        End Sub
    End Class

    ''' <summary>
    ''' A GetDocInfo request (nMode, range, worksheet) and its reply (the counters).
    ''' </summary>
    Class GetInfo_DataExchange
        Inherits CDataExchange

        Public nMode As EGetInfoMode = 0
        Public nPages As Integer = 0
        Public nColorPages As Integer = 0
        Public nGrayPages As Integer = 0
        Public nAttachmentsQty As Integer = 0
        ''' <summary>
        ''' "" and "all" mean every page.
        ''' </summary>
        Public sPagesRange As String = ""
        Public sExcelWorksheetName As String = Constants.exDafaultWorksheet
        Public bDrawAnnotations As Boolean = True

        ''' <summary>
        ''' Copies every field of other; Nothing gives the defaults.
        ''' </summary>
        Public Sub New(Optional ByVal other As GetInfo_DataExchange = Nothing)
            If IsNothing(other) Then Return
            CopyFrom(other)
            nMode = other.nMode
            nPages = other.nPages
            nColorPages = other.nColorPages
            nGrayPages = other.nGrayPages
            nAttachmentsQty = other.nAttachmentsQty
            sPagesRange = other.sPagesRange
            sExcelWorksheetName = other.sExcelWorksheetName
            bDrawAnnotations = other.bDrawAnnotations
        End Sub
    End Class

    ''' <summary>
    ''' A ConvertFile request: the helper that converts, the output type and folder.
    ''' </summary>
    Class Convert_DataExchange
        Inherits CDataExchange

        Public helperID As EHelperID = EHelperID.Word
        Public outFileType As EFileType = EFileType.pdf
        Public sOutFolder As String = Nothing
        Public bExtractAttachments As Boolean = False
        ''' <summary>
        ''' Text put in front of the document before it is saved (mail headers).
        ''' </summary>
        Public _sMessageHeader As String = Nothing
        Public nJPGQuality As Integer = 75
        Public nTIFFCompression As ECompression = ECompression.LZW

        ''' <summary>
        ''' Copies every field of other; Nothing gives the defaults.
        ''' </summary>
        Public Sub New(Optional ByVal other As Convert_DataExchange = Nothing)
            If IsNothing(other) Then Return
            CopyFrom(other)
            helperID = other.helperID
            outFileType = other.outFileType
            sOutFolder = other.sOutFolder
            bExtractAttachments = other.bExtractAttachments
            _sMessageHeader = other._sMessageHeader
            nJPGQuality = other.nJPGQuality
            nTIFFCompression = other.nTIFFCompression
        End Sub
    End Class

    Sub InitDocInfo()
    Function GetDocInfo(ByRef dataExchange As GetInfo_DataExchange) As ERetCode
    Function ConvertFile(ByRef dataExchange As Convert_DataExchange) As ERetCode
    Sub ReleaseDocInfo()

End Interface
