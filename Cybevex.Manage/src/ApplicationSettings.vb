''' <summary>
''' Shared helpers that pages call for resource lookup and app-wide values. TranslateResource turns
''' a free-form term into a resource key and falls back to the term itself. The other members pass
''' straight through to controller lookups for the connection string, the Produce address of the
''' signed-in user's business unit, and a business unit's licence.
''' </summary>
Public Class ApplicationSettings

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, since every member is
    ''' Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function TranslateResource(ByVal term As String) As String
        ' Spaces are dropped and the other separators become underscores, so "Mobile App (iOS)" is
        ' looked up as the key "MobileApp_iOS_".
        Dim safeTerm As String = term
        safeTerm = Replace(safeTerm, " ", "")
        safeTerm = Replace(safeTerm, "(", "_")
        safeTerm = Replace(safeTerm, ")", "_")
        safeTerm = Replace(safeTerm, "|", "_")
        safeTerm = Replace(safeTerm, "-", "_")
        safeTerm = Replace(safeTerm, "/", "_")
        safeTerm = Replace(safeTerm, "\", "_")
        safeTerm = Replace(safeTerm, ":", "_")
        Dim resource As String = Resources.Strings.ResourceManager.GetString(safeTerm)

        ' If the resource is missing or empty, the original term is returned unchanged.
        If Not String.IsNullOrEmpty(resource) Then
            Return resource
        Else
            Return term
        End If
    End Function

    ''' <summary>
    ''' The connection string of the database (ConnectionStrings:DefaultConnection).
    ''' </summary>
    Public Shared ReadOnly Property Conn As String
        Get
            Return Cybevex.Controller.DbUtils.Conn()
        End Get
    End Property

    ''' <summary>
    ''' The same connection string, for SqlConnection.
    ''' </summary>
    Public Shared ReadOnly Property SqlConn As String
        Get
            Return Cybevex.Controller.DbUtils.Conn()
        End Get
    End Property

    ''' <summary>
    ''' The Produce address of the signed-in user's business unit; empty when none is set.
    ''' </summary>
    Public Shared ReadOnly Property ProduceUrl As String
        Get
            Return Cybevex.Controller.GlobalOptionsController.GetProduceUrl(Talrarix.MvcControllers.UserSettings.BusinessUnit)
        End Get
    End Property

    Public Shared Function LicenseV10(businessUnitGuid As Guid) As Model.License
        Return Cybevex.Controller.LicenseController.GetLicense(businessUnitGuid)
    End Function

End Class
