Imports System.Security.Principal
Imports System.Web.Http

''' <summary>Produce's asset API for a signed-in user, with the data layer on the SQL Server stand-in (an empty database).</summary>
Public Class AssetApiTests
    Private Shared ReadOnly Api As AssetApiHost = ProduceWebRoot.Host(Of AssetApiHost)(ProduceWebRoot.Copy("AssetWebRoot", GetType(SqlServer.Program)))

    <Fact>
    Public Sub AnAssetTheUsersBusinessUnitDoesNotHoldIsNotFound()
        Assert.Equal("NotFound", Api.GetAssetBinary(Guid.NewGuid()))
    End Sub
End Class

''' <summary>FormHost's application domain, with the user that TokenAuthorize sets for the API (its guid as its name).</summary>
Public Class AssetApiHost
    Inherits FormHost

    ''' <summary>The status that AssetController's GetAssetBinary refuses this asset with, or the length of the bytes it gives.</summary>
    Public Function GetAssetBinary(id As Guid) As String
        Dim http = Request("api/v1/Asset/GetAssetBinary", Nothing, New IO.StringWriter())
        http.User = New GenericPrincipal(New GenericIdentity("a0000000-0000-0000-0000-0000000000a1"), Nothing)
        Try
            Return New AssetController().GetAssetBinary(id).Length.ToString()
        Catch ex As HttpResponseException
            Return ex.Response.StatusCode.ToString()
        End Try
    End Function
End Class
