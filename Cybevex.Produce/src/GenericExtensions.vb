''' <summary>
''' Reads the signed-in user's name as a Guid; non-guid names throw.
''' </summary>
Public Module GenericExtensions
  <System.Runtime.CompilerServices.Extension()>
  Public Function UserGuid(ByVal user As System.Security.Principal.IPrincipal) As Guid
    Return New Guid(user.Identity.Name)
  End Function
End Module
