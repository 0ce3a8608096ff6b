Imports System.Web.Http
Imports System.Net.Http
Imports System.Net
Imports System.IO
Imports System.Web
Imports Cybevex.Controller
Imports System.Convert

''' <summary>
''' Web API controller whose actions each look up the caller's business unit from the current user's
''' guid and limit asset access to that unit.
''' </summary>
<TokenAuthorize>
Public Class AssetController
    Inherits ApiController

    <HttpGet>
    Public Function GetAssetBinary(id As Guid) As Byte()
        ' Only an asset of the user's own business unit is given; any other id is not found.
        Using dr As System.Data.Common.DbDataReader = Cybevex.Dal.DataService.Instance().GetAsset(DbUtils.Conn(), id.ToString())
            ' A missing row and a row whose owner column (index 3) holds another unit both give
            ' the same 404, so a caller can't tell one case from the other; the reader is closed
            ' before storage is opened.
            If Not dr.Read() OrElse DbUtils.ToGuid(dr(3)) <> BusinessUnitController.GetBusinessUnitForUser(HttpContext.Current.User.UserGuid()) Then
                Throw New HttpResponseException(HttpStatusCode.NotFound)
            End If
        End Using
        ' The storage stream is fully copied into memory, so the whole asset is held as one byte
        ' array before it is returned.
        Using strm As Stream = AssetStorageController.GetAsset(id.ToString(), 0)
            Using mem As New MemoryStream()
                strm.CopyTo(mem)
                Return mem.ToArray()
            End Using
        End Using
    End Function

    <HttpGet>
    Public Function GetAssetsForRunID(runId As Guid) As List(Of Talrarix.Model.Apis.Asset)
        Return AssetStorageController.AssetsForRunID(BusinessUnitController.GetBusinessUnitForUser(HttpContext.Current.User.UserGuid()), runId)
    End Function

    Public Function [Post](<FromBody()> data As Talrarix.Model.Apis.AssetUpload) As HttpResponseMessage
        ' FromBase64String throws on malformed or null data before StoreAsset runs, so nothing is
        ' stored for a bad payload.
        AssetStorageController.StoreAsset(BusinessUnitController.GetBusinessUnitForUser(HttpContext.Current.User.UserGuid()), FromBase64String(data.Base64Data), data.RunID, data.AssetID)
        Return New HttpResponseMessage(HttpStatusCode.Created)
    End Function

    <HttpPostOrRedirect()>
    Public Function NewRunIDForAsset(id As Guid, <FromBody()> data As Talrarix.Model.Apis.AssetRunIDCopy) As HttpResponseMessage
        ' The copy happens only when the old run has at least one asset in the caller's unit;
        ' otherwise nothing changes, yet the caller still gets 200 OK.
        If AssetStorageController.AssetsForRunID(BusinessUnitController.GetBusinessUnitForUser(HttpContext.Current.User.UserGuid()), data.OldRunID).Count > 0 Then
            AssetStorageController.NewRunID(data.OldRunID, data.NewRunID)
        End If
        Dim response As New HttpResponseMessage(HttpStatusCode.OK)
        Return response
    End Function
End Class
