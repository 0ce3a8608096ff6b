' Returns all custom question types. When checkLicence is set, it drops those tied to a module
' that the caller's business unit is not licensed for.
Imports System.Web
Imports System.Web.Http
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class CustomQuestionTypesController
    Inherits ApiController

    Public Function [Get](ByVal checkLicence As Boolean) As List(Of CustomQuestionType)
        Dim businessUnitID As Guid = BusinessUnitController.GetBusinessUnitForUser(HttpContext.Current.User.UserGuid)

        Dim questiontypes As List(Of CustomQuestionType) = CustomQuestionController.GetCustomQuestionTypes()

        If checkLicence Then
            ' Walks backwards so that RemoveAt does not shift items not yet checked; types with an
            ' empty module id are always kept.
            For i As Integer = questiontypes.Count - 1 To 0 Step -1
                Dim moduleId As String = questiontypes(i).ModuleId
                If Not String.IsNullOrEmpty(moduleId) AndAlso
                    Not LicenseController.HasModule(businessUnitID, moduleId) Then
                    questiontypes.RemoveAt(i)
                End If
            Next
        End If

        Return questiontypes
    End Function
End Class
