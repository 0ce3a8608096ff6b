' Runs in the OWIN pipeline after authentication and decides for each request whether to sign
' someone in, redirect, or pass the request on. Invoke takes the System.Web HttpContextWrapper
' from the OWIN environment and follows one of three paths. A one-time SessionID in the query
' signs that session's user in, and Redirect picks a wizard or launch URL, rebuilding part of the
' query through GetQueryString. An authenticated request has its logged-out cookie checked and any
' "b/<number>" URL segment matched against the IxBUIdentifier cookie and stripped. An anonymous
' page request resolves a business unit and is sent to SAML login or temporary login, or signed in
' as the guest user. Any request that is not redirected or stopped goes on to the next middleware.
Imports System.Net
Imports System.Threading.Tasks
Imports Cybevex.Auth
Imports Cybevex.Common.Extensions
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Cybevex.ViewModel.Core
Imports Talrarix.MvcControllers
Imports Microsoft.Owin
Imports System.Web
Imports Cybevex.Data.Service

Public Class TalrarixPostAuthMiddleware
    Inherits OwinMiddleware
    Public Sub New([next] As OwinMiddleware)
        MyBase.New([next])
    End Sub

    ''' <summary>
    ''' TemplateGroupGuid wins over id. The id is used only when it is 36 characters long, the
    ''' length of a hyphenated Guid string. A value that is present but not a Guid makes the Guid
    ''' constructor throw a FormatException. Guid.Empty tells the guest check in Invoke that no
    ''' group was requested.
    ''' </summary>
    Private Function GetProjectGroupGuid(ByVal listenerContext As HttpContextWrapper) As Guid
        Dim group As Guid
        ' A missing key gives Nothing, which VB string comparison treats as equal to "", so absent
        ' and empty values both fall through.
        If listenerContext.Request.QueryString("TemplateGroupGuid") <> "" Then
            group = New Guid(listenerContext.Request.QueryString("TemplateGroupGuid"))
        ElseIf Not String.IsNullOrEmpty(listenerContext.Request.QueryString("id")) AndAlso listenerContext.Request.QueryString("id").Length = 36 Then
            group = New Guid(listenerContext.Request.QueryString("id"))
        Else
            group = Guid.Empty
        End If
        Return group
    End Function

    ''' <summary>
    ''' Picks the first target that applies, in this order: a positive answer file id, an
    ''' AnswerFileGuid in the query, a log guid on the session, a TemplateGroupGuid, a "/launch"
    ''' URL, an id, a Guid after "/wizard/", and finally the default page. The first three mark the
    ''' wizard as in progress.
    ''' </summary>
    Private Sub Redirect(ByVal listenerContext As HttpContextWrapper, ByVal answerFileId As Integer, sessionInfo As UserSession)
        If answerFileId > 0 Then
            Dim answerFile = Controller.AnswerFileController.GetAnswerFileNoXml(answerFileId)
            ' False drops AnswerFileID and AnswerFileGuid from the copied query, because the
            ' chosen id is added explicitly here. For example, answerFileId 42 with
            ' ?portal=x&AnswerFileID=7 gives "...?InProgress=1&AnswerFileID=42&portal=x".
            listenerContext.Response.Redirect("~/wizard/" & HttpUtility.UrlPathEncode(answerFile.ProjectGroupGuid.ToString) & "/?InProgress=1&AnswerFileID=" & HttpUtility.UrlEncode(answerFileId.ToString) & "&" & GetQueryString(listenerContext.Request, False))
        ElseIf listenerContext.Request.QueryString("AnswerFileGuid") <> "" Then
            'Detect AnswerFileGuid
            Dim answerFile = Controller.AnswerFileController.GetAnswerFile(New Guid(listenerContext.Request.QueryString("AnswerFileGuid")), BusinessUnitController.GetBusinessUnit(sessionInfo.BusinessUnitGuid).TenantKey)
            ' The answer file is looked up under the tenant of the session's business unit. The
            ' copied query keeps AnswerFileGuid and any AnswerFileID.
            listenerContext.Response.Redirect("~/wizard/" & HttpUtility.UrlPathEncode(answerFile.ProjectGroupGuid.ToString) & "/?InProgress=1&" & GetQueryString(listenerContext.Request))
        ElseIf sessionInfo.LogGuid <> Guid.Empty Then
            'Detect LogGid
            Dim projectLog = ProjectLogController.GetProjectLog(sessionInfo.LogGuid, BusinessUnitController.GetBusinessUnit(sessionInfo.BusinessUnitGuid).TenantKey)

            ' The log guid comes from the stored session, not from the request.
            listenerContext.Response.Redirect("~/wizard/" & HttpUtility.UrlPathEncode(projectLog.ProjectGroupGuid.ToString) & "/?InProgress=1&LogGuid=" & HttpUtility.UrlEncode(sessionInfo.LogGuid.ToString) & "&" & GetQueryString(listenerContext.Request))
            'Detect Launch Task as handled by v9 web
        ElseIf listenerContext.Request.QueryString("TemplateGroupGuid") <> "" Then
            ' The template group value is path-encoded but not parsed, so any string is accepted
            ' here.
            listenerContext.Response.Redirect("~/wizard/" & HttpUtility.UrlPathEncode(listenerContext.Request.QueryString("TemplateGroupGuid")) & "/?" & GetQueryString(listenerContext.Request))
        ElseIf listenerContext.Request.RawUrl.ContainsIgnoreCase("/launch") Then
            ' Url.Query already starts with "?", so the original query is forwarded unchanged
            ' rather than filtered.
            listenerContext.Response.Redirect("~/Launch" & listenerContext.Request.Url.Query)
        ElseIf listenerContext.Request.QueryString("id") <> "" Then
            'Maybe we are using the shortened form
            listenerContext.Response.Redirect("~/wizard/" & HttpUtility.UrlPathEncode(listenerContext.Request.QueryString("id")) & "/?" & GetQueryString(listenerContext.Request))
        ElseIf listenerContext.Request.RawUrl.ContainsIgnoreCase("/wizard/") Then
            'Try and use project group guid in url
            Dim group = listenerContext.Request.RawUrl.Substring(listenerContext.Request.RawUrl.IndexOf("/wizard/", StringComparison.OrdinalIgnoreCase) + 8, 36)
            ' group is the 36 characters right after "/wizard/", which is 8 characters long and
            ' explains the offset. Fewer than 36 remaining characters make Substring throw.
            listenerContext.Response.Redirect("~/wizard/" & HttpUtility.UrlPathEncode(group) & "/?" & GetQueryString(listenerContext.Request))
        Else
            ' Reached only when none of the session or query markers above are present.
            ApplicationSettings.RedirectToDefault()
        End If

    End Sub

    ''' <summary>
    ''' Copies only eight known parameters. Each one is written as "&amp;name=value" with the value
    ''' URL-encoded, and only when it is non-empty. Request.QueryString lookups ignore case, so
    ''' "Wizardmode" also matches "WizardMode", which is the spelling written out.
    ''' </summary>
    Private Function GetQueryString(ByVal request As HttpRequestBase, Optional ByVal includeAnswerFileIds As Boolean = True) As String
        Dim portal = request.QueryString("portal")
        Dim portalSave = request.QueryString("portalsave")
        Dim wizardMode = request.QueryString("Wizardmode")
        Dim answerFileId = request.QueryString("AnswerFileID")
        Dim answerFileGuid = request.QueryString("AnswerFileGuid")
        Dim workflow = request.QueryString("WorkflowId")
        Dim readMode = request.QueryString("ReadMode")
        Dim language = request.QueryString("Lang")

        ' IIf evaluates both branches and returns Object. The concatenation still produces a
        ' String because every part is a string.
        Dim answer As String = IIf(String.IsNullOrEmpty(portal), "", "&portal=" & HttpUtility.UrlEncode(portal)) &
            IIf(String.IsNullOrEmpty(portalSave), "", "&portalsave=" & HttpUtility.UrlEncode(portalSave)) &
            IIf(String.IsNullOrEmpty(wizardMode), "", "&WizardMode=" & HttpUtility.UrlEncode(wizardMode)) &
            IIf(Not includeAnswerFileIds OrElse String.IsNullOrEmpty(answerFileId), "", "&AnswerFileID=" & HttpUtility.UrlEncode(answerFileId)) &
            IIf(Not includeAnswerFileIds OrElse String.IsNullOrEmpty(answerFileGuid), "", "&AnswerFileGuid=" & HttpUtility.UrlEncode(answerFileGuid)) &
            IIf(String.IsNullOrEmpty(workflow), "", "&WorkflowId=" & HttpUtility.UrlEncode(workflow)) &
            IIf(String.IsNullOrEmpty(readMode), "", "&ReadMode=" & HttpUtility.UrlEncode(readMode)) &
            IIf(String.IsNullOrEmpty(language), "", "&Lang=" & HttpUtility.UrlEncode(language))

        ' No copied parameters gives an empty result, not a lone "&".
        If String.IsNullOrEmpty(answer) Then Return ""
        ' Drops the leading "&". For example, "&portal=a&Lang=en" becomes "portal=a&Lang=en".
        Return answer.Substring(1)
    End Function

    ''' <summary>
    ''' Returns without calling the next middleware after every redirect and after the 401. All
    ''' other requests fall through to the call at the end.
    ''' </summary>
    Public Overrides Async Function Invoke(context As IOwinContext) As Task

        ' DirectCast throws if the host has not stored an HttpContextWrapper under this key.
        Dim listenerContext As HttpContextWrapper = DirectCast(context.Environment("System.Web.HttpContextBase"), HttpContextWrapper)

        If listenerContext.Request.QueryString("SessionID") <> "" Then

            ' The stored session is read and then deleted at once, so a SessionID can be used for
            ' only one login. A value that is not a Guid throws here.
            Dim sessionInfo = UserSessionController.GetUserSession(New Guid(listenerContext.Request.QueryString("SessionID")))
            UserSessionController.Delete(New Guid(listenerContext.Request.QueryString("SessionID")))

            ' An empty user guid means the session carries no user to log on as.
            If sessionInfo.UserGuid <> Guid.Empty Then
                'Logon As user
                Dim answerFileId = sessionInfo.AnswerFileId
                ' A requested AnswerFileID replaces the session's answer file only when it is
                ' numeric, positive and owned by the session's user. For example, session answer
                ' 10 with AnswerFileId=25 owned by another user stays 10.
                If Not String.IsNullOrEmpty(listenerContext.Request.QueryString("AnswerFileID")) AndAlso IsNumeric(listenerContext.Request.QueryString("AnswerFileId")) Then
                    Dim requestedAnswerFileId As Integer
                    ' TryParse also rejects values that IsNumeric accepts but Integer cannot hold,
                    ' such as "1e3" or "99999999999".
                    If Integer.TryParse(listenerContext.Request.QueryString("AnswerFileId"), requestedAnswerFileId) AndAlso requestedAnswerFileId > 0 Then
                        Dim answerOwner = Controller.AnswerFileController.GetUserFromAnswer(requestedAnswerFileId)
                        If answerOwner.Item1 = sessionInfo.UserGuid Then
                            answerFileId = requestedAnswerFileId
                        End If
                    End If
                End If

                Dim user = UserController.GetUser(sessionInfo.UserGuid)
                ' Set before SignIn so that the signed-in user carries the chosen answer file.
                user.CurrentAnswerFileId = answerFileId

                Auth.SessionProperties.SignIn(user, True, ApplicationSettings.LocationApiUrl)

                AuditLogger.LogEvent(sessionInfo.UserGuid, "SessionId Login - " & AuditLogger.AppName, "SessionID=" & sessionInfo.SessionGuid.ToString)
                ' The return below keeps this response from also reaching the next middleware.
                Redirect(listenerContext, answerFileId, sessionInfo)
                Return
            End If

            ' Reached when the session has no user. The failure is logged only for unauthenticated
            ' requests, and the request continues into the checks below.
            If Not listenerContext.Request.IsAuthenticated Then
                AuditLogger.LogEvent(sessionInfo.UserGuid, "SessionId Login Failed - " & AuditLogger.AppName, "SessionID=" & listenerContext.Request.QueryString("SessionID"))

            End If
        End If

        If listenerContext.Request.IsAuthenticated Then

            ' Sanity check the cookie
            Dim sessionCookie = listenerContext.Request.Cookies(SessionProperties.CookieName())
            ' A cookie whose session is marked logged out ends the request with 401, even though
            ' the authentication layer accepted it.
            If sessionCookie IsNot Nothing AndAlso UserSessionController.SessionLoggedOut(sessionCookie.Value) Then
                listenerContext.Response.StatusCode = 401
                Return
            End If

            'Redirect to ensure BUIdentifier is in the url
            Dim urlSegments = listenerContext.Request.Url.Segments.ToList
            ' Url.Segments keeps trailing slashes, so "/b/12/wizard/x" yields "/", "b/", "12/",
            ' "wizard/", "x". This is why the marker is "b/".
            If urlSegments.Contains("b/") Then
                Dim buIndex = urlSegments.IndexOf("b/")

                ' Removing the last character turns "12/" into "12" before the numeric test.
                ' Without a numeric segment after "b/", the URL is left alone.
                If urlSegments.Count > buIndex + 1 AndAlso IsNumeric(urlSegments(buIndex + 1).Substring(0, urlSegments(buIndex + 1).Length - 1)) Then
                    Dim segment = urlSegments(buIndex + 1)
                    If segment.EndsWith("/") Then
                        segment = segment.Substring(0, segment.Length - 1)
                    End If
                    ' A business unit number that differs from the cookie either switches a
                    ' temporary user's cookie or logs the user off. With no cookie, the segment is
                    ' simply stripped below.
                    If listenerContext.Request.Cookies("IxBUIdentifier") IsNot Nothing AndAlso Not String.Equals(segment, listenerContext.Request.Cookies("IxBUIdentifier").Value) Then
                        'Redirect to proper url
                        If listenerContext.Request.QueryString IsNot Nothing Then
                            ' Integer.Parse throws if AnswerFileId is present but not an integer.
                            If listenerContext.Request.QueryString("AnswerFileId") <> "" Then
                                'Determine if valid BU for the logged on user
                                Dim setBU = Controller.AnswerFileController.GetUserFromAnswer(Integer.Parse(listenerContext.Request.QueryString("AnswerFileId")))
                                Dim user = UserController.GetUser(setBU.Item1)
                                ' For a temporary user who owns the answer file, the cookie is
                                ' reset to the owner's business unit instead of logging off.
                                If user IsNot Nothing AndAlso user.IsTemporaryUser Then
                                    'LogOff temp user that they hit production url
                                    Dim identify = BusinessUnitController.GetBusinessUnit(setBU.Item2).IdentifyBusinessUnit
                                    Dim talrarixBU As New HttpCookie("IxBUIdentifier", identify.ToString)
                                    talrarixBU.Path = "/"
                                    talrarixBU.Expires = DateTime.UtcNow.AddMonths(2)
                                    talrarixBU.HttpOnly = True
                                    listenerContext.Response.Cookies.Add(talrarixBU)

                                    ' The "b/" segments have not been removed yet, so this
                                    ' redirect keeps the business unit in the path. The request
                                    ' then passes through this check again with the new cookie.
                                    Dim url = String.Join("", urlSegments) & "?" & listenerContext.Request.QueryString.ToString
                                    listenerContext.Response.Redirect(url)
                                    Return
                                End If
                            End If
                        End If

                        ' A blank cookie with a past expiry makes the browser delete
                        ' IxBUIdentifier before the LogOff page is shown.
                        Dim talrarixAuth As New HttpCookie("IxBUIdentifier")
                        talrarixAuth.HttpOnly = True
                        talrarixAuth.Expires = DateTime.Now.AddDays(-1)
                        listenerContext.Response.Cookies.Add(talrarixAuth)
                        ' ReturnUrl keeps the raw URL, including the business unit segment, so the
                        ' user can come back to it after logging off.
                        listenerContext.Response.Redirect("~/Account/LogOff?ReturnUrl=" & listenerContext.Server.UrlEncode(listenerContext.Request.RawUrl))
                        Exit Function
                    End If
                    ' Both calls use the same index, because removing "b/" shifts the number into
                    ' its place. For example, "/", "b/", "12/", "wizard/" becomes "/", "wizard/".
                    urlSegments.RemoveAt(buIndex)
                    urlSegments.RemoveAt(buIndex)
                    Dim genUrl = String.Join("", urlSegments)
                    If listenerContext.Request.QueryString IsNot Nothing Then
                        ' A "?" is appended even when the query has no parameters.
                        genUrl = genUrl & "?" & listenerContext.Request.QueryString.ToString
                    End If
                    listenerContext.Response.Redirect(genUrl)
                    Return
                End If
            End If

        Else

            Dim redirectUrl As String = String.Empty
            ' Web service (.asmx) calls, "/api/" paths and requests that carry a TempId cookie
            ' skip the anonymous handling and go straight to the next middleware.
            If Not listenerContext.Request.Path.EndsWith(".asmx", StringComparison.OrdinalIgnoreCase) AndAlso
                listenerContext.Request.Path.IndexOf("/api/", StringComparison.OrdinalIgnoreCase) = -1 AndAlso listenerContext.Request.Cookies("TempId") Is Nothing Then

                Dim shouldRedirect As Boolean = False
                Dim bu As BusinessUnit = Nothing
                Dim entity As New CybevexCatalog

                Dim urlSegments = listenerContext.Request.Url.Segments.ToList
                Dim buID As Integer = 0
                ' A "b/" segment always sets shouldRedirect, so the page is reloaded without the
                ' segment after the business unit is stored in the cookie.
                If urlSegments.Contains("b/") Then
                    Dim buIndex = urlSegments.IndexOf("b/")
                    Dim segment = urlSegments(buIndex + 1)
                    Dim buString As String = ""
                    shouldRedirect = True

                    If segment.EndsWith("/") Then
                        buString = segment.Substring(0, segment.Length - 1)
                        ' A failed parse leaves buID at 0, which is then written to the cookie and
                        ' used to identify the business unit.
                        If Integer.TryParse(buString, buID) Then
                        End If
                    Else
                        ' Takes the whole segment, since it has no trailing slash to strip.
                        buString = segment.Substring(0, segment.Length)
                        If Integer.TryParse(buString, buID) Then
                        End If
                    End If

                    ' Same double removal as in the authenticated branch: "b/" first, then the
                    ' number that moved into its index.
                    urlSegments.RemoveAt(buIndex)
                    urlSegments.RemoveAt(buIndex)

                    Dim talrarixBU As New HttpCookie("IxBUIdentifier", buID.ToString)
                    talrarixBU.Path = "/"
                    talrarixBU.Expires = DateTime.UtcNow.AddMonths(2)
                    talrarixBU.HttpOnly = True
                    listenerContext.Response.Cookies.Add(talrarixBU)
                    bu = BusinessUnitController.IdentifyBusinessUnit(buID)
                ElseIf entity.BusinessUnits.Count = 1 Then
                    'Automatically redirect as no need to see landing page
                    bu = entity.BusinessUnits.First
                    buID = bu.IdentifyBusinessUnit
                End If
                ' Only the path is kept here. The query is appended below, unless the SAML
                ' redirect returns first.
                redirectUrl = String.Join("", urlSegments)

                If bu IsNot Nothing AndAlso bu.SamlEnabled Then
                    ' The SAML login returns to the original raw URL, which still contains any
                    ' "b/" segment.
                    redirectUrl = GlobalOptionsController.GetProduceUrl(bu.BusinessUnitGuid, False) & "Account/SamlLogin?BusinessUnitGuid=" &
                                        HttpUtility.UrlEncode(bu.BusinessUnitGuid.ToString) &
                                        "&ReturnUrl=" & HttpUtility.UrlEncode(listenerContext.Request.RawUrl)
                    listenerContext.Response.Redirect(redirectUrl)
                    Return
                End If

                If listenerContext.Request.QueryString IsNot Nothing Then
                    redirectUrl = redirectUrl & "?" & listenerContext.Request.QueryString.ToString
                    ' An answer file owned by a temporary user sends the request to temporary
                    ' login on that user's business unit. This replaces the stripped URL and
                    ' forces a redirect.
                    If listenerContext.Request.QueryString("AnswerFileId") <> "" Then
                        'Check AnswerFileId for BU ownership.
                        Dim tempUser = UserController.GetUser(Controller.AnswerFileController.GetUserFromAnswer(Integer.Parse(listenerContext.Request.QueryString("AnswerFileId"))).Item1)
                        If tempUser IsNot Nothing AndAlso tempUser.IsTemporaryUser Then
                            shouldRedirect = True
                            redirectUrl = GlobalOptionsController.GetProduceUrl(tempUser.BusinessUnitGuid, False) & "Account/TempLogin?ReturnURL=" & listenerContext.Server.UrlEncode(listenerContext.Request.RawUrl)
                        End If
                    End If
                End If

                ' Check for anonymous access
                If bu IsNot Nothing AndAlso ApplicationSettings.LicenseV10(bu.BusinessUnitGuid).AllowsAnonymousUsers Then
                    ' Guest access needs a license that allows anonymous users. An expired license
                    ' is reported before an invalid one.
                    Dim license = ApplicationSettings.LicenseV10(bu.BusinessUnitGuid)
                    If license.IsExpired Then
                        listenerContext.Response.Redirect("~/RedirectExpiredLicense.htm")
                        Return
                    ElseIf Not license.IsValid Then
                        listenerContext.Response.Redirect("~/RedirectInvalidLicense.htm")
                        Return
                    End If

                    Dim guestUser = UserController.GetGuestUser(bu.BusinessUnitGuid)
                    If guestUser.IsDisabled = False Then
                        Dim allowAccess = True
                        ' Access is refused only when a project group is named in the query and
                        ' the guest user has no access to it. Without a named group, the guest
                        ' user is allowed in.
                        Dim groupGuid = GetProjectGroupGuid(listenerContext)

                        If groupGuid <> Guid.Empty AndAlso Not ProjectGroupController.HasAccess(groupGuid, guestUser.UserGuid) Then
                            allowAccess = False
                        End If

                        If allowAccess Then
                            ' Login as guest
                            Auth.SessionProperties.SignIn(guestUser, True, ApplicationSettings.LocationApiUrl)

                            ' After the guest sign-in, a pending redirect is followed. Otherwise a
                            ' GET request is reloaded at the same URL so the new sign-in applies,
                            ' and any other method continues to the next middleware.
                            If shouldRedirect Then
                                listenerContext.Response.Redirect(redirectUrl)
                                Return
                            ElseIf listenerContext.Request.HttpMethod = "GET" Then
                                'When checking url to see if user is logged on
                                listenerContext.Response.Redirect(listenerContext.Request.RawUrl)
                                Return
                            End If
                        End If
                    End If
                End If

                ' When no guest sign-in happened, the stripped or temporary-login redirect still
                ' applies, but only to GET requests. Other methods continue unchanged.
                If shouldRedirect AndAlso listenerContext.Request.HttpMethod = "GET" Then
                    listenerContext.Response.Redirect(redirectUrl)
                    Return
                End If

            End If
        End If

        ' Reached by every request that was neither redirected nor stopped with a 401.
        Await [Next].Invoke(context)
    End Function
End Class
