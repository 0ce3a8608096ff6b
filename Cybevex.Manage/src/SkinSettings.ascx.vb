' A user control that edits a skin's branding, meaning its desktop and mobile logos, header
' colours, scheme colours and up to four circle colours, and stores the result on a Skin object.
' Page_Load picks the skin (the tenant skin when BusinessUnitGuid is set, otherwise the one the
' host supplied or a blank one), fills labels and accessibility attributes, and on the first
' request copies the skin's values into the text boxes. Save reloads the skin, checks the form
' with ValidateForm, applies uploads, resizes logos and copies the colours back. btnRemove_Click
' clears both logos and redirects. ValidateForm records the first failure in ErrorId, which
' ErrorIdToMessage turns into text.
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Cybevex.ViewModel.Core.Resources
Imports System.Drawing
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions

Partial Public Class SkinSettings
    Inherits UserControl


    ''' <summary>
    ''' Error codes that ValidateForm stores in ErrorId and ErrorIdToMessage maps back to localized
    ''' messages.
    ''' </summary>
    Private Const ErrorInvalidImage As String = "1"
    Private Const ErrorInvalidColor As String = "2"

    ''' <summary>
    ''' Target of the redirect after logos are removed; when Nothing, btnRemove_Click uses the
    ''' current request URL.
    ''' </summary>
    Public Property RedirectUrl() As String
    ''' <summary>
    ''' When set and the skin has no business unit, ConfigureFormElements turns this into an
    ''' absolute URL for resetUrlCtrl.
    ''' </summary>
    Public Property ResetUrl() As String
    ''' <summary>
    ''' A non-empty value makes Page_Load, Save and btnRemove_Click load the tenant skin, ignoring
    ''' any Skin set by the host, and makes Save and removal persist through SkinController.
    ''' </summary>
    Public Property BusinessUnitGuid() As Guid
    Public Property HasMobileLicenses As Boolean
    ''' <summary>
    ''' Holds ErrorInvalidImage or ErrorInvalidColor after a failed Save, and is left untouched when
    ''' validation passes.
    ''' </summary>
    Public Property ErrorId As String
    Public Property Skin As Model.Skin

    ''' <summary>
    ''' Inline data URI shown in the preview images whenever a logo is missing or empty.
    ''' </summary>
    Private Const NO_IMAGE As String = "data:image/jpeg;base64,/9j/4AAQSkZJRgABAQEAYABgAAD/4QBmRXhpZgAASUkqAAgAAAAEABoBBQABAAAAPgAAABsBBQABAAAARgAAACgBAwABAAAAAgAAADEBAgAQAAAATgAAAAAAAABgAAAAAQAAAGAAAAABAAAAUGFpbnQuTkVUIHYzLjMwAP/bAEMAAgEBAQEBAgEBAQICAgICBAMCAgICBQQEAwQGBQYGBgUGBgYHCQgGBwkHBgYICwgJCgoKCgoGCAsMCwoMCQoKCv/bAEMBAgICAgICBQMDBQoHBgcKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCv/AABEIAB4AHAMBIgACEQEDEQH/xAAfAAABBQEBAQEBAQAAAAAAAAAAAQIDBAUGBwgJCgv/xAC1EAACAQMDAgQDBQUEBAAAAX0BAgMABBEFEiExQQYTUWEHInEUMoGRoQgjQrHBFVLR8CQzYnKCCQoWFxgZGiUmJygpKjQ1Njc4OTpDREVGR0hJSlNUVVZXWFlaY2RlZmdoaWpzdHV2d3h5eoOEhYaHiImKkpOUlZaXmJmaoqOkpaanqKmqsrO0tba3uLm6wsPExcbHyMnK0tPU1dbX2Nna4eLj5OXm5+jp6vHy8/T19vf4+fr/xAAfAQADAQEBAQEBAQEBAAAAAAAAAQIDBAUGBwgJCgv/xAC1EQACAQIEBAMEBwUEBAABAncAAQIDEQQFITEGEkFRB2FxEyIygQgUQpGhscEJIzNS8BVictEKFiQ04SXxFxgZGiYnKCkqNTY3ODk6Q0RFRkdISUpTVFVWV1hZWmNkZWZnaGlqc3R1dnd4eXqCg4SFhoeIiYqSk5SVlpeYmZqio6Slpqeoqaqys7S1tre4ubrCw8TFxsfIycrS09TV1tfY2dri4+Tl5ufo6ery8/T19vf4+fr/2gAMAwEAAhEDEQA/AP288b/tS/AT4ceNfEPw58a/EOCx1zwr8P38b65pr2c7yQ6Akk0T3qBIyJlV7eRWSPdIp2ZUebHu7DR/FfhbxDfX+l6B4l0++udKuBBqdvZ3iSyWcpGRHKqkmNsc7WwcV4Z+1p+wHof7VE/jDWJfiXeeG9Y8R+DNO0DSNZ0/Tkln0hYG1dLlxvcLPHc22sT28kLAAKocNvCNH0f7O37Kj/AXxZfa63ji31G0GknS9GtbXQhZypam/ur0vezCV/t9zvuT++KxgEzME3TyEgHsFFFFAHzd8f8A4FftC+NP2mZfFvw11nWNE8ParomhWGs6voWtw2lxJHZ2fjGRovmPmBReX+jk7Rk78g4STb55e+Bf+Cndnq+g2lhc6vcR2/ivSb+5v5tes5ozbvbaFJqkU6LeW5SP7SutLENt2gWVo0t4VW2mT7UooA/ODwlcf8FJ/i6dZt/hn4y8deVpWjaPaeJ7nUZrUyT+KRaasb6ewje6slt7Nbp7GRrWSRXj/cI9qI1lta/RqyS6is4Y76dZZliUTSqu0O2OSB2ye1S0UAf/2Q=="

#Region "Event handlers"
    ''' <summary>
    ''' Runs on every request, so the skin is chosen again each time before the form is configured.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If BusinessUnitGuid <> Guid.Empty Then
            Skin = SkinController.GetTenantSkin(BusinessUnitGuid, False, True)
        ElseIf Skin Is Nothing Then
            Skin = New Skin
            pnlProjectIconColors.Visible = False
        End If
        ' Project-group skins keep their group id in ViewState so btnRemove_Click can reload the
        ' group on a later postback when it has no project-group skin.
        If Skin.ProjectGroupGuid <> Guid.Empty Then
            ViewState("projectgroupId") = Skin.ProjectGroupGuid
            pnlProjectIconColors.Visible = False
        End If

        pnlMobileColorScheme.Visible = HasMobileLicenses

        ' Must run before the logo checks below, because it hides btnRemove and the checks then
        ' show it again only when a logo exists.
        ConfigureFormElements()

        ' Skin values are copied into the boxes only on the first request, so on postbacks the
        ' text the user entered survives.
        If Page.IsPostBack = False Then
            InitialiseColorPicker()
            Dim logoData = Skin.Logo
            If logoData Is Nothing OrElse logoData.Length = 0 Then
                logoPreview.ImageUrl = NO_IMAGE
                logoPreviewThumb.ImageUrl = NO_IMAGE
            Else
                ' Stored logo bytes are shown inline as a PNG data URI, whatever format they were
                ' saved in.
                logoPreview.ImageUrl = "data:image/png;base64," & Convert.ToBase64String(logoData)
                logoPreviewThumb.ImageUrl = "data:image/png;base64," & Convert.ToBase64String(logoData)
                btnRemove.Visible = True
            End If

            Dim logoMobileData = Skin.LogoMobile
            If logoMobileData Is Nothing OrElse logoMobileData.Length = 0 Then
                mobilePreview.ImageUrl = NO_IMAGE
            Else
                mobilePreview.ImageUrl = "data:image/png;base64," & Convert.ToBase64String(logoMobileData)
                btnRemove.Visible = True
            End If
        Else
            ReloadColorPicker()
        End If
    End Sub

    ''' <summary>
    ''' On postback, keeps the same convention as InitialiseColorPicker: an empty box is given a
    ''' single space, which IsColorCodeValid accepts because it trims first.
    ''' </summary>
    Private Sub ReloadColorPicker()
        headerBackgroundColor.Text = If(String.IsNullOrEmpty(headerBackgroundColor.Text), " ", headerBackgroundColor.Text)
        headerFontColor.Text = If(String.IsNullOrEmpty(headerFontColor.Text), " ", headerFontColor.Text)
        headerLinkColor.Text = If(String.IsNullOrEmpty(headerLinkColor.Text), " ", headerLinkColor.Text)
        headerFontHoverColor.Text = If(String.IsNullOrEmpty(headerFontHoverColor.Text), " ", headerFontHoverColor.Text)
        primaryColor.Text = If(String.IsNullOrEmpty(primaryColor.Text), " ", primaryColor.Text)
        secondaryColor.Text = If(String.IsNullOrEmpty(secondaryColor.Text), " ", secondaryColor.Text)
        textLinkColor.Text = If(String.IsNullOrEmpty(textLinkColor.Text), " ", textLinkColor.Text)
        RequiredFieldBackground.Text = If(String.IsNullOrEmpty(RequiredFieldBackground.Text), " ", RequiredFieldBackground.Text)
        appBackgroundColor.Text = If(String.IsNullOrEmpty(appBackgroundColor.Text), " ", appBackgroundColor.Text)
        circleColor1.Text = If(String.IsNullOrEmpty(circleColor1.Text), " ", circleColor1.Text)
        circleColor2.Text = If(String.IsNullOrEmpty(circleColor2.Text), " ", circleColor2.Text)
        circleColor3.Text = If(String.IsNullOrEmpty(circleColor3.Text), " ", circleColor3.Text)
        circleColor4.Text = If(String.IsNullOrEmpty(circleColor4.Text), " ", circleColor4.Text)
    End Sub

    ''' <summary>
    ''' Seeds each colour box from the skin, using a single space for a missing value. Circle
    ''' colours are taken by position, so with two stored colours, boxes 3 and 4 get a space.
    ''' </summary>
    Private Sub InitialiseColorPicker()
        headerBackgroundColor.Text = If(String.IsNullOrEmpty(Skin.HeaderBackgroundColor), " ", Skin.HeaderBackgroundColor)
        headerFontColor.Text = If(String.IsNullOrEmpty(Skin.HeaderFontColor), " ", Skin.HeaderFontColor)
        headerLinkColor.Text = If(String.IsNullOrEmpty(Skin.HeaderLinkColor), " ", Skin.HeaderLinkColor)
        headerFontHoverColor.Text = If(String.IsNullOrEmpty(Skin.HeaderHoverColor), " ", Skin.HeaderHoverColor)
        primaryColor.Text = If(String.IsNullOrEmpty(Skin.PrimaryColor), " ", Skin.PrimaryColor)
        secondaryColor.Text = If(String.IsNullOrEmpty(Skin.SecondaryColor), " ", Skin.SecondaryColor)
        textLinkColor.Text = If(String.IsNullOrEmpty(Skin.TextLinkColor), " ", Skin.TextLinkColor)
        RequiredFieldBackground.Text = If(String.IsNullOrEmpty(Skin.RequiredFieldBackground), " ", Skin.RequiredFieldBackground)
        appBackgroundColor.Text = If(String.IsNullOrEmpty(Skin.BackgroundColor), " ", Skin.BackgroundColor)
        circleColor1.Text = If(Skin.CircleColors Is Nothing OrElse Skin.CircleColors.Length < 1, " ", Skin.CircleColors(0))
        circleColor2.Text = If(Skin.CircleColors Is Nothing OrElse Skin.CircleColors.Length < 2, " ", Skin.CircleColors(1))
        circleColor3.Text = If(Skin.CircleColors Is Nothing OrElse Skin.CircleColors.Length < 3, " ", Skin.CircleColors(2))
        circleColor4.Text = If(Skin.CircleColors Is Nothing OrElse Skin.CircleColors.Length < 4, " ", Skin.CircleColors(3))
    End Sub

    ''' <summary>
    ''' Sets localized label text, tooltips and aria-describedby links between inputs and their help
    ''' labels, and runs on every load.
    ''' </summary>
    Private Sub ConfigureFormElements()
        btnRemove.Visible = False
        Dim InvalidColorMessage = Strings.MsgInvalidColor

        lblLogos.Text = Strings.Logos
        lblHeader.Text = Strings.HeaderColors


        lblSkinLogo.Text = Strings.SkinLogo
        lblSkinLogo.ToolTip = Strings.SkinLogo
        lblSkinLogoHelp.Text = Strings.SkinLogoToolTip

        lblSkinLogoMobile.Text = Strings.SkinLogoMobile
        lblSkinLogoMobile.ToolTip = Strings.SkinLogoMobile
        lblSkinLogoMobileHelp.Text = Strings.SkinLogoMobileToolTip

        logoPreviewThumb.AlternateText = Strings.LogoPreview
        logoPreview.AlternateText = Strings.LogoPreview
        mobilePreview.AlternateText = Strings.LogoPreview

        btnRemove.Text = Strings.RemoveLogos
        btnRemove.ToolTip = Strings.RemoveLogosToolTip

        lblHeaderBackgroundColor.Text = Strings.BackgroundColor
        lblHeaderBackgroundColorHelp.Text = Strings.BackgroundColorToolTip
        lblHeaderFontColor.Text = Strings.FontColor
        lblHeaderFontColorHelp.Text = Strings.FontColorToolTip
        lblHeaderLinkColor.Text = Strings.FontLinkColor
        lblHeaderLinkColorHelp.Text = Strings.FontLinkColorToolTip
        lblHeaderFontHoverColor.Text = Strings.FontHoverColor
        lblHeaderFontHoverColorHelp.Text = Strings.FontHoverColorToolTip

        lblColorScheme.Text = Strings.ColorScheme
        lblPrimaryColor.Text = Strings.PrimaryColor
        lblPrimaryColorHelp.Text = Strings.PrimaryColorToolTip
        lblSecondaryColor.Text = Strings.SecondaryColor
        lblSecondaryColorHelp.Text = Strings.SecondaryColorToolTip
        lblTextLinkColor.Text = Strings.TextLinkColor
        lblTextLinkColorHelp.Text = Strings.TextLinkColorToolTip
        lblRequiredFieldBackground.Text = Strings.RequiredFieldBackground
        lblRequiredFieldBackgroundHelp.Text = Strings.RequiredFieldBackgroundToolTip

        lblMobileColorScheme.Text = Strings.MobileColorScheme
        lblAppBackgroundColor.Text = Strings.AppBackgroundColor
        lblAppBackgroundColorHelp.Text = Strings.AppBackgroundColorToolTip

        lblCircleColors.Text = Strings.CircleColors
        lblCircleColorsHelp.Text = Strings.CircleColorsToolTip

        lblExampleLink.Text = Strings.SkinKBArticle

        headerBackgroundColor.Attributes.Add("title", InvalidColorMessage)
        headerFontColor.Attributes.Add("title", InvalidColorMessage)
        headerLinkColor.Attributes.Add("title", InvalidColorMessage)
        headerFontHoverColor.Attributes.Add("title", InvalidColorMessage)
        primaryColor.Attributes.Add("title", InvalidColorMessage)
        secondaryColor.Attributes.Add("title", InvalidColorMessage)
        textLinkColor.Attributes.Add("title", InvalidColorMessage)
        RequiredFieldBackground.Attributes.Add("title", InvalidColorMessage)
        appBackgroundColor.Attributes.Add("title", InvalidColorMessage)
        circleColor1.Attributes.Add("title", InvalidColorMessage)
        circleColor2.Attributes.Add("title", InvalidColorMessage)
        circleColor3.Attributes.Add("title", InvalidColorMessage)
        circleColor4.Attributes.Add("title", InvalidColorMessage)

        fileLogo.Attributes.Add("aria-describedby", lblSkinLogoHelp.ClientID)
        fileMobile.Attributes.Add("aria-describedby", lblSkinLogoMobileHelp.ClientID)
        headerBackgroundColor.Attributes.Add("aria-describedby", lblHeaderBackgroundColorHelp.ClientID)
        headerFontColor.Attributes.Add("aria-describedby", lblHeaderFontColorHelp.ClientID)
        headerLinkColor.Attributes.Add("aria-describedby", lblHeaderLinkColorHelp.ClientID)
        headerFontHoverColor.Attributes.Add("aria-describedby", lblHeaderFontHoverColorHelp.ClientID)
        primaryColor.Attributes.Add("aria-describedby", lblPrimaryColorHelp.ClientID)
        secondaryColor.Attributes.Add("aria-describedby", lblSecondaryColorHelp.ClientID)
        textLinkColor.Attributes.Add("aria-describedby", lblTextLinkColorHelp.ClientID)
        RequiredFieldBackground.Attributes.Add("aria-describedby", lblRequiredFieldBackgroundHelp.ClientID)
        appBackgroundColor.Attributes.Add("aria-describedby", lblAppBackgroundColorHelp.ClientID)

        circleColor1.Attributes.Add("aria-describedby", lblCircleColorsHelp.ClientID)
        circleColor2.Attributes.Add("aria-describedby", lblCircleColorsHelp.ClientID)
        circleColor3.Attributes.Add("aria-describedby", lblCircleColorsHelp.ClientID)
        circleColor4.Attributes.Add("aria-describedby", lblCircleColorsHelp.ClientID)
        circleColor2.Attributes.Add("aria-labelledby", lblCircleColors.ClientID)
        circleColor3.Attributes.Add("aria-labelledby", lblCircleColors.ClientID)
        circleColor4.Attributes.Add("aria-labelledby", lblCircleColors.ClientID)

        If Not String.IsNullOrEmpty(ResetUrl) AndAlso Skin.BusinessUnitGuid = Guid.Empty Then
            Dim protocol = If(HttpContext.Current.Request.IsSecureConnection, "https://", "http://")
            resetUrlCtrl.Value = If(ResetUrl.StartsWith(protocol), ResetUrl, protocol & ResetUrl) & "?flag=bypassskincache"
        End If
    End Sub

    ''' <summary>
    ''' Checks only the file extension against the list. No upload counts as valid, which keeps both
    ''' logo fields optional.
    ''' </summary>
    Private Shared Function IsImageValid(ByVal fileUpload As FileUpload) As Boolean
        If fileUpload.HasFile Then
            ' BinarySearch needs this list in sorted order, so a new extension must go in its
            ' alphabetical place or lookups can miss it.
            Dim LICENSE_EXT As New ArrayList(".bmp,.emf,.gif,.jpeg,.jpg,.png,.rle,.tiff,.wmf".Split(CChar(",")))
            Dim fileExt As String = Functions.SafeGetExtension(fileUpload.FileName)
            Return LICENSE_EXT.BinarySearch(fileExt, New CaseInsensitiveComparer) >= 0
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reloads the skin the same way Page_Load does, because Save may be called from the host after
    ''' the postback. Nothing changes unless ValidateForm passes, and ErrorId then tells the caller
    ''' why.
    ''' </summary>
    Public Sub Save()
        If BusinessUnitGuid <> Guid.Empty Then
            Skin = SkinController.GetTenantSkin(BusinessUnitGuid, False, True)
        ElseIf Skin Is Nothing Then
            Skin = New Skin
        End If

        If ValidateForm() Then
            ' A logo is replaced only when a new file was posted, so saving without an upload
            ' keeps the existing bytes.
            If fileLogo.HasFile Then
                Skin.Logo = fileLogo.FileBytes
            End If
            If fileMobile.HasFile Then
                Skin.LogoMobile = fileMobile.FileBytes
            End If

            'Make sure that our logos are not too big
            ResizeImages()

            ' Non-circle colours are stored as typed, including the single-space placeholder for
            ' an empty box.
            Skin.HeaderBackgroundColor = headerBackgroundColor.Text
            Skin.HeaderFontColor = headerFontColor.Text
            Skin.HeaderLinkColor = headerLinkColor.Text
            Skin.HeaderHoverColor = headerFontHoverColor.Text
            Skin.PrimaryColor = primaryColor.Text
            Skin.SecondaryColor = secondaryColor.Text
            Skin.TextLinkColor = textLinkColor.Text
            Skin.RequiredFieldBackground = RequiredFieldBackground.Text
            Skin.BackgroundColor = appBackgroundColor.Text

            ' Blank circle boxes are dropped and the rest are compacted. If only boxes 1 and 3 are
            ' filled, the array has two items, and the next load shows them in boxes 1 and 2.
            Dim colors As New List(Of String)
            If Not String.IsNullOrWhiteSpace(circleColor1.Text) Then
                colors.Add(circleColor1.Text)
            End If
            If Not String.IsNullOrWhiteSpace(circleColor2.Text) Then
                colors.Add(circleColor2.Text)
            End If
            If Not String.IsNullOrWhiteSpace(circleColor3.Text) Then
                colors.Add(circleColor3.Text)
            End If
            If Not String.IsNullOrWhiteSpace(circleColor4.Text) Then
                colors.Add(circleColor4.Text)
            End If
            Skin.CircleColors = colors.ToArray()

            ' Only tenant skins are written here; otherwise the updated Skin stays on the property
            ' for the host to use.
            If BusinessUnitGuid <> Guid.Empty Then
                SkinController.UpdateTenantSkin(Skin)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any id other than the two codes, including an empty or Nothing ErrorId, gives an empty
    ''' string.
    ''' </summary>
    Public Function ErrorIdToMessage(id As String) As String
        If id = ErrorInvalidImage Then
            Return Strings.MsgInvalidImage
        End If
        If id = ErrorInvalidColor Then
            Return Strings.MsgInvalidColor
        End If
        Return ""
    End Function

#End Region

#Region "Private methods"
    ''' <summary>
    ''' Stops at the first failing check, so ErrorId always reflects the earliest problem: images
    ''' first, then the colour boxes in this order.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        If Not IsImageValid(fileLogo) Then
            ErrorId = ErrorInvalidImage
            Return False
        End If
        If Not IsImageValid(fileMobile) Then
            ErrorId = ErrorInvalidImage
            Return False
        End If
        If Not IsColorCodeValid(headerBackgroundColor.Text) Then
            ErrorId = ErrorInvalidColor
            Return False
        End If
        If Not IsColorCodeValid(headerFontColor.Text) Then
            ErrorId = ErrorInvalidColor
            Return False
        End If
        If Not IsColorCodeValid(headerLinkColor.Text) Then
            ErrorId = ErrorInvalidColor
            Return False
        End If
        If Not IsColorCodeValid(headerFontHoverColor.Text) Then
            ErrorId = ErrorInvalidColor
            Return False
        End If
        If Not IsColorCodeValid(primaryColor.Text) Then
            ErrorId = ErrorInvalidColor
            Return False
        End If
        If Not IsColorCodeValid(RequiredFieldBackground.Text) Then
            ErrorId = ErrorInvalidColor
            Return False
        End If
        If Not IsColorCodeValid(secondaryColor.Text) Then
            ErrorId = ErrorInvalidColor
            Return False
        End If
        If Not IsColorCodeValid(appBackgroundColor.Text) Then
            ErrorId = ErrorInvalidColor
            Return False
        End If
        If Not IsColorCodeValid(circleColor1.Text) Then
            ErrorId = ErrorInvalidColor
            Return False
        End If
        If Not IsColorCodeValid(circleColor2.Text) Then
            ErrorId = ErrorInvalidColor
            Return False
        End If
        If Not IsColorCodeValid(circleColor3.Text) Then
            ErrorId = ErrorInvalidColor
            Return False
        End If
        If Not IsColorCodeValid(circleColor4.Text) Then
            ErrorId = ErrorInvalidColor
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Chooses the skin to clear: the tenant skin when BusinessUnitGuid is set, else the project
    ''' group's skin found through the ViewState id, else a blank skin. A skin that still carries
    ''' its project group is used as it is.
    ''' </summary>
    Protected Sub btnRemove_Click(sender As Object, e As EventArgs)
        If BusinessUnitGuid <> Guid.Empty Then
            Skin = SkinController.GetTenantSkin(BusinessUnitGuid, False, True)
        ElseIf Skin Is Nothing OrElse Skin.ProjectGroupGuid = Guid.Empty Then
            If Not ViewState("projectgroupId") Is Nothing Then
                Dim projectgroupid = New Guid(ViewState("projectgroupId").ToString())
                Dim projectgroup As ProjectGroup = ProjectGroupController.GetProjectGroup(projectgroupid, True, Nothing)
                If projectgroup IsNot Nothing Then
                    Skin = projectgroup.Skin
                Else
                    Skin = New Skin
                End If
            Else
                Skin = New Skin
            End If
        End If
        Skin.LogoMobile = Nothing
        Skin.Logo = Nothing

        ' Tenant skins are saved with their logos cleared, and project-group skins also go through
        ' ProjectGroupController.RemoveSkinLogo with "large".
        If BusinessUnitGuid <> Guid.Empty Then
            SkinController.UpdateTenantSkin(Skin)
        End If

        If Skin.ProjectGroupGuid <> Guid.Empty Then
            ProjectGroupController.RemoveSkinLogo(Skin, "large")
        End If


        If RedirectUrl Is Nothing Then RedirectUrl = Request.Url.ToString()
        ' Adds Removed=1 with the right separator; "/page?id=5" becomes "/page?id=5&Removed=1" and
        ' "/page" becomes "/page?Removed=1". The redirect ends the request.
        Response.Redirect(RedirectUrl & If(RedirectUrl.Contains("?"), "&", "?") & "Removed=1")
    End Sub

    ''' <summary>
    ''' Whitespace-only input counts as "no colour" and passes. Otherwise only "#" plus 3 or 6 hex
    ''' digits matches, so "#abc" and "#A1B2C3" pass while "abc" or "#abcd" fail.
    ''' </summary>
    Private Function IsColorCodeValid(ByVal color As String) As Boolean
        If color.Trim() = String.Empty Then
            Return True
        End If

        Dim regex As Regex = New Regex("^#([A-Fa-f0-9]{6}|[A-Fa-f0-9]{3})$")
        Return regex.IsMatch(color)
    End Function

    ''' <summary>
    ''' Called from Save after uploads are applied. The desktop logo is fitted into 385x100; when
    ''' GetResizedImageByteArray returns an empty array, the original bytes are kept.
    ''' </summary>
    Private Sub ResizeImages()
        ' Resize logo image
        If Skin.Logo IsNot Nothing AndAlso Skin.Logo.Length > 0 Then
            Using ms As New MemoryStream(Skin.Logo)
                Dim imageArray As Byte() = GetResizedImageByteArray(System.Drawing.Image.FromStream(ms), 385, 100)
                If imageArray.Length > 0 Then
                    Skin.Logo = imageArray
                End If
            End Using
        End If

        ' Resize mobile app logo image
        Dim mobileLogo As Byte() = Skin.Logo
        If Skin.LogoMobile IsNot Nothing AndAlso Skin.LogoMobile.Length > 0 Then
            mobileLogo = Skin.LogoMobile
        End If

        If mobileLogo IsNot Nothing AndAlso mobileLogo.Length > 0 Then
            Using ms As New MemoryStream(mobileLogo)
                Dim imageArray As Byte() = GetResizedImageByteArray(System.Drawing.Image.FromStream(ms), 60, 60)
                If imageArray.Length > 0 Then
                    Skin.LogoMobile = imageArray
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Scales by the smaller of the two ratios so both limits hold and the aspect ratio is kept.
    ''' With a 770x100 image and limits of 385x100, the ratios are 0.5 and 1.0, giving 385x50. With
    ''' a 200x400 image and limits of 60x60, the ratios are 0.3 and 0.15, giving 30x60.
    ''' </summary>
    Private Shared Function GetResizedImageByteArray(image As System.Drawing.Image, maxWidth As Integer, maxHeight As Integer) As Byte()
        Dim originalWidth As Double = image.Width
        Dim originalHeight As Double = image.Height
        Dim newWidth As Double = originalWidth
        Dim newHeight As Double = originalHeight

        If originalWidth > maxWidth OrElse originalHeight > maxHeight Then
            If maxWidth / originalWidth < maxHeight / originalHeight Then
                newWidth = originalWidth * (maxWidth / originalWidth)
                newHeight = originalHeight * (maxWidth / originalWidth)
            Else
                newWidth = originalWidth * (maxHeight / originalHeight)
                newHeight = originalHeight * (maxHeight / originalHeight)
            End If
        End If

        ' An empty array means the image already fits. Callers test for length 0 and keep the
        ' original bytes, so an unchanged image is never re-encoded.
        If Math.Abs(newWidth - originalWidth) > 0 OrElse Math.Abs(newHeight - originalHeight) > 0 Then
            Dim thumb As System.Drawing.Image = image.GetThumbnailImage(CInt(newWidth), CInt(newHeight), Nothing, IntPtr.Zero)

            Using memoryStream As New MemoryStream
                ' The thumbnail is encoded in the source image's own format rather than converted.
                thumb.Save(memoryStream, image.RawFormat)
                Return memoryStream.ToArray()
            End Using
        Else
            Return New Byte() {}
        End If
    End Function
#End Region
End Class
