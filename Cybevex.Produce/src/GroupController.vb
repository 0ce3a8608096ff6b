' Looks up groups for the signed-in user's business unit and answers group membership questions by
' querying the catalog's groups and users. GroupByGroupName returns a record holding only the
' group's name and identifier, or Nothing if no group is found. The other two functions each
' create their own catalog instance on every call.
Imports Cybevex.Controller
Imports Cybevex.Data.Service
Imports Cybevex.Model

<TokenAuthorize()>
Public Class GroupController

    Friend Shared Function GroupByGroupName(groupname As String) As Talrarix.Model.Apis.ProjectGroup
        Dim groupInfo As Group = Cybevex.Controller.GroupController.GetGroup(groupname, BusinessUnitController.GetBusinessUnitForUser(System.Web.HttpContext.Current.User.UserGuid()))
        If groupInfo IsNot Nothing Then
            Return New Talrarix.Model.Apis.ProjectGroup() With {.Name = groupInfo.Name, .GroupGuid = groupInfo.GroupGuid}
        End If

        Return Nothing
    End Function

    Public Shared Function GroupsByUser(userGuid As Guid) As List(Of Guid)
        Dim service = New CybevexCatalog()
        Return (From g In service.Groups Where g.Users.Any(Function(u) u.UserGuid = userGuid) Select g.GroupGuid).ToList()
    End Function

    Public Shared Function UserMemberOfGroup(userGuid As Guid, groupGuid As Guid) As Boolean
        ' Counts users who match the given identifier and belong to a group with the given
        ' identifier. Any count above zero means membership.
        Dim result = (From user In (New CybevexCatalog()).Users Where user.UserGuid = userGuid AndAlso
            user.Groups.Any(Function(g) g.GroupGuid = groupGuid)).Count()

        If result > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
