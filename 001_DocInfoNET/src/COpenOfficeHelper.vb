''' <summary>
''' Drives a COM automation server, reached through the com.sun.star.ServiceManager ProgID, to count
''' a document's pages or export it to PDF. Both public calls go through ProcessFile. ProcessFile
''' starts the server on first use, opens the file hidden and read-only, runs a per-operation
''' callback on the loaded document, and closes the document in a Finally block. Page counting first
''' asks the view cursor for the last page. If that throws, the document is exported to a PDF in the
''' helper folder and the supplied CABCHelper counts that file instead. Dispose terminates the
''' desktop and releases both COM references.
''' </summary>
Public Class COpenOfficeHelper
    Implements IDisposable

#Region "Data members"

    Private m_ServiceManager As Object = Nothing
    Private m_Desktop As Object = Nothing
    Private m_sHelperFolder As String = Nothing
    Private m_ABCHelper As CABCHelper = Nothing

#End Region 'Data members

#Region "Helper functions"

#Region "IDisposable"

    ''' <summary>
    ''' Each release has its own Try, so a failure terminating the desktop still lets the service
    ''' manager be released. Once both fields are Nothing, IsComObject is False and later calls skip
    ''' the releases.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If (True = System.Runtime.InteropServices.Marshal.IsComObject(m_Desktop)) Then
                Call m_Desktop.terminate()
                Call System.Runtime.InteropServices.Marshal.FinalReleaseComObject(m_Desktop)
                m_Desktop = Nothing
            End If
        Catch ex As Exception
        End Try
        Try
            If (True = System.Runtime.InteropServices.Marshal.IsComObject(m_ServiceManager)) Then
                Call System.Runtime.InteropServices.Marshal.FinalReleaseComObject(m_ServiceManager)
            End If
            ' Collecting and waiting for finalizers lets any remaining COM wrappers be finalized
            ' now rather than at an unpredictable later point.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            m_ServiceManager = Nothing
        Catch ex As Exception

        End Try
    End Sub

#End Region 'IDisposable

    Private Function CreateCOMServer() As ERetCode

        Try
            ' ProcessFile only calls this while m_ServiceManager is Nothing. If createInstance
            ' fails after the manager was set, Dispose must clear it so the next call retries
            ' startup.
            m_ServiceManager = CreateObject("com.sun.star.ServiceManager")
            m_Desktop = m_ServiceManager.createInstance("com.sun.star.frame.Desktop")
        Catch ex As Exception
            Dispose()
            GoTo LError
        End Try
        Return ERetCode.rc_Ok

LError:
        Return ERetCode.rc_COMServerCreationFailed
    End Function

    ''' <summary>
    ''' Name/value arguments for the load and store calls must be server-side PropertyValue structs,
    ''' so they are built through the service manager's Bridge_GetStruct rather than as .NET
    ''' objects.
    ''' </summary>
    Private Function MakePropertyValue(ByVal cName As Object, ByVal uValue As Object, ByRef serviceManager As Object) As Object
        Dim oPropertyValue As Object = serviceManager.Bridge_GetStruct("com.sun.star.beans.PropertyValue")

        oPropertyValue.Name = cName
        oPropertyValue.Value = uValue
        Return oPropertyValue
    End Function

    Private Function OpenFile(ByVal sFile As String, ByRef ooDoc As Object) As ERetCode
        ooDoc = Nothing
        Try
            Dim ValueArray(1) As Object
            ValueArray(0) = MakePropertyValue("ReadOnly", True, m_ServiceManager)
            ValueArray(1) = MakePropertyValue("Hidden", True, m_ServiceManager)

            Dim uri As Uri = New Uri(sFile)
            ooDoc = m_Desktop.loadComponentFromURL(uri.AbsoluteUri, "_blank", 0, ValueArray)
        Catch ex As Exception
            GoTo LError
        End Try
        ' The returned object is validated as well, so a load that yields no valid document
        ' without throwing is also a failure.
        If False = CCOMHelper.ValidateObject(ooDoc) Then
            GoTo LError
        End If

        Return ERetCode.rc_Ok

LError:
        Return ERetCode.rc_FileLoadingFailed
    End Function

    Private Sub CloseDoc(ByRef ooDoc As Object)
        If True = CCOMHelper.ValidateObject(ooDoc) Then
            Try
                Call ooDoc.Close(True)
                Call System.Runtime.InteropServices.Marshal.FinalReleaseComObject(ooDoc)
                GC.Collect()
                GC.WaitForPendingFinalizers()
                ooDoc = Nothing
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Function GetPDFExporterName(ByVal sFile As String) As String
        Dim sExporter As String = "writer_pdf_Export"
        ' The extension is lowered before matching, so .XLSX selects calc_pdf_Export. Any
        ' extension not listed, such as .docx, keeps writer_pdf_Export.
        Dim sExt As String = CFileTools2.GetFileExt(sFile).ToLower()
        Select Case sExt
            Case ".ods", ".ots", ".xls", ".xlsx"
                sExporter = "calc_pdf_Export"
            Case ".odg", ".png", ".tif", ".tiff", ".jpg", ".wmf", ".emf", ".pcx", ".tga", ".bmp", ".gif", ".svg"
                sExporter = "draw_pdf_Export"
            Case ".odp", ".ppt", ".pptx", ".pps"
                sExporter = "impress_pdf_Export"
            Case ".odf"
                sExporter = "math_pdf_Export"

        End Select

        Return sExporter
    End Function

    Private Function ExportToPDF(ByVal ooDoc As Object, ByVal sPDFFile As String, ByVal sPDFExporter As String) As ERetCode
        ' The Uri is built outside the Try, so a malformed output path throws to the caller
        ' instead of returning rc_FileConvertingFailed.
        Dim pdfUri As Uri = New Uri(sPDFFile)
        Try
            Dim ValueArray(1) As Object
            ValueArray(0) = MakePropertyValue("FilterName", sPDFExporter, m_ServiceManager)
            ValueArray(1) = MakePropertyValue("Overwrite", True, m_ServiceManager)
            ooDoc.storeToURL(pdfUri.AbsoluteUri, ValueArray)
            Return ERetCode.rc_Ok
        Catch ex As Exception
        End Try
        Return ERetCode.rc_FileConvertingFailed
    End Function

    Private Function CalculateTotalPagesQuantity(ByVal ooDoc As Object, ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode

        Dim retCode As ERetCode = ERetCode.rc_UndefinedError
        Try
            ' After jumpToLastPage, getPage gives the last page number, e.g. 12, which CCommon
            ' combines with sPagesRange. A document without such a cursor throws and falls through
            ' to the PDF route below.
            Dim oViewCursor As Object = ooDoc.currentController.getViewCursor()
            Call oViewCursor.jumpToLastPage
            Dim sPageNumber As String = oViewCursor.getPage()
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(CInt(sPageNumber), dataExchange.sPagesRange)
            Return ERetCode.rc_Ok
        Catch ex As Exception
        End Try
        ' Ошибка, возможно из за того что не смогли загрузить данные
        ' попробуем пересохранить в пдф и загрузить его стандартными методами
        Dim sPDFFile As String = CFileTools2.CreateUnicueFileName( _
            CFileTools2.CombinePath(m_sHelperFolder, CFileTools2.GetFileName(dataExchange.sFile) & ".pdf"), False)
        retCode = ExportToPDF(ooDoc, sPDFFile, GetPDFExporterName(dataExchange.sFile))
        If retCode <> ERetCode.rc_Ok Then
            GoTo LError_2
        End If
        ' A separate exchange object carries the PDF path, so the caller's sFile stays unchanged
        ' and only nPages is copied back.
        Dim abcExchange As New IDocInfo.GetInfo_DataExchange(dataExchange)
        abcExchange.sFile = sPDFFile
        retCode = m_ABCHelper.CalculateTotalPagesQuantity(abcExchange)
        If retCode <> ERetCode.rc_Ok Then
            GoTo LError_2
        End If
        dataExchange.nPages = abcExchange.nPages

        Return ERetCode.rc_Ok

LError_2:
        Return retCode
    End Function

    Private Function ConvertFile(ByVal ooDoc As Object, ByRef dataExchange As IDocInfo.Convert_DataExchange) As ERetCode

        Dim retCode As ERetCode = ERetCode.rc_UndefinedError
        ' FileType2Ext returns Nothing for a type with no extension mapping, which is reported
        ' before any output name is created.
        Dim sExt As String = CDIHelper.FileType2Ext(dataExchange.outFileType)
        If True = IsNothing(sExt) Then
            retCode = ERetCode.rc_UnsupportedFileType
            GoTo LError_2
        End If
        ' Запуск конвертирования
        Dim sOutFile As String = CFileTools2.CreateUnicueFileName( _
            CFileTools2.CombinePath(dataExchange.sOutFolder, CFileTools2.GetFileName(dataExchange.sFile) & sExt), False)
        Try
            ' Only pdf is handled here; any other mapped type leaves retCode at rc_UndefinedError.
            Select Case dataExchange.outFileType
                Case IDocInfo.EFileType.pdf
                    retCode = ExportToPDF(ooDoc, sOutFile, GetPDFExporterName(dataExchange.sFile))
            End Select
        Catch ex As Exception
            retCode = ERetCode.rc_FileConvertingFailed
        End Try

LError_2:
        Return retCode
    End Function

    ''' <summary>
    ''' fpf receives the opened document and the same exchange object, and its return code becomes
    ''' the result. The document is closed whether fpf returns or throws, but an exception still
    ''' propagates.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As IDocInfo.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        Dim retCode As ERetCode = ERetCode.rc_UndefinedError
        If True = IsNothing(m_ServiceManager) Then
            retCode = CreateCOMServer()
            If retCode <> ERetCode.rc_Ok Then
                GoTo LExit
            End If
        End If

        Dim ooDoc As Object = Nothing
        retCode = OpenFile(dataExchange.sFile, ooDoc)
        If retCode <> ERetCode.rc_Ok Then
            GoTo LExit
        End If
        Try
            retCode = fpf.Invoke(ooDoc, dataExchange)
        Finally
            Try
                CloseDoc(ooDoc)
            Catch ex As Exception
            End Try
        End Try
LExit:
        Return retCode
    End Function

#End Region 'Helper functions

#Region "Public interface"

    ''' <summary>
    ''' The helper folder receives the intermediate PDFs made during page counting, and abcHelper is
    ''' used only for that fallback.
    ''' </summary>
    Public Sub New(ByVal sHelperFolder As String, ByVal abcHelper As CABCHelper)
        m_sHelperFolder = sHelperFolder
        m_ABCHelper = abcHelper
    End Sub

    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

    Public Function ConvertFile(ByRef dataExchange As IDocInfo.Convert_DataExchange) As ERetCode
        Return ProcessFile(dataExchange, AddressOf ConvertFile)
    End Function

#End Region 'Public interface

End Class
