Imports System.Web.Services
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Talrarix.Model

''' <summary>
''' Summary description for syncService
''' </summary>
<System.Web.Services.WebService(Namespace:="http://webservices.example/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class SyncService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' The steps run in a fixed order: check the destination credentials, start a pull sync, switch
    ''' to source mode, check the source credentials, then run the sync itself. Both users' Guids
    ''' are written into syncProperties before it is passed on.
    ''' </summary>
    <WebMethod()>
    Public Function Sync(syncProperties As Talrarix.Model.Apis.SyncProperties) As Cybevex.Model.Apis.EnvironmentSyncResult
        Dim result As New Cybevex.Model.Apis.EnvironmentSyncResult
        ' Success starts as False, so each early return and each caught exception reports failure
        ' along with a Message.
        result.Success = False

        Try
            Dim formsAuthentication = Cybevex.ExtensionService.ExtensionService.ActiveFormsIdentityExtension

            ' The destination login is checked before InitiatePullSync, so a failed login returns
            ' before any sync state is set.
            If AsyncHelper.RunSync(Function() formsAuthentication.ValidateUserAsync(syncProperties.DestinationUserName, syncProperties.DestinationPassword)) = False Then
                result.Message = "Failed to log into destination environment"
                Return result
            Else
                Dim destinationUser As New Cybevex.Model.User
                destinationUser = UserController.FindUserByUsername(syncProperties.DestinationUserName)
                syncProperties.DestinationUserGuid = destinationUser.UserGuid
            End If

            EnvironmentSyncController.InitiatePullSync()

            ' Change sync to source mode
            EnvironmentSyncController.SetSource()

            ' Source credentials are validated only after SetSource has switched the environment
            ' to source mode.
            If AsyncHelper.RunSync(Function() formsAuthentication.ValidateUserAsync(syncProperties.SourceUserName, syncProperties.SourcePassword)) = False Then
                result.Message = "Failed to log into source environment"
                EnvironmentSyncController.ClearSync()
                Return result
            Else
                Dim sourceUser As New Cybevex.Model.User
                sourceUser = UserController.FindUserByUsername(syncProperties.SourceUserName)
                syncProperties.SourceUserGuid = sourceUser.UserGuid
            End If

            result = EnvironmentSyncController.Sync(syncProperties)

        Catch e As Exception
            ' Exceptions become the result message instead of propagating to the caller as a
            ' fault.
            result.Message = e.Message
        Finally
            ' This runs on every path, including success and both early returns, so sync state is
            ' always cleared afterwards.
            EnvironmentSyncController.ClearSync()
        End Try

        Return result
    End Function

End Class
