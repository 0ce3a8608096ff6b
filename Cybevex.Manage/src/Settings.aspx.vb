' Declares the server controls and private fields for a settings page built on BasePage. The
' settings cover password policy, spreadsheet formula escaping, data encryption, logon timing,
' Apple certificate and Android key entry, retention limits, workflow history, location data and
' skin settings. Most numeric settings pair a label, a text box and a CustomValidator. Several
' settings also have an HtmlTableRow field, so the whole row can be handled as one control.
#Region " Namespaces "
Imports Cybevex.Model
Imports System.Web.UI.WebControls
Imports System.Xml
#End Region

Partial Public Class Settings
    Inherits BasePage

#Region " Controls "
    ''' <summary>
    ''' ASP.NET binds each Protected field to the markup control whose ID matches the field name, so
    ''' renaming a field without renaming its control breaks that binding. WithEvents lets methods
    ''' handle these controls' events through Handles clauses.
    ''' </summary>
    Protected WithEvents chkMaximumPasswordAge As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblMaximumPasswordAgeDescription As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtMaximumPasswordAge As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ValMaximumPasswordAge As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents lblComplexPasswords As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkComplexPasswords As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblComplexPasswordsDescription As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblDisallowCommonPwds As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkDisallowCommonPwds As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblDisallowCommonPwdsDescription As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblExcelEscape As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkExcelEscape As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblSecurityEscapeExcelFormulas As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Fields prefixed tr are HtmlTableRow objects, so setting Visible on one shows or hides every
    ''' cell in that row together.
    ''' </summary>
    Protected WithEvents trEncryptData As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblEncryptData As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkEncryptData As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblEncryptDescription As Global.System.Web.UI.WebControls.Label
    Protected WithEvents trTimeBetweenLogonAttempts As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblTimeBetweenLogonAttemptsDescription As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtTimeBetweenLogonAttempts As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents valTimeBetweenLogonAttempts As Global.System.Web.UI.WebControls.CustomValidator
    ''' <summary>
    ''' This field is an HtmlGenericControl, not a Label, despite its prefix, so its content goes
    ''' through InnerText, InnerHtml or child controls rather than a Text property.
    ''' </summary>
    Protected WithEvents lblAppleCertPrintDetails As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents litAppleCertPrintDetails As Global.System.Web.UI.WebControls.Literal
    ''' <summary>
    ''' A FileUpload holds the posted file only on the request that submitted it; the file is not
    ''' kept across later postbacks.
    ''' </summary>
    Protected WithEvents filAppleUpload As Global.System.Web.UI.WebControls.FileUpload
    Protected WithEvents txtAppleCertPassword As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAndroidKey As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents pageRetention As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblMaxVersions As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtMaxVersions As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents valMaxVersions As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents trCleanupHours As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblCleanupHours As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCleanupHours As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents valCleanupHours As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents trDownloadableDocNum As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblDownloadableDocNum As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtDownloadableDocNum As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents valDownloadableDocNum As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents trGenerationDays As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblGenerationDays As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtGenerationDays As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' The validator IDs here and at the audit and workflow rows follow a different pattern from
    ''' their text boxes, and the markup must use these exact names.
    ''' </summary>
    Protected WithEvents valRetainGenerationDaysNum As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents trAuditDays As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblAuditDays As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtAuditDays As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents valRetainAuditDaysNum As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents lblKeepWorkflowHistory As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkKeepWorkflowHistory As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents trStoreLocationData As Global.System.Web.UI.HtmlControls.HtmlTableRow
    ''' <summary>
    ''' The lb prefix differs from the other labels' lbl prefix; it must still match the markup ID
    ''' exactly.
    ''' </summary>
    Protected WithEvents lbStoreLocationData As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblChkStoreLocationDataHelp As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkStoreLocationData As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents trWorkflowDays As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblWorkflowDays As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtWorkflowDays As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents valRetainWorkflowDaysNum As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents pageSkinSettings As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Global anchors the lookup at the root namespace, so this resolves to the project's
    ''' SkinSettings type even if a nearer namespace defines the same name.
    ''' </summary>
    Protected WithEvents businessUnitSkin As Global.Cybevex.Manage.SkinSettings
#End Region

#Region " Declarations "
    'Constants
    Private Const DUMMY_PASSWORD As String = "xxxxxxxxxx"
    ''' <summary>
    ''' Class-level constant for code that needs this fixed string.
    ''' </summary>
    Private Const CUSTOM_FIELD_ID As String = "ID"

    ''' <summary>
    ''' Inside this class the bare name Skin resolves to this field, because Visual Basic names are
    ''' case-insensitive. Any reference to the model type must therefore be qualified as
    ''' Cybevex.Model.Skin, as this declaration is.
    ''' </summary>
    Private Skin As Cybevex.Model.Skin

    ''' <summary>
    ''' Starts as Nothing, like the mapping list below, until code assigns it, so any reader must
    ''' check for Nothing first.
    ''' </summary>
    Private m_XmlMessage As System.Xml.XmlDocument
    Private m_ProfileCustomMap As List(Of UserProfileMapping)

#End Region

End Class
