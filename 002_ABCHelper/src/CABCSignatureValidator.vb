''' <summary>
''' Validates the digital signatures of a loaded PDF and stamps each checked signature field with a
''' passed or failed image taken from the assembly's embedded resources. ValidateSignatures drives
''' the work: it collects certificates into one collection through both LoadCertificates overloads,
''' then goes through the form's signature fields. It skips any field IsSupportedSignType rejects
''' and hands the rest to UpdateSignature with a status. Certificate loading swallows its own
''' errors, while validation errors are written to the log through the passed CABCHelperData.
''' </summary>
Public Class CABCSignatureValidator
    ''' <summary>
    ''' The status picks the resource image and whether the red problem text is drawn.
    ''' </summary>
    Public Enum ESignStatus
        passed
        failed
    End Enum
    ''' <summary>
    ''' The collection is ByRef so the one created on the first call comes back to the caller and
    ''' later calls append to it. Any failure opening or reading the store is ignored, so an
    ''' inaccessible store just adds no certificates.
    ''' </summary>
    Public Sub LoadCertificates(ByRef certsCollection As System.Security.Cryptography.X509Certificates.X509Certificate2Collection, ByVal storeN As System.Security.Cryptography.X509Certificates.StoreName, ByVal location As System.Security.Cryptography.X509Certificates.StoreLocation)
        If IsNothing(certsCollection) Then
            certsCollection = New System.Security.Cryptography.X509Certificates.X509Certificate2Collection()
        End If
        Try
            Dim store As New System.Security.Cryptography.X509Certificates.X509Store(storeN, location)
            store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)

            ' OfType skips entries that are not X509Certificate2, and the null check drops empty
            ' entries.
            For Each certificate As System.Security.Cryptography.X509Certificates.X509Certificate2 In store.Certificates.OfType(Of System.Security.Cryptography.X509Certificates.X509Certificate2)()
                If Not IsNothing(certificate) Then certsCollection.Add(certificate)
            Next certificate
            store.Close()
        Catch exStoreCerts As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds every .cer file the folder listing finds. An empty path adds nothing; one unreadable
    ''' file ends the loop through the shared Try, though certificates added before it stay.
    ''' </summary>
    Public Sub LoadCertificates(ByRef certsCollection As System.Security.Cryptography.X509Certificates.X509Certificate2Collection, ByVal sCertsFolderPath As String)
        If IsNothing(certsCollection) Then
            certsCollection = New System.Security.Cryptography.X509Certificates.X509Certificate2Collection()
        End If
        Try
            If (sCertsFolderPath.Length > 0) Then
                Dim certFilesList As New List(Of String)()
                CFileTools2.AppendDirToList(certFilesList, sCertsFolderPath, "*.cer", True)
                For Each strCerrPath As String In certFilesList
                    Dim certificate As System.Security.Cryptography.X509Certificates.X509Certificate2 = New System.Security.Cryptography.X509Certificates.X509Certificate2(strCerrPath)
                    certsCollection.Add(certificate)
                Next strCerrPath
            End If
        Catch excertFile As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Builds a problem text from the signature's flags, joined with ", " and with only the first
    ''' capitalised and "!" appended. For example, untrusted plus modified gives "Signer isn't
    ''' trusted, this PDF is modified after signing!". After refreshing the field's appearance it
    ''' draws the status image fitted into the field; for a failed status it also writes the text in
    ''' red italic 12 pt below it.
    ''' </summary>
    Public Sub UpdateSignature(ByVal abcDoc As WebSupergoo.ABCpdf10.Doc, ByVal theSign As WebSupergoo.ABCpdf10.Objects.Signature, ByVal nSignStatus As ESignStatus)
        ' Approach to extracting bytes from resource images from
        ' http://stackoverflow.com/questions/2307917/grabbing-byte-array-from-embedded-resources-silverlight
        Dim sResourceName As String = Nothing
        Select Case nSignStatus
            Case ESignStatus.passed
                sResourceName = "passed"
            Case ESignStatus.failed
                sResourceName = "failed"
        End Select
        Dim sCertProblem As String = ""
        If Not theSign.IsSecure Then sCertProblem &= "Not secure"
        If Not theSign.IsTimeValid Then
            If sCertProblem.Length > 0 Then
                sCertProblem &= ", invalid signature's certificate time"
            Else
                sCertProblem &= "Invalid signature's certificate time"
            End If
        End If
        If Not theSign.IsTrusted Then
            If sCertProblem.Length > 0 Then
                sCertProblem &= ", signer isn't trusted"
            Else
                sCertProblem &= "Signer isn't trusted"
            End If
        End If
        If theSign.IsModified Then
            If sCertProblem.Length > 0 Then
                sCertProblem &= ", this PDF is modified after signing"
            Else
                sCertProblem &= "This PDF is modified after signing"
            End If
        End If
        If sCertProblem.Length > 0 Then sCertProblem &= "!"
        theSign.UpdateAppearance()
        Using img As New WebSupergoo.ABCpdf10.XImage()
            ' The resource name comes from the status; the bitmap is saved as PNG bytes because
            ' XImage.SetData takes raw image data.
            Using im As System.Drawing.Bitmap = CType(New System.Resources.ResourceManager("ABCHelper.resources", System.Reflection.Assembly.GetExecutingAssembly()).GetObject(sResourceName), System.Drawing.Bitmap)
                Using ms As New System.IO.MemoryStream()
                    ' Convert Image to byte[]
                    im.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                    ' Save leaves the stream at its end, so it must be rewound before reading the
                    ' bytes back.
                    ms.Position = 0
                    Dim imageBytes As Byte() = New Byte(CInt(ms.Length) - 1) {}
                    ms.Read(imageBytes, 0, CInt(ms.Length))
                    ' Get XImage object
                    img.SetData(imageBytes)
                End Using
            End Using
            ' Image size in points is pixels × 72 / resolution: 200×100 px at 96 dpi gives 150×75
            ' points, which FitIn then fits into the signature rectangle.
            Dim SigImageRect As WebSupergoo.ABCpdf10.XRect = WebSupergoo.ABCpdf10.XRect.FromLbwh(0, 0, img.Width * 72 / img.HRes, img.Height * 72 / img.VRes)
            SigImageRect.FitIn(theSign.Rect)
            abcDoc.Rect.SetRect(SigImageRect)
            abcDoc.AddImageObject(img, True)
            If ESignStatus.failed = nSignStatus Then
                ' Color and italic are saved so the document's text state is left as it was after
                ' drawing the warning.
                Dim strPrevColor As String = abcDoc.Color.String
                Dim bItalic As Boolean = abcDoc.TextStyle.Italic
                abcDoc.Rect.SetRect(theSign.Rect)
                abcDoc.FontSize = 12
                abcDoc.TextStyle.Italic = True
                ' The top edge is lowered by the field height plus the font size: a field with Top
                ' 150 and height 50 gets Top 88.
                abcDoc.Rect.Top -= abcDoc.Rect.Height + abcDoc.FontSize
                abcDoc.Color.String = "255 0 0"
                abcDoc.AddText(sCertProblem)
                abcDoc.Color.String = strPrevColor
                abcDoc.TextStyle.Italic = bItalic
            End If
            ' The drawing rectangle is reset to the full media box so the field rectangle does not
            ' remain set on the Doc.
            abcDoc.Rect.SetRect(abcDoc.MediaBox)
        End Using
    End Sub


    ''' <summary>
    ''' Reads the SubFilter name from the signature's value dictionary. Only ETSI.CAdES.detached is
    ''' rejected, and rejected signatures get neither validation nor a stamp.
    ''' </summary>
    Public Function IsSupportedSignType(abcDoc As WebSupergoo.ABCpdf10.Doc, ByVal theSign As WebSupergoo.ABCpdf10.Objects.Signature) As Boolean
        'not supported
        'ETSI.CAdES.detached


        If abcDoc.GetInfo(theSign.ID, "/V*/SubFilter:Name") = "ETSI.CAdES.detached" Then
            Return False
        End If
        Return True
    End Function

    Public Sub ValidateSignatures(ByVal abcDoc As WebSupergoo.ABCpdf10.Doc, ByVal data As CABCHelperData)
        Try
            ' Starts as Nothing; the first LoadCertificates call creates the collection, and the
            ' later calls add to it.
            Dim certsCollection As System.Security.Cryptography.X509Certificates.X509Certificate2Collection = Nothing
            ' LocalMachine and CurrentUser stores are loaded for both TrustedPublisher and
            ' TrustedPeople, followed by the configured certificate folder.
            LoadCertificates(certsCollection, System.Security.Cryptography.X509Certificates.StoreName.TrustedPublisher, System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
            LoadCertificates(certsCollection, System.Security.Cryptography.X509Certificates.StoreName.TrustedPeople, System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
            LoadCertificates(certsCollection, System.Security.Cryptography.X509Certificates.StoreName.TrustedPublisher, System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
            LoadCertificates(certsCollection, System.Security.Cryptography.X509Certificates.StoreName.TrustedPeople, System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
            LoadCertificates(certsCollection, data.m_cmdSet.m_sCertsFolderPath)
            For Each fld As WebSupergoo.ABCpdf10.Objects.Field In abcDoc.Form.Fields
                If fld.FieldType = WebSupergoo.ABCpdf10.Objects.FieldType.Signature Then
                    Dim theSign As WebSupergoo.ABCpdf10.Objects.Signature = CType(fld, WebSupergoo.ABCpdf10.Objects.Signature)
                    Dim bIsValidated As Boolean = False
                    If IsSupportedSignType(abcDoc, theSign) Then
                        Try
                            If IsNothing(certsCollection) Then
                                bIsValidated = theSign.Validate()
                            Else
                                bIsValidated = theSign.Validate(certsCollection)
                            End If
                        Catch exSignValidation As Exception
                            data.SpannedMsgToLog("theSign.Validate(sertcSollection) exception: " & exSignValidation.Message)
                        End Try
                        ' A passed stamp needs both a successful Validate and an unmodified
                        ' document. An exception inside Validate leaves bIsValidated False, so
                        ' that field is stamped as failed.
                        If bIsValidated And Not theSign.IsModified Then
                            UpdateSignature(abcDoc, theSign, ESignStatus.passed)
                        Else
                            UpdateSignature(abcDoc, theSign, ESignStatus.failed)
                        End If
                    End If
                End If
            Next fld
        Catch ex As Exception
            ' An exception here stops the remaining fields, but stamps already drawn stay in the
            ' document.
            data.SpannedMsgToLog("ReadFile(): theSig.Validate(sertcSollection) exception message is: " & ex.Message)
        End Try
    End Sub
End Class
