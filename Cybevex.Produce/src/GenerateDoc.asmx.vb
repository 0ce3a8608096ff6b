' A SOAP web service that turns form answers into generated documents. Both entry points check the
' caller in the same order: a session login or a username and password check through the identity
' extension, then the disabled flag, then access to the project group. Each then loads the tenant
' key, builds a WizardSession and runs Worker.Processing immediately under a new job guid. The
' output documents are then read back by that same job guid. Generate returns every output in one
' zip archive, while BeginGenerateWithData and EndGenerateWithData wrap GenerateWithDataAsync in
' the Begin/End async pattern and return each document separately.
Imports System.IO
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports ICSharpCode.SharpZipLib.Zip
Imports Talrarix.MvcControllers
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.ExtensionService
Imports Cybevex.Model
Imports Cybevex.QAWizard
Imports Cybevex.Worker

<WebService(Namespace:="http://services.example/documents/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Public Class GenerateDoc
    Inherits WebService

    <WebMethod(EnableSession:=True)>
    Public Function Generate(userName As String, password As String, answerXml As String) As Byte()
        Dim worker = New Worker.Processing()
        ' The job guid given to the worker is the only link to its output: GetDocumentsByJobId and
        ' the temporary zip name both use this value.
        Dim jobGuid As Guid = Guid.NewGuid()
        If String.IsNullOrEmpty(userName) Then
            Throw New ArgumentException("UserName is a required parameter")
        End If

        Dim user As User
        ' An existing session login takes precedence and the password is then never checked,
        ' though userName must still be non-empty.
        If UserSettings.IsLoggedIn Then
            user = UserController.GetUser(UserSettings.UserGuid)
        ElseIf AsyncHelper.RunSync(Function() ExtensionService.ExtensionService.ActiveFormsIdentityExtension()?.ValidateUserAsync(userName, password)) Then
            user = UserController.FindUserByUsername(userName)
        Else
            Throw New ArgumentException("UserName or Password not valid")
        End If

        If user.IsDisabled Then
            Throw New ArgumentException("Account is disabled")
        End If

        ' The project group comes from the answer file itself, so the access check covers the form
        ' those answers belong to.
        Dim projectGroupGuid As Guid = Controller.AnswerFileController.GetIdFromAnswerFile(answerXml)
        If Not ProjectGroupController.HasAccess(projectGroupGuid, user.UserGuid) Then
            Throw New ApplicationException("Form access denied")
        End If

        Dim key() As Byte
        key = BusinessUnitController.GetTenantKey(user.BusinessUnitGuid)
        Dim generatedDate As New DateTime? 'Only use the time of now in the worker
        Dim analyticsData = AnalyticsDeviceLogDataHelper.GetAnalyticsDeviceLogData(generatedDate)

        ' PublishedBy is always DateTime.MaxValue here, the same default GenerateWithDataAsync
        ' uses when its options give neither a version nor a date.
        Dim wizard = New WizardSession(New WizardLoadProperties With {
                                    .UserGuid = user.UserGuid,
                                    .UserId = user.UserId,
                                    .AnswerFiles = New List(Of String) From {answerXml},
                                    .BusinessUnitGuid = user.BusinessUnitGuid,
                                    .ProjectGroupGuid = projectGroupGuid,
                                    .TenantKey = key,
                                    .PublishedBy = DateTime.MaxValue
                                        })

        ' The next workflow state is picked automatically before the run; GenerateWithDataAsync
        ' does its own choice and only when exactly one state is available.
        wizard.Workflow.AutoSelectNextState(wizard)

        worker.LogGuid = Guid.NewGuid
        worker.JobGuid = jobGuid
        worker.Wizard = wizard
        ' Providers never run on this path, whereas GenerateWithDataAsync runs them unless options
        ' turn them off.
        worker.RunProviders = False
        AsyncHelper.RunSync(Function() worker.RunTaskImmediate(analyticsData))

        Dim outputDocs = Controller.DocumentController.GetDocumentsByJobId(jobGuid, user.UserGuid)
        ' A null or empty result yields Nothing rather than an empty archive.
        If outputDocs IsNot Nothing AndAlso outputDocs.Count > 0 Then
            Dim zipPath = GeneralFunctions.GetTempFolder() & jobGuid.ToString() & ".zip"
            Using fileStream As FileStream = File.Create(zipPath)
                Using zipFile As New ZipOutputStream(fileStream)
                    Dim fileCount = 0
                    For Each doc In outputDocs
                        fileCount += 1
                        ' The running count is added to the display name before the extension so
                        ' equal names stay distinct, e.g. two "Letter" documents with ".docx"
                        ' become "Letter1.docx" and "Letter2.docx".
                        Dim fileName As String = Functions.MakeValidFileName(doc.DisplayName & fileCount.ToString()) & doc.Extension
                        Dim zipEntry As New ZipEntry(fileName)

                        Dim fileSize As Integer
                        Using docStream = Controller.DocumentController.GetStream(user.UserGuid, doc.DocumentId, doc.Extension, jobGuid, fileSize)
                            ' The entry size comes from the fileSize that GetStream sets and is
                            ' assigned before PutNextEntry writes the entry header.
                            zipEntry.Size = fileSize

                            zipFile.PutNextEntry(zipEntry)
                            docStream.CopyTo(zipFile)
                        End Using
                    Next

                    ' Finish writes the zip directory, and the file is only read back after both
                    ' Using blocks close, so all bytes are flushed to disk.
                    zipFile.Finish()
                End Using
            End Using

            'Create document binary
            Dim returnBytes = File.ReadAllBytes(zipPath)
            ' A failed delete is ignored because the archive bytes are already in memory.
            Try
                File.Delete(zipPath)
            Catch ex As Exception
                'No action
            End Try
            Return returnBytes
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The Begin half of the async pattern. The TaskCompletionSource carries the caller's state as
    ''' AsyncState. The continuation copies the fault, cancel or result of GenerateWithDataAsync
    ''' onto it, and only then calls the callback, so EndGenerateWithData can read the outcome from
    ''' inside the callback.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function BeginGenerateWithData(userName As String, password As String, projectGroupGuid As Guid,
                                          providedData As ProvidedData(), options As GenerationOptions, callback As AsyncCallback, state As Object) As IAsyncResult

        Dim tcs = New TaskCompletionSource(Of GeneratedDocument())(state)

        GenerateWithDataAsync(userName, password, projectGroupGuid, providedData, options).ContinueWith(Sub(t)
                                                                                                            If t.IsFaulted Then
                                                                                                                ' The inner exceptions are passed on, so the task
                                                                                                                ' holds the original errors rather than a nested
                                                                                                                ' AggregateException.
                                                                                                                tcs.TrySetException(t.Exception.InnerExceptions)
                                                                                                            ElseIf t.IsCanceled Then
                                                                                                                tcs.TrySetCanceled()
                                                                                                            Else
                                                                                                                tcs.TrySetResult(t.Result)
                                                                                                            End If

                                                                                                            If callback IsNot Nothing Then
                                                                                                                callback(tcs.Task)
                                                                                                            End If
                                                                                                        End Sub)
        Return tcs.Task
    End Function

    <WebMethod()>
    Public Function EndGenerateWithData(result As IAsyncResult) As GeneratedDocument()
        ' GetResult blocks until the task ends and rethrows its first exception directly instead
        ' of wrapping it in an AggregateException.
        Return DirectCast(result, Task(Of GeneratedDocument())).GetAwaiter().GetResult()
    End Function

    ''' <summary>
    ''' Builds the failure result: a one-element array whose only document has Success False and
    ''' carries the wizard's messages.
    ''' </summary>
    Private Function GeneratedDocumentError(wizard As WizardSession) As GeneratedDocument()
        Dim documentList(0) As GeneratedDocument
        documentList(0) = New GeneratedDocument()
        documentList(0).Success = False
        documentList(0).Messages = wizard.Messages.ToArray()
        Return documentList
    End Function

    Private Async Function GenerateWithDataAsync(userName As String, password As String, projectGroupGuid As Guid, providedData As ProvidedData(), options As GenerationOptions) As Task(Of GeneratedDocument())
        Dim worker = New Worker.Processing()

        Dim jobGuid As Guid = Guid.NewGuid()
        ' One log guid is shared by the project log entry and the worker, tying the log record to
        ' this run.
        Dim logGuid As Guid = Guid.NewGuid()

        If String.IsNullOrEmpty(userName) Then
            Throw New ArgumentException("UserName is a required parameter")
        End If

        Dim user As User
        If UserSettings.IsLoggedIn Then
            user = UserController.GetUser(UserSettings.UserGuid)
        ElseIf AsyncHelper.RunSync(Function() ExtensionService.ExtensionService.ActiveFormsIdentityExtension()?.ValidateUserAsync(userName, password)) Then
            user = UserController.FindUserByUsername(userName)
        Else
            Throw New ArgumentException("UserName or Password not valid")
        End If

        If user.IsDisabled Then
            Throw New ArgumentException("Account is disabled")
        End If

        If Not ProjectGroupController.HasAccess(projectGroupGuid, user.UserGuid) Then
            Throw New ApplicationException("Form access denied")
        End If

        'Build provided data into XML
        Dim answerXml = Controller.AnswerFileController.GetBlankAnswerFile(user.UserGuid, projectGroupGuid)
        ' Each provided item becomes a Data element under a new ProvidedData element appended to
        ' the blank answer file's root. The Id attribute holds the DataServiceGuid and the payload
        ' is stored as CDATA, so data such as "<a/>" is kept as text rather than parsed as markup.
        Dim dataDoc As XDocument = XDocument.Parse(answerXml)
        Dim rootData = New XElement("ProvidedData")
        dataDoc.Root.Add(rootData)
        For Each dataItem In providedData
            Dim itemData = New XElement("Data")
            itemData.Add(New XAttribute("Id", dataItem.DataServiceGuid.ToString()))
            itemData.Add(New XCData(dataItem.Data))
            rootData.Add(itemData)
        Next

        Dim generatedDate As New DateTime? 'Only use the time of now in the worker
        Dim analyticsData = AnalyticsDeviceLogDataHelper.GetAnalyticsDeviceLogData(generatedDate)

        ' A null options object means every default is on: logging, running providers and
        ' returning documents.
        If options Is Nothing OrElse options.LogGeneration Then
            Await ProjectLogController.InsertAsync(New ProjectLog() With {
                                        .LogGuid = logGuid,
                                        .StartTimeUtc = DateTime.UtcNow,
                                        .ProjectGroupGuid = projectGroupGuid,
                                        .UserGuid = user.UserGuid,
                                        .LoginTimeUtc = generatedDate,
                                        .Latitude = analyticsData.Item1,
                                        .Longitude = analyticsData.Item2
                                    }, False)
        End If

        Dim key() As Byte
        key = BusinessUnitController.GetTenantKey(user.BusinessUnitGuid)
        ' A version takes precedence over GenerationDateUtc, and the date is used only when it is
        ' later than Date.MinValue; otherwise DateTime.MaxValue stays.
        Dim publishedDate As DateTime = DateTime.MaxValue
        If options IsNot Nothing Then
            If Not String.IsNullOrEmpty(options.Version) Then
                'Get version published date
                publishedDate = ProjectController.GetVersionModifiedDate(ProjectGroupController.GetProjectGroup(projectGroupGuid, False, Nothing).ContentGuid, options.Version)
            ElseIf options.GenerationDateUtc.HasValue AndAlso options.GenerationDateUtc > Date.MinValue Then
                publishedDate = options.GenerationDateUtc.Value
            End If
        End If

        Dim wizard = New WizardSession(New WizardLoadProperties With {
                                       .UserGuid = user.UserGuid,
                                       .UserId = user.UserId,
                                       .AnswerXml = dataDoc,
                                       .BusinessUnitGuid = user.BusinessUnitGuid,
                                       .ProjectGroupGuid = projectGroupGuid,
                                       .TenantKey = key,
                                       .PublishedBy = publishedDate
                                            })

        ' A state is chosen only when the form has a workflow and none is selected yet, and only
        ' if exactly one next state is available; with zero or several the selection stays empty.
        ' If no comment was given, the default comment of the matching transition is evaluated
        ' against the wizard and used.
        If wizard.Workflow.WorkflowModel.HasWorkflow AndAlso wizard.Workflow.NextSelectedState Is Nothing Then
            Dim availableStates = wizard.Workflow.AvailableNextStates
            If availableStates.Count = 1 Then
                wizard.Workflow.NextSelectedState = availableStates(0)
                Dim transition = wizard.Workflow.CurrentState.Transitions.Find(Function(s) s.StateId = wizard.Workflow.NextSelectedState.Id)
                If String.IsNullOrEmpty(wizard.Workflow.Comment) Then
                    wizard.Workflow.Comment = AnswerExpressionBuilder.EvaluateValidReferences(transition.StateTransitionModel.DefaultComment, wizard, Nothing, False)
                End If
            End If
        End If

        ' Validation runs before the worker only when the form model enforces it.
        If wizard.WizardModel.EnforceValidation Then
            wizard.Validate()
        End If

        worker.LogGuid = logGuid
        worker.JobGuid = jobGuid
        worker.Wizard = wizard
        worker.RunProviders = options Is Nothing OrElse options.RunProviders
        worker.LogGeneration = options Is Nothing OrElse options.LogGeneration

        Await worker.RunTaskImmediate(analyticsData)

        Dim outputDocs = Controller.DocumentController.GetDocumentsByJobId(jobGuid, user.UserGuid)
        ' A severe wizard error returns the error result even if documents were produced.
        If outputDocs IsNot Nothing AndAlso Not wizard.HasSevereError() Then
            ' The array is sized to the output count before ReturnDocuments is checked, so with
            ' three outputs and ReturnDocuments off, three Nothing entries are returned.
            Dim documentList(outputDocs.Count - 1) As GeneratedDocument
            Dim docIndex = 0
            If options Is Nothing OrElse options.ReturnDocuments Then
                For Each doc In outputDocs
                    Dim resultDoc = New GeneratedDocument()
                    Dim fileSize As Integer
                    Using docStream = Controller.DocumentController.GetStream(user.UserGuid, doc.DocumentId,
                                                                   doc.Extension, jobGuid, fileSize)
                        ' The buffer is sized from fileSize, and a MemoryStream over a fixed array
                        ' cannot grow, so the copy must fit in fileSize bytes; a shorter stream
                        ' leaves trailing zero bytes.
                        Dim fileContents(fileSize - 1) As Byte
                        Using memStream As New MemoryStream(fileContents)
                            docStream.CopyTo(memStream)
                        End Using

                        resultDoc.BinaryFile = fileContents
                    End Using

                    ' Unlike the zip path, no counter is added, so two outputs may share a file
                    ' name.
                    resultDoc.FileName = doc.DisplayName & doc.Extension
                    resultDoc.Success = True
                    ' Every returned document carries the full wizard message list, not messages
                    ' for that document alone.
                    resultDoc.Messages = wizard.Messages.ToArray()

                    documentList(docIndex) = resultDoc
                    docIndex += 1
                Next
            End If

            Return documentList
        End If

        Return GeneratedDocumentError(wizard)
    End Function

End Class
