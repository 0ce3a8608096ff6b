Imports System.Web.UI
Imports Cybevex.Common
Imports Cybevex.Common.Functions
Imports Cybevex.Model
Imports Cybevex.Controller

Public Class General

    ''' <summary>
    ''' Gets the current version number of the application
    ''' </summary>
    Public Shared ReadOnly Property GetVersion() As String
        Get
            ' Reads the file version of the assembly file on disk, not the assembly version.
            Return FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).FileVersion
        End Get
    End Property

    Public Shared Function LocaliseGroupName(ByVal name As String) As String
        ' The match is ordinal and case-sensitive, and only these two system group names are
        ' translated.
        If name.Equals("Talrarix Users", StringComparison.Ordinal) Then
            Return Resources.Strings.TalrarixUsers
        ElseIf name.Equals("Mobile App Users", StringComparison.Ordinal) Then
            Return Resources.Strings.MobileAppUsers
        Else
            Return name
        End If
    End Function

    Public Shared Function DisplayName(userGuid As Guid, username As String) As String
        ' Only an empty name triggers the deleted-user lookup. If that lookup finds nothing, the
        ' empty value is returned as given.
        If String.IsNullOrEmpty(username) Then
            Dim deletedUser = UserController.GetDeletedUser(userGuid)
            If deletedUser IsNot Nothing Then
                username = deletedUser.Username
            End If
        End If
        Return username
    End Function

    Shared Function TemporaryUserDisplayName(user As Model.User) As String
        Dim fullnames As String
        Dim item As AddressBookItem
        item = AddressController.GetAddress(user.AddressId)

        ' The order of preference is the address full name, then first and last name, then
        ' username. The email suffix is added only when an address record exists, giving "First
        ' Last - " followed by its email.
        fullnames = ""
        If (item Is Nothing) Then
            fullnames = user.Username
        ElseIf Not String.IsNullOrEmpty(item.FullName) Then
            fullnames = item.FullName
        ElseIf Not String.IsNullOrEmpty(item.FirstName) Then
            fullnames = item.FirstName & " " & item.LastName
        Else
            fullnames = user.Username
        End If

        If item Is Nothing Then
            Return fullnames
        End If

        Return fullnames & " - " & item.EmailAddress
    End Function

    Public Shared Function DisplayName(userGuid As Guid, fullName As String, username As String) As String
        Dim displayUserName = FormatDisplayName(fullName, username, True)

        ' When the formatted name is empty, the deleted user's first and last names are joined
        ' with a space and formatted again.
        If String.IsNullOrEmpty(displayUserName) Then
            Dim deletedUser = UserController.GetDeletedUser(userGuid)
            If deletedUser IsNot Nothing Then
                displayUserName = FormatDisplayName(
                deletedUser.FirstName & " " & deletedUser.LastName, deletedUser.Username, True)
            End If
        End If
        Return displayUserName
    End Function

    Public Shared Function MinimumDate() As DateTime
        ' 1 January 1753 is the earliest value the SQL Server datetime type accepts.
        Return New DateTime(1753, 1, 1)
    End Function

    Public Shared Function GetUsernameText() As String
        ' A configured username label takes priority over the built-in resource text.
        Dim usernameText = GlobalOptionsController.GetUsernameText(False)
        If Not String.IsNullOrEmpty(usernameText) Then
            Return usernameText
        End If

        Return Resources.Strings.Username
    End Function
End Class
