' Adds an extension that parses the principal's identity name as the user's Guid.
Imports System.Runtime.CompilerServices
Imports System.Security.Principal

Public Module GenericExtensions
    <Extension()> Public Function UserGuid(ByVal user As IPrincipal) As Guid
        Return New Guid(user.Identity.Name)
    End Function

End Module
