' Builds a wizard session for a project group from a blank answer file seeded with request values.
' PrepareWizard first checks access, then adds an AnswerLabels element to the blank file. It
' writes one Label per accepted query-string and form key through CreateLabel. Finally it loads
' the session with the current user's settings and PublishedBy set to the maximum date.
Imports System.Collections.Specialized
Imports System.Web.Mvc
Imports System.Xml.Linq
Imports Talrarix.MvcControllers
Imports Cybevex.Controller
Imports Cybevex.Data.Service
Imports Cybevex.Model
Imports Cybevex.QAWizard.Design

Public Class WizardPreparer
    ''' <summary>
    ''' These keys are never copied into labels. Matching is done on the lower-cased key.
    ''' </summary>
    Private Shared Function ExcludedKeys() As String()
        Return New String() {"portal", "portalsave", "wizardmode", "id"}
    End Function

    ''' <summary>
    ''' If any of these keys appears in the query string, PrepareWizard returns Nothing instead of a
    ''' session, so callers must handle a null result. Form keys are not checked against this list.
    ''' </summary>
    Private Shared Function SkipLabelLoadKeys() As String()
        Return New String() {"answerfileid", "answerfileguid", "logguid", "workflowid"}
    End Function

    Public Shared Function PrepareWizard(projectGroupGuid As Guid, queryStringValues As NameValueCollection, formValues As NameValueCollection) As QAWizard.WizardSession
        ' Throws unless the user has direct access or the business unit has guest access.
        If Not ProjectGroupController.HasAccess(projectGroupGuid, UserSettings.UserGuid) AndAlso Not ProjectGroupController.HasAccessGuest(projectGroupGuid, UserSettings.BusinessUnit) Then
            Throw New ArgumentException("The provided ID does not exist or you don't have permission to use this document")
        End If

        'Create blank answer file
        Dim answerFileXml As XDocument = XDocument.Parse(Controller.AnswerFileController.GetBlankAnswerFile(UserSettings.UserGuid, projectGroupGuid))
        Dim answerLabels As XElement = New XElement("AnswerLabels")
        answerFileXml.Root.Add(answerLabels)

        ' Query-string labels are added before form labels. A key present in both produces two
        ' Label elements, with the query-string one first.
        For Each key As String In queryStringValues.AllKeys
            ' AllKeys can hold Nothing for a value sent without a name, and such entries are
            ' skipped.
            If key Is Nothing Then Continue For
            If SkipLabelLoadKeys.Contains(key.ToLowerInvariant) Then
                Return Nothing
            End If
            If Not ExcludedKeys().Contains(key.ToLowerInvariant) Then
                CreateLabel(answerLabels, key, queryStringValues(key))
            End If
        Next

        For Each key As String In formValues.AllKeys
            If key Is Nothing Then Continue For
            If Not ExcludedKeys().Contains(key.ToLowerInvariant) Then
                CreateLabel(answerLabels, key, formValues(key))
            End If
        Next

        Return New QAWizard.WizardSession(New QAWizard.WizardLoadProperties() _
            With {.UserGuid = UserSettings.UserGuid,
            .UserId = UserSettings.UserId,
            .PartialAnswerFile = True,
            .AnswerXml = answerFileXml,
            .BusinessUnitGuid = UserSettings.BusinessUnit,
            .ProjectGroupGuid = projectGroupGuid,
            .TenantKey = UserSettings.TenantKey,
            .PublishedBy = Date.MaxValue,
            .ShowOptional = GlobalOptionsController.GetShowOptional(UserSettings.BusinessUnit, False),
            .EnableCommentsPurge = GlobalOptionsController.GetEnableCommentsPurge(UserSettings.BusinessUnit, False),
            .Troubleshooting = ProjectGroupController.TroubleshootingMode(projectGroupGuid, UserSettings.BusinessUnit),
            .HasAnalyticsLicense = LicenseController.HasModule(UserSettings.BusinessUnit, CybevexModule.Analytics)})
    End Function

    Private Shared Sub CreateLabel(answerLabels As XElement, name As String, value As String)
        Dim labelItem As XElement = New XElement("Label")
        Dim labelAttrib As XAttribute = New XAttribute("name", name)
        labelItem.Add(labelAttrib)
        ' The value is stored as text content, so markup in a request value is not parsed into
        ' elements.
        labelItem.Value = value
        answerLabels.Add(labelItem)
    End Sub
End Class
