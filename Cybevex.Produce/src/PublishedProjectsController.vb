' A token-authorized Web API controller that lists the project groups a user may run, grouped
' under folder names, in either summary or detailed form, and returns the full detail of a single
' group with versions resolved as of a given time. Every action shares the CybevexCatalog held in
' db and builds its own ProjectGroupService over it. Project groups are materialized first and
' then joined to Folders and Projects, so grouping and sorting happen in memory. The detailed
' listing can also be narrowed to the groups whose feature flags fit a supported set, or to the
' single group behind a task list state.
Imports System.Web
Imports System.Web.Http
Imports Apis = Talrarix.Model.Apis
Imports Cybevex.Controller
Imports Cybevex.Data.Service
Imports Cybevex.Model

<TokenAuthorize>
Public Class PublishedProjectsController
    Inherits ApiController

    ''' <summary>
    ''' One catalog per controller instance, shared by every action and by the service objects they
    ''' create.
    ''' </summary>
    Private db As CybevexCatalog

    Public Sub New()
        MyBase.New()

        db = New CybevexCatalog()
    End Sub

    ''' <summary>
    ''' Project groups with no matching folder or project are dropped by the inner joins. Grouping
    ''' is keyed on folder name, so folders that share a name become one entry. Folders are sorted
    ''' by name, and the groups inside each folder by project name.
    ''' </summary>
    Public Function [Get]() As IQueryable(Of Talrarix.Model.Apis.Folder)
        Dim projectGroupService As New Cybevex.Data.Service.ProjectGroupService(db)

        Dim projectGroups = projectGroupService.Available(HttpContext.Current.User.UserGuid())

        Dim projectsByFolder = From folderProjects In projectGroups.ToList()
             Join folder In db.Folders On folderProjects.FolderGuid Equals folder.FolderGuid
             Join project In db.Projects On folderProjects.ContentGuid Equals project.ProjectGuid
                Group Projects = folderProjects, ProjectName = project.Name By folder.Name Into Group
                Order By Name

        Dim nestedGroupsByFolder = From folder In projectsByFolder
                Select New Talrarix.Model.Apis.Folder With {
                    .Name = folder.Name,
                    .ProjectGroups = folder.Group.OrderBy(Function(fg) fg.ProjectName).Select(Function(fg) New Talrarix.Model.Apis.ProjectGroup With {
                        .ProjectGroupGuid = fg.Projects.ProjectGroupGuid,
                        .Name = fg.ProjectName
                    }).AsQueryable()
                }

        ' The result is an in-memory sequence wrapped as IQueryable, so any further query
        ' operators applied to it run in memory, not in the database.
        Return nestedGroupsByFolder.AsQueryable()
    End Function

    <HttpGet>
    Public Function Detailed(supportedFeatures As ProjectFeatureFlag?) As IQueryable(Of Apis.FolderDetailed)
        ' Guid.Empty tells ProjectsByFolder that no task list state applies, so it uses the user's
        ' available groups.
        Return ProjectsByFolder(supportedFeatures, Guid.Empty)
    End Function

    <HttpGet>
    Public Function DetailedByWorkflowStateId(taskListStateId As Guid, supportedFeatures As ProjectFeatureFlag?) As IQueryable(Of Apis.FolderDetailed)
        ' A failed check yields an empty folder list, not an error status.
        If (Not WorkflowController.TaskUserAuthenticationCheck(taskListStateId)) Then
            Return New List(Of Apis.FolderDetailed)().AsQueryable()
        Else
            Return ProjectsByFolder(supportedFeatures, taskListStateId)
        End If
    End Function

    <HttpGet>
    Public Function DetailedVersion(projectGroupGuid As Guid, publishedBy As DateTime) As Apis.ProjectGroupDetailed
        Dim projectGroupService As New Cybevex.Data.Service.ProjectGroupService(db)
        ' Only groups available to the current user are matched. For any other GUID this is
        ' Nothing and a not-found response is returned.
        Dim emToMapDetailed = (From folderProjectsVersion In projectGroupService.Available(HttpContext.Current.User.UserGuid())
                    Where folderProjectsVersion.ProjectGroupGuid = projectGroupGuid).FirstOrDefault()
        If emToMapDetailed Is Nothing Then
            Throw New HttpResponseException(System.Net.HttpStatusCode.NotFound)
        End If
        ' A missing SkinLastUpdated is reported as DateTime.MinValue rather than as null.
        Dim detailedModel = New Apis.ProjectGroupDetailed() With {
            .ProjectGroupGuid = emToMapDetailed.ProjectGroupGuid,
            .HelpText = emToMapDetailed.HelpText,
            .FinishPageMessage = emToMapDetailed.FinishText,
            .CompletionPageMessage = emToMapDetailed.PostGenerateText,
            .EnforceValidation = emToMapDetailed.EnforceValidation,
            .FeatureFlags = emToMapDetailed.FeatureFlags,
            .MatchProjectVersion = emToMapDetailed.MatchProjectVersion,
            .OfflineDataSources = emToMapDetailed.OfflineDataSources,
            .AllowSave = emToMapDetailed.AllowSave,
            .IsHomePage = emToMapDetailed.IsHomePage,
            .SkinLastUpdated = If(emToMapDetailed.SkinLastUpdated, DateTime.MinValue)}

        ' The project version is not the group's current one: GetVersionByPublishedBy picks it
        ' from the group, the content GUID and publishedBy.
        detailedModel.Project = New Apis.ProjectReference() With {
            .ProjectGuid = emToMapDetailed.ContentGuid,
            .Name = emToMapDetailed.Content.Name,
            .Version = ProjectController.GetVersionByPublishedBy(emToMapDetailed.ProjectGroupGuid,
                                                                 emToMapDetailed.ContentGuid,
                                                                 publishedBy)
        }

        ' A layout reference is built only when the group has a LayoutGuid, and its version is
        ' resolved against the same publishedBy time.
        detailedModel.Layout = If(Not emToMapDetailed.LayoutGuid Is Nothing,
            New Apis.ProjectReference() With {
                .ProjectGuid = emToMapDetailed.LayoutGuid.Value,
                .Name = emToMapDetailed.Layout.Name,
                .Version = ProjectController.GetVersionByPublishedBy(emToMapDetailed.ProjectGroupGuid,
                                                                     emToMapDetailed.LayoutGuid.Value, publishedBy)
            },
            Nothing)

        ' Modified dates can only be looked up after the versions above are resolved, because they
        ' are keyed on project GUID plus version.
        detailedModel.Project.ModifiedDateUtc = ProjectController.GetVersionModifiedDate(detailedModel.Project.ProjectGuid, detailedModel.Project.Version)

        ' Layout may be Nothing here, so this guard prevents a null dereference.
        If (Not detailedModel.Layout Is Nothing) Then
            detailedModel.Layout.ModifiedDateUtc = ProjectController.GetVersionModifiedDate(detailedModel.Layout.ProjectGuid, detailedModel.Layout.Version)
        End If

        Return detailedModel
    End Function

    ''' <summary>
    ''' Shared by Detailed and DetailedByWorkflowStateId; a non-empty taskListStateGuid switches the
    ''' source from the user's available groups to the one group tied to that state.
    ''' </summary>
    Private Function ProjectsByFolder(supportedFeatures As ProjectFeatureFlag?, taskListStateGuid As Guid) As IQueryable(Of Apis.FolderDetailed)
        Dim filterValue As ProjectFeatureFlag

        ' Without a filter, every defined enum value is summed into one mask, for example 1 + 2 +
        ' 4 = 7, so that the subset test below lets every group through.
        If (supportedFeatures.HasValue) Then
            filterValue = supportedFeatures.Value
        Else
            filterValue = CType([Enum].GetValues(GetType(ProjectFeatureFlag)).Cast(Of Integer)().Sum(), ProjectFeatureFlag)
        End If

        Dim projectGroupService As New Cybevex.Data.Service.ProjectGroupService(db)

        Dim projectGroups As IEnumerable(Of Cybevex.Model.ProjectGroup)
        ' Here the group comes from the task list state, not from the user's availability list;
        ' DetailedByWorkflowStateId runs TaskUserAuthenticationCheck before calling this.
        If (taskListStateGuid <> Guid.Empty) Then
            Dim projectGroupGuid = (New Cybevex.Data.Service.TaskListService).ProjectGroupByTaskListStateId(taskListStateGuid)

            projectGroups = projectGroupService.ProjectGroup(projectGroupGuid)
        Else
            projectGroups = projectGroupService.Available(HttpContext.Current.User.UserGuid())
        End If

        ' The Where clause keeps a group only if its flags are a subset of filterValue. For
        ' example, group flags 5 with filter 6 gives 5 Or 6 = 7, which is not 6, so the group is
        ' dropped; with filter 7 it is kept. The layout name and version stay Nothing when the
        ' group has no layout. ToList runs the query once, so the per-group lookups below work on
        ' materialized rows.
        Dim projectsByFolderList = (From folderProjects In projectGroups.ToList()
             Join folder In db.Folders On folderProjects.FolderGuid Equals folder.FolderGuid
             Join project In db.Projects On folderProjects.ContentGuid Equals project.ProjectGuid
             Where (folderProjects.FeatureFlags Or filterValue) = filterValue
                Group Projects = folderProjects,
                      ProjectName = project.Name,
                      ProjectVersion = project.Version,
                      ProjectFeatures = folderProjects.FeatureFlags,
                      LayoutName = If(folderProjects.Layout Is Nothing, Nothing, folderProjects.Layout.Name),
                      LayoutVersion = If(folderProjects.Layout Is Nothing, Nothing, folderProjects.Layout.Version),
                      MatchProjectVersion = folderProjects.MatchProjectVersion,
                      OfflineDataSources = folderProjects.OfflineDataSources,
                      IsHomePage = folderProjects.IsHomePage,
                      AllowSave = folderProjects.AllowSave By folder.Name Into Group
                Order By Name).ToList()

        ' A version pinned on the group (ContentVersion or LayoutVersion) wins when it is
        ' non-empty; otherwise the project's or layout's current version is used. ModifiedDateUtc
        ' is looked up for that same chosen version. Styles are fetched only when the group's own
        ' flags include ProjectFeatureFlag.Styles and are Nothing otherwise.
        Dim nestedGroupsByFolder = From folder In projectsByFolderList
                Select New Apis.FolderDetailed With {
                    .Name = folder.Name,
                    .ProjectGroups = folder.Group.OrderBy(Function(fg) fg.ProjectName).Select(Function(fg) New Apis.ProjectGroupDetailed() With {
                        .ProjectGroupGuid = fg.Projects.ProjectGroupGuid,
                        .SkinLastUpdated = If(IsNothing(fg.Projects.SkinLastUpdated), DateTime.MinValue, fg.Projects.SkinLastUpdated),
                        .HelpText = fg.Projects.HelpText,
                        .FinishPageMessage = fg.Projects.FinishText,
                        .CompletionPageMessage = fg.Projects.PostGenerateText,
                        .EnforceValidation = fg.Projects.EnforceValidation,
                        .FeatureFlags = fg.ProjectFeatures,
                        .MatchProjectVersion = fg.MatchProjectVersion,
                        .OfflineDataSources = fg.OfflineDataSources,
                        .AllowSave = fg.AllowSave,
                        .IsHomePage = fg.IsHomePage,
            .Project = New Apis.ProjectReference() With {
                            .ProjectGuid = fg.Projects.ContentGuid,
                            .Version = If(Not String.IsNullOrEmpty(fg.Projects.ContentVersion), fg.Projects.ContentVersion, fg.ProjectVersion),
                .Name = fg.ProjectName,
                .ModifiedDateUtc = ProjectController.GetVersionModifiedDate(fg.Projects.ContentGuid, If(Not String.IsNullOrEmpty(fg.Projects.ContentVersion), fg.Projects.ContentVersion, fg.ProjectVersion))
            },
            .Layout = If(Not fg.Projects.LayoutGuid Is Nothing,
                New Apis.ProjectReference() With {
                    .ProjectGuid = fg.Projects.LayoutGuid.Value,
                    .Version = If(Not String.IsNullOrEmpty(fg.Projects.LayoutVersion), fg.Projects.LayoutVersion, fg.LayoutVersion),
                    .Name = fg.LayoutName,
                        .ModifiedDateUtc = ProjectController.GetVersionModifiedDate(fg.Projects.LayoutGuid.Value, If(Not String.IsNullOrEmpty(fg.Projects.LayoutVersion), fg.Projects.LayoutVersion, fg.LayoutVersion))
                },
            Nothing),
            .Styles = If((fg.ProjectFeatures And ProjectFeatureFlag.Styles) = ProjectFeatureFlag.Styles, ProjectController.GetStyles(fg.Projects.ContentGuid), Nothing)
        }).AsQueryable()
    }

        Return nestedGroupsByFolder.AsQueryable()
    End Function
End Class
