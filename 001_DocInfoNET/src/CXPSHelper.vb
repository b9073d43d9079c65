Imports System.IO
Imports System.IO.Packaging

''' <summary>
''' Counts the fixed pages of an XPS package: the package's fixed document sequence names its
''' documents, and each document lists one PageContent per page.
''' </summary>
Public Class CXPSHelper

    ''' <summary>
    ''' Elements are matched by local name, so both XPS namespaces count.
    ''' </summary>
    Private Shared Function ReadPart(ByVal xpsPackage As Package, ByVal partUri As Uri) As Xml.XmlDocument
        Dim xmlDoc As New Xml.XmlDocument
        ' The part stream is opened read-only and closed as soon as the XML has loaded.
        Using s As Stream = xpsPackage.GetPart(partUri).GetStream(FileMode.Open, FileAccess.Read)
            xmlDoc.Load(s)
        End Using
        Return xmlDoc
    End Function

    Public Shared Function CalculateTotalPagesQuantity(ByRef dataExchange As IDocInfo.GetInfo_DataExchange) As ERetCode
        ' Reset first, so any failure leaves 0 pages.
        dataExchange.nPages = 0
        Try
            Dim nPages As Integer = 0
            Using xpsPackage As Package = Package.Open(dataExchange.sFile, FileMode.Open, FileAccess.Read)
                For Each rel As PackageRelationship In xpsPackage.GetRelationships()
                    ' Only package-level relationships whose type ends in "/fixedrepresentation"
                    ' lead to the fixed document sequence. All others, such as thumbnails or core
                    ' properties, are skipped.
                    If Not rel.RelationshipType.EndsWith("/fixedrepresentation") Then Continue For
                    ' The relationship target is resolved against the root "/" to get an absolute
                    ' part URI for GetPart.
                    Dim seqUri As Uri = PackUriHelper.ResolvePartUri(New Uri("/", UriKind.Relative), rel.TargetUri)
                    For Each docRef As Xml.XmlElement In ReadPart(xpsPackage, seqUri).SelectNodes("//*[local-name()='DocumentReference']")
                        ' Source is relative to the sequence part. For example, sequence
                        ' "/FixedDocSeq.fdseq" with Source "Documents/1/FixedDoc.fdoc" resolves to
                        ' "/Documents/1/FixedDoc.fdoc".
                        Dim docUri As Uri = PackUriHelper.ResolvePartUri(seqUri, New Uri(docRef.GetAttribute("Source"), UriKind.Relative))
                        ' Each PageContent entry in a fixed document is one page. Totals add
                        ' across every document of every sequence.
                        nPages += ReadPart(xpsPackage, docUri).SelectNodes("//*[local-name()='PageContent']").Count
                    Next
                Next
            End Using
            ' The range is applied only after the whole package has been counted.
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(nPages, dataExchange.sPagesRange)
            Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(dataExchange.sLogFilePath, "CXPSHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        ' Missing parts, unreadable XML or a non-package file all end here as a load failure.
        Return ERetCode.rc_FileLoadingFailed
    End Function

End Class
