Imports System.Data.Common
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Talrarix.MvcControllers
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.ExtensionService
Imports Cybevex.Model

''' <summary>
''' The attributes publish each WebMethod below as a SOAP operation that follows WS-I Basic Profile
''' 1.1.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://services.cybevex.com/")> <System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class platform
	Inherits System.Web.Services.WebService

       ''' <summary>
       ''' ASMX fills this from the incoming SOAP header on methods marked
       ''' SoapHeader("SessionHeader"). It stays Nothing when the caller sends no header, and
       ''' GetSessionInfo reads the field directly.
       ''' </summary>
       Private m_SessionHeader As SessionHeader
	''' <summary>
	''' The SoapHeader attributes find this member by the string "SessionHeader", so renaming it
	''' breaks header binding.
	''' </summary>
	Public Property SessionHeader() As SessionHeader
		Get
			Return m_SessionHeader
		End Get
		Set(value As SessionHeader)
               m_SessionHeader = value
		End Set
       End Property

       <WebMethod()>
       Public Function Login(userName As String, password As String) As LoginResult
           Dim user As Model.User
           Dim userSession As New UserSession()
           Dim loginResult As New LoginResult()

           ' A caller already signed in through UserSettings skips the credential check, and
           ' userName and password are then ignored.
           If UserSettings.IsLoggedIn Then
               user = UserController.GetUser(UserSettings.UserGuid)
           Else
               ' Otherwise the credentials go to the active forms identity extension, and the
               ' async validation is run synchronously. A False result rejects the login.
               If Common.AsyncHelper.RunSync(Function() ExtensionService.ExtensionService.ActiveFormsIdentityExtension()?.ValidateUserAsync(userName, password)) Then
                   user = UserController.FindUserByUsername(userName)
               Else
                   Throw New ArgumentException("UserName or Password are not valid")
               End If
           End If

           ' Disabled accounts are rejected on both paths, after the user has been identified.
           If user.IsDisabled Then
               Throw New ArgumentException("Account is disabled")
           End If

           ' Each successful login creates a new session record with a crypto-generated guid.
           ' Clients send that guid back as SessionHeader.SessionId, and GetSessionInfo uses it to
           ' look up the session.
           userSession.SessionGuid = GeneralFunctions.GenerateCryptoGuid()
           userSession.UserGuid = user.UserGuid
           userSession.ModifiedDateUtc = DateTime.UtcNow
           UserSessionController.Update(userSession)
           ' The result carries the session id together with both the numeric id and the guid of
           ' the user.
           loginResult.SessionID = userSession.SessionGuid
           loginResult.UserId = user.UserId
           loginResult.UserGuid = user.UserGuid

           Return loginResult
       End Function

       <WebMethod(), SoapHeader("SessionHeader")>
       Public Sub SaveProgress(answerFile As String)
           Dim newProjectLog As ProjectLog

           ' The caller is resolved before anything else, so a missing or unknown session fails
           ' before the answer file is parsed.
           Dim sessionUser = GetSessionInfo()

           Dim answerDoc As New System.Xml.XmlDocument
           Try
               ' The XML is parsed with the secure reader settings. Any parse failure becomes the
               ' same ArgumentException, and the original exception is discarded.
               Using reader = System.Xml.XmlReader.Create(New System.IO.StringReader(answerFile), XmlSettingsHelper.CreateSecureXmlReaderSettings())
                   answerDoc.Load(reader)
               End Using
           Catch
               Throw New ArgumentException("AnswerFile is not a valid xml structure")
           End Try
           ' The TemplateInfo header node is required, because its TemplateGroupId attribute
           ' identifies the project group.
           Dim templateInfoNode = answerDoc.SelectSingleNode("/AnswerFile/HeaderInfo/TemplateInfo")
           If templateInfoNode Is Nothing Then Throw New ArgumentException("Invalid answer file structure")

           Dim templateGroupGuid As Guid = ProjectGroupController.IdToGuid(Convert.ToInt32(templateInfoNode.Attributes("TemplateGroupId").Value))
           ' The answer file's UserId, mapped to a guid, must equal the session user's guid. A
           ' caller can therefore only save a file that names itself; SaveProgressForUser rewrites
           ' this attribute instead.
           Dim answerFileUserGuid As Guid = UserController.IdToGuid(Convert.ToInt32(answerDoc.SelectSingleNode("/AnswerFile/HeaderInfo/UserInfo").Attributes("UserId").Value))
           Dim userGuid As Guid = sessionUser.UserGuid
           If answerFileUserGuid <> userGuid Then Throw New ArgumentException("User does not have permission to use this document")

           ' Beyond ownership, the caller must also have access to the template group the file
           ' belongs to.
           If Not ProjectGroupController.HasAccess(templateGroupGuid, userGuid) Then Throw New ArgumentException("User does not have permission to use this document")

           Dim loginTimeUtc As DateTime?
           ' The helper returns a pair whose Item1 and Item2 become the log's latitude and
           ' longitude. loginTimeUtc is stored with whatever value it has after this call.
           Dim deviceLocation = AnalyticsDeviceLogDataHelper.GetAnalyticsDeviceLogData(loginTimeUtc)

           ' The raw answerFile string is stored exactly as received, not re-serialised from
           ' answerDoc.
           newProjectLog = New ProjectLog() With {
                .LogGuid = Guid.NewGuid(),
                .AnswerFile = answerFile,
                .StartTimeUtc = Date.UtcNow,
                .ProjectGroupGuid = templateGroupGuid,
                .UserGuid = userGuid,
                .LoginTimeUtc = loginTimeUtc,
                .Latitude = deviceLocation.Item1,
                .Longitude = deviceLocation.Item2}
           ' RunSync blocks until the insert finishes, so the log exists before the session is
           ' linked to it.
           Common.AsyncHelper.RunSync(Function() ProjectLogController.InsertAsync(newProjectLog, False))

           ' The new log guid is copied onto the session, which links the session to the latest
           ' saved progress.
           sessionUser.LogGuid = newProjectLog.LogGuid
           ' A caller signed in by cookie has no session record to link the log to.
           If sessionUser.SessionGuid <> Guid.Empty Then UserSessionController.Update(sessionUser)
       End Sub

       ''' <summary>
       ''' Save the progress of the specified project in the specified answerfile for the specified user.
       ''' </summary>
       ''' <param name="userName">The username to save on behalf of</param>
       ''' <param name="answerFile">The answerfile to save</param>
       ''' <returns>The log guid for the saved progress</returns>
       ''' <remarks>The session's user must be able to manage users; the user is looked up in that user's business unit.</remarks>
       <WebMethod(), SoapHeader("SessionHeader")>
       Public Function SaveProgressForUser(userName As String, answerFile As String) As Guid
           Dim newProjectLog As ProjectLog

           ' The caller's data object is loaded by user id so its roles and business unit can be
           ' checked.
           Dim dtoSessionUser As New DataObjects.User("", "")
           dtoSessionUser.Load(UserController.GetUser(GetSessionInfo().UserGuid).UserId(), DataObjects.DataMemberBase.IDTypeEnum.typeUserID)
           ' At least one of the caller's roles must allow managing users; otherwise a
           ' SecurityException is thrown before any input is examined.
           If Not dtoSessionUser.Roles().Cast(Of DataObjects.Role)().Any(Function(r) r.CanManageUsers) Then
               Throw New System.Security.SecurityException("Permission denied to save progress for another user.")
           End If

           Dim answerDoc As New System.Xml.XmlDocument

           ' The lookup is limited to the caller's business unit, so a username from another
           ' business unit is reported as "Invalid user name".
           Dim selectedUser = UserController.FindUserByUsername(dtoSessionUser.BusinessUnitGuid, userName)
           If selectedUser Is Nothing Then Throw New ArgumentException("Invalid user name")

           Try
               Using reader = System.Xml.XmlReader.Create(New System.IO.StringReader(answerFile), XmlSettingsHelper.CreateSecureXmlReaderSettings())
                   answerDoc.Load(reader)
               End Using
           Catch
               Throw New ArgumentException("AnswerFile is not a valid xml structure")
           End Try
           Dim templateInfoNode = answerDoc.SelectSingleNode("/AnswerFile/HeaderInfo/TemplateInfo")
           If templateInfoNode Is Nothing Then Throw New ArgumentException("Invalid answer file structure")

           Dim templateGroupGuid As Guid = ProjectGroupController.IdToGuid(Convert.ToInt32(templateInfoNode.Attributes("TemplateGroupId").Value))
           ' The UserId attribute is overwritten with the target user's id whatever value it held,
           ' so the stored file belongs to that user.
           answerDoc.SelectSingleNode("/AnswerFile/HeaderInfo/UserInfo").Attributes("UserId").Value = selectedUser.UserId.ToString()

           ' Access is checked for the target user, not for the caller.
           If Not ProjectGroupController.HasAccess(templateGroupGuid, selectedUser.UserGuid) Then Throw New ArgumentException("User does not have permission to use this document")

           Dim loginTimeUtc As DateTime?
           Dim deviceLocation = AnalyticsDeviceLogDataHelper.GetAnalyticsDeviceLogData(loginTimeUtc)
           ' Unlike SaveProgress, the stored answer file is the rewritten document
           ' (answerDoc.OuterXml), not the input string.
           newProjectLog = New ProjectLog() With {
               .LogGuid = Guid.NewGuid(),
               .AnswerFile = answerDoc.OuterXml,
               .StartTimeUtc = Date.UtcNow,
               .ProjectGroupGuid = templateGroupGuid,
               .UserGuid = selectedUser.UserGuid,
               .LoginTimeUtc = loginTimeUtc,
               .Latitude = deviceLocation.Item1,
               .Longitude = deviceLocation.Item2}
           Common.AsyncHelper.RunSync(Function() ProjectLogController.InsertAsync(newProjectLog, False))

           ' The log guid is returned to the caller, and no session record is updated here.
           Return newProjectLog.LogGuid
       End Function

	<WebMethod(), SoapHeader("SessionHeader")> _
	Public Function GetPublishedProjects() As PublishedProjectList
		Dim sessionUser = GetSessionInfo()
		Dim publishedProjects As New PublishedProjectList

		' Rows are grouped into folders by Folder_Guid, and a new folder is started only when the
		' guid changes from the previous row. Each folder's rows must therefore be contiguous; a
		' folder whose rows are split, as in A, B, A, appears twice in the result.
		Using reader = ProjectGroupController.GetPublishedProjects(sessionUser.UserGuid)
               Dim folder As PublishedProjectList.Folder = Nothing
               Dim lastFolderId As Guid = Guid.Empty
               While reader.Read()
                   ' A new folder starts on the first row or whenever Folder_Guid differs from the
                   ' last one. Rows whose Folder_Guid is Guid.Empty keep lastFolderId empty, so
                   ' each such row becomes its own folder.
                   If (lastFolderId = Guid.Empty OrElse lastFolderId <> CType(reader("Folder_Guid"), Guid)) Then
                       ' The previous folder is completed before a new one replaces it.
                       If folder IsNot Nothing Then
                           publishedProjects.Folders.Add(folder)
                       End If

                       folder = New PublishedProjectList.Folder()
                       folder.Id = reader("Folder_Guid")
                       folder.Name = reader("Folder_Name").ToString
                   End If

                   Dim project As New PublishedProjectList.Project()
                   project.TemplateGroupId = reader("Template_Group_Id")
                   project.Name = reader("Project_Name").ToString
                   project.TemplateGroupGuid = New Guid(reader("Template_Group_Guid").ToString)

                   folder.Projects.Add(project)

                   ' The current folder's guid is remembered for comparison with the next row.
                   lastFolderId = folder.Id
               End While

               ' The last folder is never flushed inside the loop, so it is added here. An empty
               ' reader returns a list with no folders.
               If Not folder Is Nothing Then
                   publishedProjects.Folders.Add(folder)
               End If
           End Using

		Return publishedProjects
	End Function

	<WebMethod(), SoapHeader("SessionHeader")> _
	Public Function GetAnswerFile(templateGroupId As Integer) As String
		Dim sessionUser = GetSessionInfo()

		' The numeric template group id is mapped to its guid, and access is checked before a
		' wizard session is built.
		Dim templateGroupGuid As Guid = ProjectGroupController.IdToGuid(templateGroupId)
           If Not ProjectGroupController.HasAccess(templateGroupGuid, sessionUser.UserGuid) Then Throw New ArgumentException("User does not have permission to use this document")

           ' The wizard session is built for the caller's user, business unit and tenant key, and
           ' the template group selects the project.
           Dim wizard As New QAWizard.WizardSession(New QAWizard.WizardLoadProperties() With {
                                    .UserGuid = sessionUser.UserGuid,
                                    .UserId = sessionUser.UserId,
                                    .BusinessUnitGuid = sessionUser.BusinessUnitGuid,
                                    .ProjectGroupGuid = templateGroupGuid,
                                    .TenantKey = (BusinessUnitController.GetTenantKey(sessionUser.BusinessUnitGuid)),
                                    .PublishedBy = Date.MaxValue
                                 })
           ' The wizard state is returned serialised as a string through WizardToString(True).
           Return wizard.WizardToString(True)
       End Function

	<WebMethod(), SoapHeader("SessionHeader")> _
	Public Function SyncUser(userInfo As Model.User, groups() As Guid) As LoginResult
		Dim sessionUser = GetSessionInfo()
		Dim dtoNewUser As New DataObjects.User("", "")
		Dim dtoUpdateUser As New DataObjects.User("", "")
		Dim address As New AddressBookItem()
		Dim adminUser As Boolean = False

		' The caller must hold a role with CanManageUsers, the same rule that SaveProgressForUser
		' applies.
		dtoNewUser.Load(UserController.GetUser(sessionUser.UserGuid).UserId(), DataObjects.DataMemberBase.IDTypeEnum.typeUserID)
		For Each r As DataObjects.Role In dtoNewUser.Roles()
			If r.CanManageUsers Then
				adminUser = True
				Exit For
			End If
		Next
		If Not adminUser Then
			Throw New System.Security.SecurityException("Permission denied to create new user.")
		End If

		' The user being created or updated is always placed in the caller's business unit,
		' overriding any business unit that userInfo carried.
		userInfo.BusinessUnitGuid = dtoNewUser.BusinessUnitGuid()

		' Validate the user details
		If String.IsNullOrEmpty(userInfo.Username) Then
			Throw New ArgumentException("User name can not be null.")
		End If

		' A UserId of 0 marks a new user, and only a new user must supply a password.
		If String.IsNullOrEmpty(userInfo.Password) And userInfo.UserId = 0 Then
			Throw New ArgumentException("Password can not be null for a new user.")
		End If

		' The uniqueness check passes the user's own id, so an existing user may keep its current
		' username.
		If Not UserController.ConfirmUniqueUsername(userInfo.Username, userInfo.UserId) Then
			Throw New ArgumentException($"Username ""{userInfo.Username}"" is already in use.")
		End If

		' An existing user must already belong to the caller's business unit. Its current address
		' is loaded so that the fields below update that record; a new user starts from an empty
		' AddressBookItem.
		If userInfo.UserId <> 0 Then
			'Update user information
			dtoUpdateUser.Load(userInfo.UserId, DataObjects.DataMemberBase.IDTypeEnum.typeUserID)
			If dtoUpdateUser.BusinessUnitGuid <> userInfo.BusinessUnitGuid Then
				Throw New System.Security.SecurityException("Permission denied to update this user.")
			End If
			address = AddressController.GetUserAddress(userInfo.UserId)
		End If

		address.EmailAddress = userInfo.AddressDetails.Email
		address.FaxNumber = userInfo.AddressDetails.FaxNumber
		address.FirstName = userInfo.AddressDetails.FirstName
		address.LastName = userInfo.AddressDetails.LastName
		' Parts are joined with single spaces and then trimmed, so Prefix "Dr", FirstName "Ann"
		' and LastName "Lee" give "Dr Ann Lee". An empty prefix gives "Ann Lee", while an empty
		' first name leaves an inner double space: "Dr  Lee".
		address.FullName = $"{userInfo.AddressDetails.Prefix} {userInfo.AddressDetails.FirstName} {userInfo.AddressDetails.LastName}".Trim()
		address.Organisation = userInfo.AddressDetails.Organisation
		address.PhoneNumber = userInfo.AddressDetails.PhoneNumber
		address.PostalAddress.Address1 = userInfo.AddressDetails.Address1
		address.PostalAddress.Address2 = userInfo.AddressDetails.Address2
		address.PostalAddress.Country = userInfo.AddressDetails.Country
		address.PostalAddress.Postcode = userInfo.AddressDetails.Postcode
		address.PostalAddress.State = userInfo.AddressDetails.State
		address.PostalAddress.Suburb = userInfo.AddressDetails.Suburb
		address.Prefix = userInfo.AddressDetails.Prefix
		address.Title = userInfo.AddressDetails.JobTitle
		' The address is saved first so that its AddressId can be linked to the user record.
		AddressController.Update(address)

		dtoUpdateUser.AddressId = address.AddressId
		' For a new user the data object was never loaded, so it holds only the values assigned
		' here, with ID 0.
		dtoUpdateUser.ID = userInfo.UserId()
		dtoUpdateUser.BusinessUnitGuid = userInfo.BusinessUnitGuid
		dtoUpdateUser.ChangePassword = userInfo.ChangePassword()
		dtoUpdateUser.Culture = userInfo.Culture()
		' A blank password leaves the loaded user's existing password unchanged.
		If Not String.IsNullOrEmpty(userInfo.Password) Then
			dtoUpdateUser.Password() = userInfo.Password()
		End If
		dtoUpdateUser.UserGuid = userInfo.UserGuid()
		dtoUpdateUser.Username = userInfo.Username()
		dtoUpdateUser.WinNTUser = False
		dtoUpdateUser.SelectedTheme = userInfo.SelectedTheme

		Dim licenseRestricted As Boolean
		' Update reports through licenseRestricted whether the user licence limit blocked the
		' save, and that case is turned into an exception.
		dtoUpdateUser.Update(licenseRestricted)
		If licenseRestricted Then
			Throw New ApplicationException("User license exceeded. New user not created.")
		End If

		' Passing Nothing for groups leaves memberships untouched. An empty array unsubscribes the
		' user from every current group and subscribes it to none.
		If groups IsNot Nothing Then
			Dim found As Boolean

			' In the first pass, every current membership whose group guid is missing from groups
			' is unsubscribed.
			For Each ug As DataObjects.UserGroup In dtoUpdateUser.UserGroups
				For Each g As Guid In groups
					If ug.GroupGuid = g Then
						found = True
						Exit For
					End If
				Next

				If Not found Then
					dtoUpdateUser.UnsubscribeUserGroup(ug.ID)
				End If

				' found must be reset for each membership, or one match would keep every later
				' group.
				found = False
			Next

			' In the second pass, each listed group that exists and is not an admin group is
			' subscribed. Unknown guids are skipped silently, and admin groups are never added
			' here, although admin memberships already held and still listed survive the first
			' pass.
			For Each g As Guid In groups
                   Dim group = Controller.GroupController.GetGroup(g)
                   If group IsNot Nothing AndAlso Not IsAdminGroup(group, userInfo.BusinessUnitGuid) Then
                       dtoUpdateUser.SubscribeUserGroup(group.GroupId(), False)
                   End If
               Next
		End If

		' The guid and id are read back from the data object after Update, so a new user's
		' assigned values are returned.
		Return New LoginResult() With {.UserGuid = dtoUpdateUser.UserGuid, .UserId = dtoUpdateUser.ID}
	End Function

       ''' <summary>
       ''' A group is admin when any of its roles matches, by guid, a role in the business unit's
       ''' role list that has IsAdmin set. Roles missing from that list are ignored.
       ''' </summary>
       Private Function IsAdminGroup(group As Group, businessUnitGuid As Guid) As Boolean
           Dim groups As New DataObjects.Roles("", "")
           ' The role list is loaded on every call, so SyncUser loads it once for each listed
           ' group.
           groups.Load(businessUnitGuid, "", False)

           For Each role In group.Roles
               For Each r As DataObjects.Role In groups
                   If role.RoleGuid = r.RoleGuid Then
                       If r.IsAdmin Then
                           Return True
                       End If
                       ' Role guids are compared only up to the first match, so later entries with
                       ' the same guid are never examined.
                       Exit For
                   End If
               Next
           Next

           Return False
       End Function

       <WebMethod(), SoapHeader("SessionHeader")> _
	Public Function GetAnswerFiles() As List(Of AnswerFile)
		' Only answer files for the session user are returned.
		Return Controller.AnswerFileController.GetAnswerFiles(GetSessionInfo().UserGuid).ToList()
	End Function

	<WebMethod(), SoapHeader("SessionHeader")> _
	Public Function GetInProgressAnswerFiles() As List(Of AnswerFile)
		Return Controller.AnswerFileController.GetInProgressAnswerFiles(GetSessionInfo().UserGuid).ToList()
	End Function

	<WebMethod(), SoapHeader("SessionHeader")> _
	Public Function GetUserAnswerFile(answerFileId As Integer) As AnswerFile
		Dim sessionUser = GetSessionInfo()
		' The answer file is fetched within the tenant of the caller's business unit. A missing
		' file returns Nothing, and a file owned by another user raises
		' UnauthorizedAccessException.
		Dim answerFile = Controller.AnswerFileController.GetAnswerFile(answerFileId, BusinessUnitController.GetTenantKey(sessionUser.BusinessUnitGuid))

		If answerFile Is Nothing Then
			Return Nothing
		Else
			If answerFile.UserGuid <> sessionUser.UserGuid Then
				Throw New UnauthorizedAccessException("User does not have access to this answer file")
			End If
			Return answerFile
		End If
	End Function

	Private Function GetSessionInfo() As UserSession
		Dim userSession = New UserSession()
           ' Without a SOAP header, a caller signed in through UserSettings gets a session built
           ' from its settings, and SessionGuid is not set. SaveProgress relies on this to skip
           ' updating the session record.
           If (m_SessionHeader Is Nothing) AndAlso UserSettings.IsLoggedIn Then
               userSession.UserGuid = UserSettings.UserGuid
               userSession.UserId = UserSettings.UserId
               userSession.BusinessUnitGuid = UserSettings.BusinessUnit
           Else
               ' A request with neither a header nor a signed-in user is rejected.
               If m_SessionHeader Is Nothing Then
                   Throw New ArgumentException("Invalid session id")
               Else
                   ' When a header is present it takes precedence over any cookie login. A session
                   ' record whose UserGuid is empty is treated as invalid.
                   userSession = UserSessionController.GetUserSession(m_SessionHeader.SessionId)
                   If userSession.UserGuid = Guid.Empty Then
                       Throw New ArgumentException("Invalid session id")
                   End If
               End If
           End If

		Return userSession
	End Function

       Private Function AuthMode() As String
           Dim authSection As System.Web.Configuration.AuthenticationSection = System.Configuration.ConfigurationManager.GetSection("system.web/authentication")

           ' Only Windows authentication yields "windows"; every other mode yields "forms".
           If (authSection.Mode() = System.Web.Configuration.AuthenticationMode.Windows) Then
               Return "windows"
           Else
               Return "forms"
           End If
       End Function


       Private Function GetUserName() As String
           Dim username As String = System.Web.HttpContext.Current.Request.ServerVariables.Item("LOGON_USER")
           If (username.Length > 0) Then
               ' The domain prefix is removed, so "DOMAIN\ann" gives "ann". Without a backslash,
               ' IndexOf returns -1 and the whole name is kept; an empty LOGON_USER gives "".
               Return username.Substring(username.IndexOf("\"c) + 1)
           Else
               Return ""
           End If
       End Function
End Class
