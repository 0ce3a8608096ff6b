Imports System.Globalization
Imports System.Resources
Imports System.Web.Compilation

''' <summary>
''' Serves the markup's global resource expressions (&lt;%$ Resources:Strings, Key %&gt;) from Resources.Strings, the
''' resources in bin/App_GlobalResources.dll. That assembly is built beside the web root, not compiled by ASP.NET from
''' an App_GlobalResources folder, so ASP.NET's own provider does not know it. Joined in Web.config (globalization).
''' </summary>
Public Class GlobalResourceProviderFactory
    Inherits ResourceProviderFactory

    Public Overrides Function CreateGlobalResourceProvider(classKey As String) As IResourceProvider
        Return New StringsProvider()
    End Function

    Public Overrides Function CreateLocalResourceProvider(virtualPath As String) As IResourceProvider
        ' The pages have no local resources.
        Return Nothing
    End Function

    Private Class StringsProvider
        Implements IResourceProvider

        Public Function GetObject(resourceKey As String, culture As CultureInfo) As Object Implements IResourceProvider.GetObject
            Return Resources.Strings.ResourceManager.GetObject(resourceKey, culture)
        End Function

        Public ReadOnly Property ResourceReader As IResourceReader Implements IResourceProvider.ResourceReader
            Get
                Return Nothing
            End Get
        End Property
    End Class
End Class
