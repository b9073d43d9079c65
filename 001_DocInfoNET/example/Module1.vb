Imports DocInfoNET

''' <summary>
''' Does the caller's part of DocInfoNET from the command line:
'''   DocInfoExample pages|colorpages|attachments &lt;file&gt; [range] [worksheet]
'''   DocInfoExample convert &lt;word|excel|openoffice|powerpoint|gdiimage|rebex&gt; &lt;file&gt; &lt;outtype&gt; &lt;outfolder&gt; [extract]
''' Paths are made absolute first (the helpers pass them on as URIs). The exit code is the return
''' code's number.
''' </summary>
Module Module1

    ''' <summary>
    ''' With fewer than two arguments it prints usage and returns 1 before any CDocInfo is made;
    ''' otherwise the exit code is CInt of the return code.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: DocInfoExample pages|colorpages|attachments <file> [range] [worksheet]")
            Console.WriteLine("       DocInfoExample convert <word|excel|openoffice|powerpoint|gdiimage|rebex> <file> <outtype> <outfolder> [extract]")
            Return 1
        End If

        Dim docInfo As IDocInfo = New CDocInfo
        docInfo.InitDocInfo()
        Dim sLogFilePath As String = IO.Path.Combine(IO.Path.GetTempPath(), "DocInfoExample.log")
        Dim rc As Utils.Const.ERetcode

        ' Commands are matched case-insensitively through ToLower.
        Select Case args(0).ToLower()
            Case "pages", "colorpages", "attachments"
                Dim d As New IDocInfo.GetInfo_DataExchange(Nothing)
                Select Case args(0).ToLower()
                    Case "pages" : d.nMode = IDocInfo.EGetInfoMode.DI_GET_PAGES
                    Case "colorpages" : d.nMode = IDocInfo.EGetInfoMode.DI_GET_COLORBW_PAGES
                    Case "attachments" : d.nMode = IDocInfo.EGetInfoMode.DI_GET_ATTACHMENTS
                End Select
                ' GetFullPath resolves a relative name against the current directory.
                d.sFile = IO.Path.GetFullPath(args(1))
                d.sLogFilePath = sLogFilePath
                ' A missing range defaults to "all", and a missing worksheet to "*all*".
                d.sPagesRange = If(args.Length > 2, args(2), "all")
                d.sExcelWorksheetName = If(args.Length > 3, args(3), "*all*")
                rc = docInfo.GetDocInfo(d)
                Console.WriteLine("rc=" & rc.ToString() & " nPages=" & d.nPages & " nColorPages=" & d.nColorPages &
                                  " nGrayPages=" & d.nGrayPages & " nAttachmentsQty=" & d.nAttachmentsQty)

            Case "convert"
                Dim d As New IDocInfo.Convert_DataExchange(Nothing)
                ' Enum.Parse ignores case here, so "Word" and "word" both work; a name that is not
                ' in the enum makes it throw.
                d.helperID = CType([Enum].Parse(GetType(IDocInfo.EHelperID), args(1), True), IDocInfo.EHelperID)
                d.sFile = IO.Path.GetFullPath(args(2))
                d.outFileType = CType([Enum].Parse(GetType(IDocInfo.EFileType), args(3), True), IDocInfo.EFileType)
                d.sOutFolder = IO.Path.GetFullPath(args(4))
                ' Attachments are extracted only when a sixth argument equals "extract" in any
                ' case.
                d.bExtractAttachments = args.Length > 5 AndAlso args(5).ToLower() = "extract"
                d.sLogFilePath = sLogFilePath
                rc = docInfo.ConvertFile(d)
                Console.WriteLine("rc=" & rc.ToString())

            Case Else
                Console.WriteLine("unknown command '" & args(0) & "'")
                ' An unknown command exits with rc_UnsupportedFeature's number.
                rc = Utils.Const.ERetcode.rc_UnsupportedFeature
        End Select

        ' Reached after every branch of the Select, so each run that got past the argument check
        ' releases CDocInfo.
        docInfo.ReleaseDocInfo()
        Return CInt(rc)
    End Function

End Module
