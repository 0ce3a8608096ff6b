<%@ Control Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.SkinSettings" %>
<asp:HiddenField ID="resetUrlCtrl" runat="server" />
<asp:Label ID="lblLogos" runat="server" />
<table>
<tr><td><asp:Label ID="lblSkinLogo" runat="server" AssociatedControlID="fileLogo" /><br /><asp:Label ID="lblSkinLogoHelp" runat="server" /></td>
<td><div id="spanLogo" runat="server"><asp:Image ID="logoPreviewThumb" runat="server" /> <asp:Image ID="logoPreview" runat="server" /></div><asp:FileUpload ID="fileLogo" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblSkinLogoMobile" runat="server" AssociatedControlID="fileMobile" /><br /><asp:Label ID="lblSkinLogoMobileHelp" runat="server" /></td>
<td><div id="span1" runat="server"><asp:Image ID="mobilePreview" runat="server" /></div><asp:FileUpload ID="fileMobile" runat="server" /></td></tr>
<tr><td></td><td><asp:Button ID="btnRemove" runat="server" OnClick="btnRemove_Click" CausesValidation="false" /></td></tr>
</table>
<asp:Label ID="lblHeader" runat="server" />
<table>
<tr><td><asp:Label ID="lblHeaderBackgroundColor" runat="server" AssociatedControlID="headerBackgroundColor" /><br /><asp:Label ID="lblHeaderBackgroundColorHelp" runat="server" /></td><td><asp:TextBox ID="headerBackgroundColor" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblHeaderFontColor" runat="server" AssociatedControlID="headerFontColor" /><br /><asp:Label ID="lblHeaderFontColorHelp" runat="server" /></td><td><asp:TextBox ID="headerFontColor" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblHeaderLinkColor" runat="server" AssociatedControlID="headerLinkColor" /><br /><asp:Label ID="lblHeaderLinkColorHelp" runat="server" /></td><td><asp:TextBox ID="headerLinkColor" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblHeaderFontHoverColor" runat="server" AssociatedControlID="headerFontHoverColor" /><br /><asp:Label ID="lblHeaderFontHoverColorHelp" runat="server" /></td><td><asp:TextBox ID="headerFontHoverColor" runat="server" /></td></tr>
</table>
<asp:Label ID="lblColorScheme" runat="server" />
<table>
<tr><td><asp:Label ID="lblPrimaryColor" runat="server" AssociatedControlID="primaryColor" /><br /><asp:Label ID="lblPrimaryColorHelp" runat="server" /></td><td><asp:TextBox ID="primaryColor" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblSecondaryColor" runat="server" AssociatedControlID="secondaryColor" /><br /><asp:Label ID="lblSecondaryColorHelp" runat="server" /></td><td><asp:TextBox ID="secondaryColor" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblTextLinkColor" runat="server" AssociatedControlID="textLinkColor" /><br /><asp:Label ID="lblTextLinkColorHelp" runat="server" /></td><td><asp:TextBox ID="textLinkColor" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblRequiredFieldBackground" runat="server" AssociatedControlID="RequiredFieldBackground" /><br /><asp:Label ID="lblRequiredFieldBackgroundHelp" runat="server" /></td><td><asp:TextBox ID="RequiredFieldBackground" runat="server" /></td></tr>
</table>
<asp:Panel ID="pnlMobileColorScheme" runat="server">
<asp:Label ID="lblMobileColorScheme" runat="server" />
<table>
<tr><td><asp:Label ID="lblAppBackgroundColor" runat="server" AssociatedControlID="appBackgroundColor" /><br /><asp:Label ID="lblAppBackgroundColorHelp" runat="server" /></td><td><asp:TextBox ID="appBackgroundColor" runat="server" /></td></tr>
</table>
</asp:Panel>
<asp:Panel ID="pnlProjectIconColors" runat="server">
<table>
<tr><td><asp:Label ID="lblCircleColors" runat="server" AssociatedControlID="circleColor1" /><br /><asp:Label ID="lblCircleColorsHelp" runat="server" /></td>
<td><asp:TextBox ID="circleColor1" runat="server" /> <asp:TextBox ID="circleColor2" runat="server" /> <asp:TextBox ID="circleColor3" runat="server" /> <asp:TextBox ID="circleColor4" runat="server" /></td></tr>
</table>
</asp:Panel>
<asp:Label ID="lblExampleLink" runat="server" />
<script type="text/javascript">
// Called after a save or a logo removal: asks Produce (the reset URL, with its skin-cache bypass flag) for the
// page once, so that Produce shows the new skin.
function updateSkin() {
    var field = document.getElementById('<%= resetUrlCtrl.ClientID %>');
    if (field && field.value) new Image().src = field.value;
}
</script>
