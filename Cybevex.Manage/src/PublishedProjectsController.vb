Imports System.Web
Imports System.Web.Http
Imports Talrarix.Model.Apis
Imports Cybevex.Common
Imports Cybevex.Data.Service

<DesignPermissions>
Public Class PublishedProjectsController
    Inherits ApiController
    Private db As New CybevexCatalog

    Function [Get]() As List(Of Folder)
        ' Has to be separate as IQuery does not support file system.
        Dim projectGroups = New ProjectGroupService(db).Available(HttpContext.Current.User.UserGuid).ToList()
        Dim folders = db.Folders
        Dim folderProjects = (From f In projectGroups
                              Join fl In folders _
                                 On f.FolderGuid Equals fl.FolderGuid
                              Select f, fl)

        Dim projects = db.Projects
        Dim query = From fg In folderProjects
                    Join p In projects _
                       On fg.f.ContentGuid Equals p.ProjectGuid
                    Group Project = fg.f, ProjectName = p.Name By Name = fg.fl.Name Into Group

        Dim folderGroup = From fl In query _
                    Order By fl.Name
                    Select New Folder With {.Name = fl.Name,
                        .ProjectGroups = (From fg In fl.Group
                                          Order By fg.ProjectName
                                          Select New ProjectGroup With {.ProjectGroupGuid = fg.Project.ProjectGroupGuid, .Name = fg.ProjectName}).ToList()}

        Return folderGroup.ToList()
    End Function

End Class
