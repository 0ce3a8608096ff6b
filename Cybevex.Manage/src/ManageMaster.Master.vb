' Master page for the management site that renders the version footer, licence warnings,
' permission-based menu, selected menu item and breadcrumb trail around each content page.
' Content_Init stamps the version into the footer and stylesheet URLs. Page_Load then checks the
' licence and duplicate logons, shows the expiry banner, turns on menu links by permission and
' redirects default.aspx to the first allowed section. It finishes by highlighting a menu item and
' extending the session's breadcrumb trail from the context stored by SetPageContext. Content
' pages also call ConfirmAccess and AccessDenied to guard their own areas.
Imports Cybevex.Controller
Imports Cybevex.Auth
Imports Talrarix.MvcControllers
Imports System.Threading
Imports Cybevex.Model

Public Class ManageMaster
    Inherits System.Web.UI.MasterPage

    ''' <summary>
    ''' Result of the licence check, stored in Session so the check runs once per session; Page_Load
    ''' maps each value to the banner text.
    ''' </summary>
    Private Enum ExpiryWarningMessage
        NoMessage
        Expired
        SupportExpired
        ExpiryWarning
    End Enum

    ''' <summary>
    ''' Stays NotSet unless a content page calls SetPageContext; with NotSet, SelectMenuItem falls
    ''' back to the section remembered in Session.
    ''' </summary>
    Private m_PageContext As PageContexts = PageContexts.NotSet
    Private m_PageContextDescription As String = ""

    Protected Sub Content_Init(sender As Object, e As EventArgs) Handles Content.Init
        ' The trimmed version is computed on the first request and then shared through Application
        ' state by all later requests.
        Dim versionNumber As String = CType(Application("Version"), String)
        If String.IsNullOrEmpty(versionNumber) Then
            versionNumber = General.GetVersion
            versionNumber = versionNumber.Substring(0, versionNumber.LastIndexOf("."c))
            Application("Version") = versionNumber
        End If
        litVersionNumber.Text = Resources.Strings.Version + ": " + versionNumber

        ' The version query string changes the stylesheet URLs on each release, so browsers fetch
        ' the new CSS instead of using a cached copy.
        BaseStyleSheet.Href += "?v=" + versionNumber
        StyleSheet.Href += "?v=" + versionNumber

    End Sub

    Public Sub SetPageContext(pageContext As PageContexts, Optional description As String = "")
        m_PageContext = pageContext
        m_PageContextDescription = description
    End Sub

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Dim licensed As Boolean
        Dim busUnit As Guid = UserSettings.BusinessUnit

        ' Only a valid result is cached per business unit in Application state; an invalid licence
        ' is checked again on every request.
        If String.IsNullOrEmpty(CType(Application("LicenseCheck" & busUnit.ToString()), String)) Then
            licensed = ApplicationSettings.LicenseV10(busUnit).IsValid
            If licensed Then
                Application("LicenseCheck" & busUnit.ToString()) = "1"
            End If
        Else
            licensed = True
        End If
        ' Response.Redirect ends the response here, so nothing below runs for a duplicate logon.
        If LogonTracking.IsDuplicate Then
            Response.Redirect("~/Account/LogOff?dup=1")
        End If

        ' Unlicensed users are sent to the licence page only from default.aspx; other pages still
        ' render, but none of the menu links below are turned on.
        If Not licensed Then
            'Redirect to the license page
            If Request.Path.EndsWith("default.aspx", StringComparison.OrdinalIgnoreCase) Then
                Response.Redirect("LicenseManager.aspx")
            End If
        Else
            ' The check runs only while nothing is stored for this session; the stored result is
            ' reused until the session ends.
            If String.IsNullOrEmpty(CType(Session("ProductKeyOrSupportContractExpiryWarning"), String)) Then
                CheckProductKeyOrSupportContractValidity()
            End If

            If Session("ProductKeyOrSupportContractExpiryWarning") = ExpiryWarningMessage.Expired Then
                ' The expiry date for this message comes from LicenseController through
                ' GetProductKeyExpiry, while the warning branch reads
                ' ApplicationSettings.LicenseV10.
                LicenceExpiryInfo.InnerText = String.Format(Resources.Strings.ProductKeyExpiryWarning, GetProductKeyExpiry())
                LicenceExpiryInfo.Visible = True
            ElseIf Session("ProductKeyOrSupportContractExpiryWarning") = ExpiryWarningMessage.SupportExpired Then
                LicenceExpiryInfo.InnerText = Resources.Strings.SupportLicenseInfo
                LicenceExpiryInfo.Visible = True
            ElseIf Session("ProductKeyOrSupportContractExpiryWarning") = ExpiryWarningMessage.ExpiryWarning Then
                LicenceExpiryInfo.InnerText = String.Format(Resources.Strings.ExpiryWarningMessage, UserSettings.FormatLocalDate(ApplicationSettings.LicenseV10(busUnit).ExpiryDateUtc, "d", False))
                LicenceExpiryInfo.Visible = True
            Else
                LicenceExpiryInfo.Visible = False
            End If

            ' A user with none of these eleven permissions is sent away from every page but the
            ' access denied page itself, which stops a redirect loop.
            If Not UserSettings.HasAccess(Permissions.ContentLibrary) _
                    AndAlso Not UserSettings.HasAccess(Permissions.Datasources) _
                    AndAlso Not UserSettings.HasAccess(Permissions.Design) _
                    AndAlso Not UserSettings.HasAccess(Permissions.Groups) _
                    AndAlso Not UserSettings.HasAccess(Permissions.Publish) _
                    AndAlso Not UserSettings.HasAccess(Permissions.Security) _
                    AndAlso Not UserSettings.HasAccess(Permissions.User) _
                    AndAlso Not UserSettings.HasAccess(Permissions.Settings) _
                    AndAlso Not UserSettings.HasAccess(Permissions.Console) _
                    AndAlso Not UserSettings.HasAccess(Permissions.Licensing) _
                    AndAlso Not UserSettings.HasAccess(Permissions.Workflow) _
                    AndAlso Not Request.Path.EndsWith("accessdenied.aspx", StringComparison.OrdinalIgnoreCase) Then
                'Don't allow the user to navigate the site if they have no access
                AccessDenied()
            End If

            ' Design alone controls four links, including reports.
            If UserSettings.HasAccess(Permissions.Design) Then
                ProjectsLink.Visible = True
                CustomFieldLink.Visible = True
                CategoryLink.Visible = True
                ReportLink.Visible = True
            End If

            If UserSettings.HasAccess(Permissions.Datasources) Then
                DatasourcesLink.Visible = True
            End If

            If UserSettings.HasAccess(Permissions.Groups) Then
                GroupsLink.Visible = True
            End If

            If UserSettings.HasAccess(Permissions.ContentLibrary) Then
                ContentLink.Visible = True
            End If

            If UserSettings.HasAccess(Permissions.Security) Then
                RolesLink.Visible = True
            End If

            If UserSettings.HasAccess(Permissions.User) Then
                UsersLink.Visible = True
            End If

            If UserSettings.HasAccess(Permissions.Publish) Then
                FoldersLink.Visible = True
            End If

            If UserSettings.HasAccess(Permissions.Settings) Then
                SettingsLink.Visible = True
            End If

            If UserSettings.HasAccess(Permissions.Licensing) Then
                LicenseLink.Visible = True
            End If

            If UserSettings.HasAccess(Permissions.Console) Then
                ConsoleLink.Visible = True
            End If

            If UserSettings.HasAccess(Permissions.Workflow) Then
                WorkflowLink.Visible = True
            End If

            ' The Produce menu appears only when a URL is configured; JavaScriptEncode turns the
            ' URL into a quoted JavaScript string so it cannot break out of the onclick handler.
            Dim produceUrl As String = ApplicationSettings.ProduceUrl
            If Not String.IsNullOrEmpty(produceUrl) Then
                ProduceMenu.Visible = True
                ProduceMenu.Attributes.Add("onclick",
                                           "document.location=" & Microsoft.Security.Application.Encoder.JavaScriptEncode(produceUrl))
                ProduceLink.NavigateUrl = produceUrl
            End If

            WebDesignMenu.Visible = UserSettings.HasAccess(Permissions.Design)

            ' Select Case True takes the first visible link in this order. For example, a user
            ' with only User and Workflow access goes to Users.aspx. If no listed link is visible,
            ' default.aspx renders without a redirect.
            If Request.Path.EndsWith("default.aspx", StringComparison.OrdinalIgnoreCase) Then
                Select Case True
                    Case ProjectsLink.Visible
                        Response.Redirect("Projects.aspx")
                    Case UsersLink.Visible
                        Response.Redirect("Users.aspx")
                    Case FoldersLink.Visible
                        Response.Redirect("Folders.aspx")
                    Case ConsoleLink.Visible
                        Response.Redirect("ManagementConsole.aspx")
                    Case WorkflowLink.Visible
                        Response.Redirect("Tasks.aspx")
                    Case DatasourcesLink.Visible
                        Response.Redirect("Datasources.aspx")
                    Case ContentLink.Visible
                        Response.Redirect("ContentLibrary.aspx")
                    Case GroupsLink.Visible
                        Response.Redirect("Groups.aspx")
                    Case RolesLink.Visible
                        Response.Redirect("Security.aspx")
                    Case SettingsLink.Visible
                        Response.Redirect("Settings.aspx")
                    Case LicenseLink.Visible
                        Response.Redirect("LicenseManager.aspx")
                End Select
            End If
        End If

        ' Runs whether or not the licence is valid, so the access denied page never offers the
        ' licence link.
        If Request.Path.EndsWith("accessdenied.aspx", StringComparison.OrdinalIgnoreCase) Then
            LicenseLink.Visible = False
        End If

        ' Hides the users group container when none of its three links is shown, so no empty
        ' heading is left.
        If UsersLink.Visible = False And GroupsLink.Visible = False And RolesLink.Visible = False Then
            UsersDiv.Visible = False
        End If

        ' The administration container holds five links and is hidden only when all five are
        ' hidden.
        If ConsoleLink.Visible = False And WorkflowLink.Visible = False And ReportLink.Visible = False _
            And LicenseLink.Visible = False And SettingsLink.Visible = False Then
            AdministrationDiv.Visible = False
        End If
        ' A NoLogout claim on the current principal hides the logout menu, but the onclick below
        ' is still attached to it.
        Dim currentPrinciple As System.Security.Claims.ClaimsPrincipal = System.Security.Claims.ClaimsPrincipal.Current
        If currentPrinciple.HasClaim(Function(c) c.Type = "NoLogout") Then
            LogoutMenu.Visible = False
        End If

        LogoutMenu.Attributes.Add("onclick", _
            "document.location='Account/LogOff'")

        ' Runs after all visibility changes, so it can restyle a link that a later step would
        ' otherwise hide or show.
        SelectMenuItem(m_PageContext)
        UpdateBreadCrumbs(m_PageContext, m_PageContextDescription)

        ' The right-to-left stylesheet link is rendered only when the current UI culture reads
        ' right to left.
        Me.lnkStylesRtl.Visible = Thread.CurrentThread.CurrentUICulture.TextInfo.IsRightToLeft
    End Sub

    Private Function GetProductKeyExpiry() As Object
        Return UserSettings.FormatLocalDate(LicenseController.GetLicense(UserSettings.BusinessUnit).ExpiryDateUtc, "d", False)
    End Function

    Private Sub CheckProductKeyOrSupportContractValidity()
        ' NoMessage is written first, so after this call the session always holds a value and the
        ' check is not repeated.
        Dim currentLicense = LicenseController.GetLicense(UserSettings.BusinessUnit)

        Session("ProductKeyOrSupportContractExpiryWarning") = ExpiryWarningMessage.NoMessage

        ' The first matching case wins. For example, if the warning date has passed and support
        ' has also expired, the banner shows ExpiryWarning, not SupportExpired.
        If currentLicense.ExpiryDateUtc <= DateTime.UtcNow Then
            Session("ProductKeyOrSupportContractExpiryWarning") = ExpiryWarningMessage.Expired
        ElseIf currentLicense.ExpiryWarningDateUtc <= DateTime.UtcNow Then
            Session("ProductKeyOrSupportContractExpiryWarning") = ExpiryWarningMessage.ExpiryWarning
        ElseIf currentLicense.SupportExpiryDateUtc <= DateTime.UtcNow Then
            Session("ProductKeyOrSupportContractExpiryWarning") = ExpiryWarningMessage.SupportExpired
        End If

    End Sub

    ''' <summary>
    ''' Only root page contexts are used directly. Any other context falls back to the section
    ''' remembered in Session, so sub-pages keep their parent menu item highlighted.
    ''' </summary>
    Private Sub SelectMenuItem(pageContext As PageContexts)
        Dim parsedContext As PageContexts = PageContexts.NotSet
        Dim selectedLink As System.Web.UI.WebControls.HyperLink = Nothing

        If BreadCrumb.IsRootPageContext(pageContext) Then parsedContext = pageContext

        If parsedContext = PageContexts.NotSet Then
            ' If the stored value is missing or cannot be parsed, the context stays NotSet and no
            ' menu item is highlighted.
            If Not [Enum].TryParse(Of PageContexts)(CType(Session("SelectedPageContext"), String), parsedContext) Then
                parsedContext = PageContexts.NotSet
            End If
        End If

        Select Case parsedContext
            Case PageContexts.Projects
                selectedLink = ProjectsLink
            Case PageContexts.PublishFolders
                selectedLink = FoldersLink
            Case PageContexts.Users
                selectedLink = UsersLink
            Case PageContexts.Groups
                selectedLink = GroupsLink
            Case PageContexts.SecurityPage
                selectedLink = RolesLink
            Case PageContexts.ContentLibrary
                selectedLink = ContentLink
            Case PageContexts.Datasources
                selectedLink = DatasourcesLink
            Case PageContexts.CustomFields
                selectedLink = CustomFieldLink
            Case PageContexts.Categories
                selectedLink = CategoryLink
            Case PageContexts.Settings
                selectedLink = SettingsLink
            Case PageContexts.LicenseManager
                selectedLink = LicenseLink
            Case PageContexts.Reports
                selectedLink = ReportLink
            Case PageContexts.ManagementConsole
                selectedLink = ConsoleLink
            Case PageContexts.Tasks
                selectedLink = WorkflowLink
        End Select

        ' Session is updated only when a link matched, so an unmatched context keeps the previous
        ' selection for the next page.
        If selectedLink IsNot Nothing Then
            selectedLink.CssClass = "menuitem selectedmenuitem"
            'Pop in and stash the current selected page
            Session("SelectedPageContext") = parsedContext
        End If
    End Sub

    Private Sub UpdateBreadCrumbs(pageContext As PageContexts, pageContextDescription As String)
        Dim trail As BreadCrumb
        ' One trail object lives for the whole session: the first page creates it, and later pages
        ' insert their own context and raw URL into it.
        If Session("BreadCrumbs") Is Nothing Then
            trail = New BreadCrumb(pageContext, Request.RawUrl, pageContextDescription)
            Session("BreadCrumbs") = trail
        Else
            trail = CType(Session("BreadCrumbs"), BreadCrumb)
            trail.InsertBreadCrumb(pageContext, Request.RawUrl, pageContextDescription)
        End If

        Dim bcHTML As String = trail.PathAsHTML
        ' The trail's HTML goes in unescaped through InnerHtml, with a leading separator before
        ' the first crumb.
        BreadCrumbs.InnerHtml = " / " & bcHTML
    End Sub

    ''' <summary>
    ''' Confirm user has access to area
    ''' </summary>
    ''' <param name="area">Area to check</param>
    Public Sub ConfirmAccess(area As Permissions)
        ' The licence is read from LicenseController on each call, not from the Application cache
        ' that Page_Load uses, and an invalid licence redirects before permissions are checked.
        If LicenseController.GetLicense(UserSettings.BusinessUnit).IsValid = False Then
            Response.Redirect("~/LicenseManager.aspx")
        End If

        If Not UserSettings.HasAccess(area) Then
            AccessDenied()
        End If
    End Sub

    ''' <summary>
    ''' Navigate to the access denied page and log event.
    ''' </summary>
    Public Sub AccessDenied()
        ' The denial is logged before the redirect, because Response.Redirect ends the response
        ' and nothing after it would run.
        AuditLogger.LogAccessDeniedEvent()
        Response.Redirect("~/AccessDenied.aspx")
    End Sub


End Class
