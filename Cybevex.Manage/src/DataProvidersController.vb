' Web API GET endpoint that lists every registered datasource by its key name and flags whether
' each one can query provided data.
Imports System.Web.Http
Imports Cybevex.ExtensionService
Imports Cybevex.Model

<DesignPermissions>
Public Class DataProvidersController
    Inherits ApiController

    Public Function [Get]() As DataProviderCollection
        Dim result = New DataProviderCollection()
        For Each connnector In ExtensionService.ExtensionService.GetDatasources()
            Dim provider = New DataProvider()
            provider.ProviderName = connnector.Key
            ' Support for provided data is decided only by whether the datasource instance
            ' implements IQueryProvidedData.
            provider.SupportsProvidedData = TypeOf connnector.Value Is Extension.Datasource.IQueryProvidedData
            result.Add(provider)
        Next

        Return result
    End Function

End Class
