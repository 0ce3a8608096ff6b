Imports System.IO
Imports System.Web.Mvc
Imports Aspose.Words
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.Library
Imports Cybevex.Model
Imports Cybevex.License

<Authorize()> _
Public Class ContentVersionController
    Inherits System.Web.Mvc.Controller

    <HttpGet()> _
    <PermissionCheck(Area:=Permissions.Design)> _
    Public Function Compare(ByVal Id As Guid, version1 As String, version2 As String) As ActionResult
        LicenseOptions.SetLicense()

        Dim item = ContentItemController.GetContentItem(id)
        ' Content from another business unit is refused, as on the versions page.
        If item.BusinessUnitGuid <> Talrarix.MvcControllers.UserSettings.BusinessUnit Then
            Return Redirect("~/AccessDenied.aspx")
        End If
        ' The author and time of version2 label the revisions that the comparison produces.
        Dim latestContentVersion = LibraryService.GetContentVersions(item.ProviderName, id).FirstOrDefault(Function(cv) cv.Version = version2)
        Dim doc1Data = LibraryService.GetData(item.ProviderName, id.ToString, item.ReferenceId, version1)

        Dim doc1 As Aspose.Words.Document
        Using ms1 As New MemoryStream(doc1Data)
            doc1 = New Aspose.Words.Document(ms1)
        End Using
        doc1Data = Nothing

        Dim doc2Data = LibraryService.GetData(item.ProviderName, id.ToString, item.ReferenceId, version2)

        Dim doc2 As Aspose.Words.Document
        Using ms2 As New MemoryStream(doc2Data)
            doc2 = New Aspose.Words.Document(ms2)
        End Using
        doc2Data = Nothing

        ' Compare changes doc1 in place and leaves doc2 as the reference.
        doc1.Compare(doc2, latestContentVersion.ModifiedBy, latestContentVersion.ModifiedDateUtc)

        Dim ms = New MemoryStream()
        doc1.Save(ms, Saving.SaveOptions.CreateSaveOptions(SaveFormat.Docx))
        ' Rewind so the response reads the saved document from its start.
        ms.Position = 0
        Return File(ms, Functions.GetFileContentType(".docx"), Functions.MakeValidFileName(item.Name) & ".docx")
    End Function

End Class
