''' <summary>
''' Answers page, color-page and attachment counts for a file, and converts files, by routing each
''' request to a format-specific helper chosen by the lowercased file extension or, for conversion,
''' by a helper id. The constructor builds every helper once around a shared working folder and one
''' shared ABC helper, which several other helpers also receive. Dispose removes that folder and
''' releases most helpers. GetDocInfo runs the total-page, color-page and attachment steps in that
''' order according to bits in nMode. Each step writes its results into the same dataExchange
''' structure, passed by reference.
''' </summary>
Public Class CDIHelper
    Implements IDisposable

    ''' <summary>
    ''' Working folder obtained in the constructor and passed to most helpers; Dispose deletes it,
    ''' so it must outlive every helper call.
    ''' </summary>
    Private m_sHelperFolder As String = Nothing
    ''' <summary>
    ''' Shared with the Outlook, Excel, OpenOffice, Project and SolidEdge helpers; the counting
    ''' methods treat a Nothing value here as the sign that this object is not set up or has already
    ''' been disposed.
    ''' </summary>
    Private m_ABCHelper As CABCHelper = Nothing
    Private m_WordHelper As CWordHelper = Nothing
    Private m_OutlookHelper As COutlookHelper = Nothing
    Private m_PowerPointHelper As CPowerPointHelper = Nothing
    Private m_ExcelHelper As CExcelHelper = Nothing
    Private m_PublisherHelper As CPublisherHelper = Nothing
    Private m_VisioHelper As CVisioHelper = Nothing
    Private m_OpenOfficeHelper As COpenOfficeHelper = Nothing
    Private m_ProjectHelper As CProjectHelper = Nothing
    Private m_SolidEdgeHelper As CSolidEdgeHelper = Nothing
    Private m_SolidWorksHelper As CSolidWorksHelper = Nothing
    Private m_GDIImageHelper As CGDIImageHelper = Nothing
    Private m_RebexHelper As CRebexHelper = Nothing

    ''' <summary>
    ''' Maps an output file type to its extension including the leading dot, e.g. tiff gives ".tif"
    ''' and jpeg gives ".jpg"; callers must handle Nothing for any type not listed.
    ''' </summary>
    Public Shared Function FileType2Ext(ByVal ft As IDocInfo.EFileType) As String
        Select Case ft
            Case IDocInfo.EFileType.rtf : Return ".rtf"
            Case IDocInfo.EFileType.doc : Return ".doc"
            Case IDocInfo.EFileType.docx : Return ".docx"
            Case IDocInfo.EFileType.xls : Return ".xls"
            Case IDocInfo.EFileType.xlsx : Return ".xlsx"
            ' PDF/A output shares the plain ".pdf" extension, so the extension alone cannot tell
            ' the two apart.
            Case IDocInfo.EFileType.pdf, IDocInfo.EFileType.pdfa : Return ".pdf"
            Case IDocInfo.EFileType.xps : Return ".xps"
            Case IDocInfo.EFileType.ppt : Return ".ppt"
            Case IDocInfo.EFileType.pptx : Return ".pptx"
            Case IDocInfo.EFileType.png : Return ".png"
            Case IDocInfo.EFileType.jpeg : Return ".jpg"
            Case IDocInfo.EFileType.tiff : Return ".tif"
        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' Deletes the working folder before releasing helpers. Every step sits inside one Try whose
    ''' Catch is empty, so the first exception silently ends the sequence.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            CFileTools2.RemoveFolder(m_sHelperFolder)

            ' The ABC helper is only dropped, not disposed, since it is shared with the other
            ' helpers.
            m_ABCHelper = Nothing

            m_WordHelper.Dispose()
            m_WordHelper = Nothing

            m_OutlookHelper.Dispose()
            m_OutlookHelper = Nothing

            m_PowerPointHelper.Dispose()
            m_PowerPointHelper = Nothing

            m_ExcelHelper.Dispose()
            m_ExcelHelper = Nothing

            m_PublisherHelper.Dispose()
            m_PublisherHelper = Nothing

            m_VisioHelper.Dispose()
            m_VisioHelper = Nothing

            m_OpenOfficeHelper.Dispose()
            m_OpenOfficeHelper = Nothing

            m_ProjectHelper.Dispose()
            m_ProjectHelper = Nothing

            m_SolidEdgeHelper.Dispose()
            m_SolidEdgeHelper = Nothing

            m_SolidWorksHelper.Dispose()
            m_SolidWorksHelper = Nothing

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Order matters: the folder must exist before any helper that takes it, and the ABC and Word
    ''' helpers must be built before the Outlook, Excel, OpenOffice, Project, SolidEdge and Rebex
    ''' helpers that receive them.
    ''' </summary>
    Public Sub New()
        m_sHelperFolder = CFileTools2.GetProcessableFolder("docinfo")
        m_ABCHelper = New CABCHelper(m_sHelperFolder)
        m_WordHelper = New CWordHelper
        m_OutlookHelper = New COutlookHelper(m_sHelperFolder, m_WordHelper, m_ABCHelper)
        m_PowerPointHelper = New CPowerPointHelper
        m_ExcelHelper = New CExcelHelper(m_sHelperFolder, m_ABCHelper)
        m_PublisherHelper = New CPublisherHelper
        m_VisioHelper = New CVisioHelper
        m_OpenOfficeHelper = New COpenOfficeHelper(m_sHelperFolder, m_ABCHelper)
        m_ProjectHelper = New CProjectHelper(m_sHelperFolder, m_ABCHelper)
        m_SolidEdgeHelper = New CSolidEdgeHelper(m_sHelperFolder, m_ABCHelper)
        m_SolidWorksHelper = New CSolidWorksHelper
        m_GDIImageHelper = New CGDIImageHelper
        m_RebexHelper = New CRebexHelper(m_sHelperFolder, m_WordHelper)
    End Sub

    ''' <summary>
    ''' Fills nPages by routing on the extension; the three counters are zeroed first so a failed or
    ''' unsupported file leaves no stale counts from a previous call.
    ''' </summary>
    Private Function ForecastTotalPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) _
    As ERetCode
    Dim rc As ERetCode
    Dim sExt As String

        dataExchange.nColorPages = 0
        dataExchange.nGrayPages = 0
        dataExchange.nPages = 0

        If IsNothing(m_ABCHelper) Then
            Return ERetCode.rc_NotInitialized
        End If

        ' Missing files are logged to the caller's log path and reported as rc_FileNotFound before
        ' any helper is touched.
        If Not CFileTools2.IsFileExists(dataExchange.sFile) Then
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "ForecastTotalPagesQuantity() error: file '" & dataExchange.sFile & "' not found.")
            Return ERetCode.rc_FileNotFound
        End If

        Try
            ' Lowercasing makes the match case-insensitive, so "Scan.JPG" takes the ".jpg" branch.
            sExt = CFileTools2.GetFileExt(dataExchange.sFile).ToLower()
            Select Case sExt
                ' Single-frame formats: a page count of 1 is combined with the requested page
                ' range by the common helper, so no file content is read.
                Case ".emf", ".wmf", ".png", ".bmp", ".jpg", ".jpeg", ".jpe", ".tga", ".pcx", ".psd", ".eps", _
                     ".dib", ".jbg", ".jbig", ".svg", ".svgz"
                    dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(1, dataExchange.sPagesRange)
                    Return ERetCode.rc_Ok

                ' These formats can hold several frames, so the image helper reads them to count.
                Case ".tif", ".tiff", ".gif"
                    Return m_GDIImageHelper.CalculateTotalPagesQuantity(dataExchange)

                Case ".swf", ".ps", ".pdb"
                    Return CABCImageHelper.CalculateTotalPagesQuantity(dataExchange)

                ' When Word cannot be started as a COM server the same request is retried with the
                ' OpenOffice helper; any other Word result, success or failure, is returned
                ' unchanged. The PowerPoint and Excel branches below follow the same fallback.
                Case ".doc", ".dot", ".docx", ".dotx", ".docm", ".dotm", ".rtf", ".txt", ".wpd", ".mht", ".mhtml", _
                     ".xml", ".odt", ".htm", ".html"
                    rc = m_WordHelper.CalculateTotalPagesQuantity(dataExchange)
                    If ERetCode.rc_COMServerCreationFailed = rc Then
                        Return m_OpenOfficeHelper.CalculateTotalPagesQuantity(dataExchange)
                    End If
                    Return rc

                Case ".msg", ".eml"
                    Return m_OutlookHelper.CalculateTotalPagesQuantity(dataExchange)

                Case ".ppt", ".pptx", ".pptm", ".pot", ".potm", ".potx", ".pps", ".ppsx", ".ppsm"
                    rc = m_PowerPointHelper.CalculateTotalPagesQuantity(dataExchange)
                    If ERetCode.rc_COMServerCreationFailed = rc Then
                        Return m_OpenOfficeHelper.CalculateTotalPagesQuantity(dataExchange)
                    End If
                    Return rc

                Case ".xls", ".xlsx", ".xlsm", ".xlt", ".xltm", ".xltx", ".xlsb", ".csv", ".ods"
                    rc = m_ExcelHelper.CalculateTotalPagesQuantity(dataExchange)
                    If ERetCode.rc_COMServerCreationFailed = rc Then
                        Return m_OpenOfficeHelper.CalculateTotalPagesQuantity(dataExchange)
                    End If
                    Return rc

                Case ".pub"
                    Return m_PublisherHelper.CalculateTotalPagesQuantity(dataExchange)

                Case ".vsd", ".vst", ".vtx", ".vss", ".vssx", ".vsdx", ".vstx"
                    Return m_VisioHelper.CalculateTotalPagesQuantity(dataExchange)

                Case ".odg", ".odf"
                    Return m_OpenOfficeHelper.CalculateTotalPagesQuantity(dataExchange)

                Case ".mpp"
                    Return m_ProjectHelper.CalculateTotalPagesQuantity(dataExchange)

                Case ".xps"
                    Return CXPSHelper.CalculateTotalPagesQuantity(dataExchange)

                Case ".dft"
                    Return m_SolidEdgeHelper.CalculateTotalPagesQuantity(dataExchange)

                ' PDF and plain-text source files such as scripts and code are all counted by the
                ' ABC helper.
                Case ".pdf", ".zpl", ".php", ".vbs", ".vb", ".cmd", ".bat", ".cpp", ".h", ".java", ".oxps"
                    Return m_ABCHelper.CalculateTotalPagesQuantity(dataExchange)

                Case ".slddrw", ".sldprt", ".sldasm", ".igs", ".dxf", ".dwg"
                    Return m_SolidWorksHelper.CalculateTotalPagesQuantity(dataExchange)

                ' Extensions not listed, including an empty one, return rc_UnsupportedFileType
                ' without logging.
                Case Else
                    Return ERetCode.rc_UnsupportedFileType
            End Select

        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "ForecastTotalPagesQuantity() exception: " & ex.Message)
        End Try

        ' Reached only after an exception, because every branch above returns.
        Return ERetCode.rc_FileLoadingFailed
    End Function

    ''' <summary>
    ''' Fills nGrayPages and nColorPages through the helper for the extension, then sets nPages to
    ''' their sum on success. It zeroes nPages first, so when GetDocInfo runs it after
    ''' ForecastTotalPagesQuantity the earlier total is replaced by this sum.
    ''' </summary>
    Private Function ForecastColorPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) _
    As ERetCode
    Dim rc As ERetCode
    Dim sExt As String

        dataExchange.nColorPages = 0
        dataExchange.nGrayPages = 0
        dataExchange.nPages = 0

        If IsNothing(m_ABCHelper) Then
            Return ERetCode.rc_NotInitialized
        End If

        If Not CFileTools2.IsFileExists(dataExchange.sFile) Then
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "ForecastColorPagesQuantity() error: file '" & dataExchange.sFile & "' not found.")
            Return ERetCode.rc_FileNotFound
        End If

        ' Stays the result for any extension that matches no branch, such as ".vsd" or ".mpp",
        ' which the total-page step does accept.
        rc = ERetCode.rc_UnsupportedFileType

        Try
            sExt = CFileTools2.GetFileExt(dataExchange.sFile).ToLower()
            Select Case sExt
                ' Single-frame images like ".png", counted without reading in the page step, go to
                ' the GDI image helper here together with the multi-frame ones.
                Case ".emf", ".wmf", ".png", ".bmp", ".jpg", ".jpeg", ".jpe", ".tif", ".tiff", ".gif"
                    rc = m_GDIImageHelper.CalculateColorPagesQuantity(dataExchange)

                Case ".msg", ".eml"
                    rc = m_OutlookHelper.CalculateColorPagesQuantity(dataExchange)

                ' Office, OpenDocument, print and some image formats are all analysed for color by
                ' the ABC helper, with no COM-server fallback.
                Case ".pdf", ".xps", ".oxps", ".zpl", ".psd", ".eps", ".swf", ".ps", ".pdb", _
                     ".doc", ".dot", ".docx", ".dotx", ".docm", ".dotm", ".rtf", ".odt", ".txt", ".htm", ".html", _
                     ".ppt", ".pptx", ".pptm", ".pot", ".potm", ".potx", ".pps", ".ppsx", ".ppsm", ".odp", _
                     ".xls", ".xlsx", ".xlsm", ".xlt", ".xltm", ".xltx", ".xlsb", ".ods"
                    rc = m_ABCHelper.CalculateColorPagesQuantity(dataExchange)

            End Select

        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "ForecastColorPagesQuantity() exception: " & ex.Message)
            Return ERetCode.rc_FileLoadingFailed
        End Try

        ' Example: 3 gray and 2 color pages give nPages = 5; on failure nPages stays 0.
        If ERetCode.rc_Ok = rc Then
            dataExchange.nPages = dataExchange.nGrayPages + dataExchange.nColorPages
        End If

        Return rc

    End Function

    ''' <summary>
    ''' Counts attachments only for PDF (ABC helper) and for mail messages (Rebex helper); every
    ''' other extension returns rc_UnsupportedFileType.
    ''' </summary>
    Public Function GetAttachmentsQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) _
    As ERetCode
    Dim sExt As String

        If IsNothing(m_ABCHelper) Then
            Return ERetCode.rc_NotInitialized
        End If

        If IsNothing(dataExchange.sFile) Then
            Return ERetCode.rc_BadFilename
        End If

        ' This tests the length of the path string, not of the file, so an empty path yields
        ' rc_FileHasZeroLength.
        If dataExchange.sFile.Length = 0 Then
            Return ERetCode.rc_FileHasZeroLength
        End If

        If Not CFileTools2.IsFileExists(dataExchange.sFile) Then
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "GetAttachmentsQuantity() error: file '" & dataExchange.sFile & "' not found.")
            Return ERetCode.rc_FileNotFound
        End If

        Try
            sExt = CFileTools2.GetFileExt(dataExchange.sFile).ToLower()
            Select Case sExt
                Case ".pdf"
                    Return m_ABCHelper.GetAttachmentsQuantity(dataExchange)

                Case ".msg", ".eml"
                    Return m_RebexHelper.GetAttachmentsQuantity(dataExchange)
            End Select

        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "GetAttachmentsQuantity() exception: " & ex.Message)
        End Try

        ' Reached for unmatched extensions and, after logging, for exceptions, so both look the
        ' same to the caller.
        Return ERetCode.rc_UnsupportedFileType
    End Function

    ''' <summary>
    ''' Runs each step selected by the nMode bits in the order pages, color pages, attachments,
    ''' stopping at the first failing page or color step.
    ''' </summary>
    Public Function GetDocInfo(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) _
    As ERetCode
    Dim rc As ERetCode

        If IsNothing(dataExchange.sFile) Then
            Return ERetCode.rc_BadFilename
        End If

        If dataExchange.sFile.Length = 0 Then
            Return ERetCode.rc_FileHasZeroLength
        End If

        ' Returned unchanged when nMode selects none of the three steps.
        rc = ERetCode.rc_UndefinedError

        If 0 <> (dataExchange.nMode And IDocInfo.EGetInfoMode.GetPages) Then
            rc = ForecastTotalPagesQuantity(dataExchange)
            If ERetCode.rc_Ok <> rc Then
                Return rc
            End If
        End If

        ' A file whose extension the color step does not handle fails here with
        ' rc_UnsupportedFileType even after the page count succeeded.
        If 0 <> (dataExchange.nMode And IDocInfo.EGetInfoMode.GetColorPages) Then
            rc = ForecastColorPagesQuantity(dataExchange)
            If ERetCode.rc_Ok <> rc Then
                Return rc
            End If
        End If

        ' The attachment result becomes the final return code; page counts already written stay in
        ' dataExchange even if it fails.
        If 0 <> (dataExchange.nMode And IDocInfo.EGetInfoMode.GetAttachmentsQuantity) Then
            rc = GetAttachmentsQuantity(dataExchange)
        End If

        Return rc
    End Function

    ''' <summary>
    ''' Chooses the helper from helperID rather than from the file extension; no file-existence
    ''' check is made here.
    ''' </summary>
    Public Function ConvertFile(ByRef dataExchange As IDocInfo.Convert_DataExchange) As ERetCode

        If IsNothing(dataExchange.sFile) Then
            Return ERetCode.rc_BadFilename
        End If

        If dataExchange.sFile.Length = 0 Then
            Return ERetCode.rc_FileHasZeroLength
        End If

        Select Case dataExchange.helperID
            Case IDocInfo.EHelperID.Word
                Return m_WordHelper.ConvertFile(dataExchange)

            Case IDocInfo.EHelperID.Excel
                Return m_ExcelHelper.ConvertFile(dataExchange)

            Case IDocInfo.EHelperID.OpenOffice
                Return m_OpenOfficeHelper.ConvertFile(dataExchange)

            Case IDocInfo.EHelperID.PowerPoint
                Return m_PowerPointHelper.ConvertFile(dataExchange)

            Case IDocInfo.EHelperID.GDIImage
                Return m_GDIImageHelper.ConvertFile(dataExchange)

            Case IDocInfo.EHelperID.Rebex
                Return m_RebexHelper.ConvertFile(dataExchange)

            ' Visio, Outlook and Publisher ids are matched but do nothing, so they fall through to
            ' rc_UnsupportedFeature like unknown ids.
            Case IDocInfo.EHelperID.Visio

            Case IDocInfo.EHelperID.Outlook

            Case IDocInfo.EHelperID.Publisher

        End Select

        Return ERetCode.rc_UnsupportedFeature
    End Function

End Class
