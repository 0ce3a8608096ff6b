Namespace Resources
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Web.Application.StronglyTypedResourceProxyBuilder", "15.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class Strings

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend Sub New()
            MyBase.New()
        End Sub

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Resources.Strings", Global.System.Reflection.Assembly.Load("App_GlobalResources"))
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property Accept() As String
            Get
                Return ResourceManager.GetString("Accept", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AccessDenied() As String
            Get
                Return ResourceManager.GetString("AccessDenied", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AccessToken() As String
            Get
                Return ResourceManager.GetString("AccessToken", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActiveDirectory() As String
            Get
                Return ResourceManager.GetString("ActiveDirectory", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActiveUsersOnly() As String
            Get
                Return ResourceManager.GetString("ActiveUsersOnly", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Add() As String
            Get
                Return ResourceManager.GetString("Add", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AddAll() As String
            Get
                Return ResourceManager.GetString("AddAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AddArrow() As String
            Get
                Return ResourceManager.GetString("AddArrow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AddCustom() As String
            Get
                Return ResourceManager.GetString("AddCustom", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Additional() As String
            Get
                Return ResourceManager.GetString("Additional", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AdditionalAnonymousProjects() As String
            Get
                Return ResourceManager.GetString("AdditionalAnonymousProjects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AdditionalInternalProjects() As String
            Get
                Return ResourceManager.GetString("AdditionalInternalProjects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AdditionalUserLicense() As String
            Get
                Return ResourceManager.GetString("AdditionalUserLicense", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AdditionalUsers() As String
            Get
                Return ResourceManager.GetString("AdditionalUsers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Address() As String
            Get
                Return ResourceManager.GetString("Address", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AddressLine1() As String
            Get
                Return ResourceManager.GetString("AddressLine1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AddressLine2() As String
            Get
                Return ResourceManager.GetString("AddressLine2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AdminAPIUsername() As String
            Get
                Return ResourceManager.GetString("AdminAPIUsername", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Administration() As String
            Get
                Return ResourceManager.GetString("Administration", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AdminLicenses() As String
            Get
                Return ResourceManager.GetString("AdminLicenses", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property All() As String
            Get
                Return ResourceManager.GetString("All", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AllExceptPreview() As String
            Get
                Return ResourceManager.GetString("AllExceptPreview", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AllowComments() As String
            Get
                Return ResourceManager.GetString("AllowComments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AllowOfflineLaunch() As String
            Get
                Return ResourceManager.GetString("AllowOfflineLaunch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AllowPreview() As String
            Get
                Return ResourceManager.GetString("AllowPreview", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AllowRestartWhenFinished() As String
            Get
                Return ResourceManager.GetString("AllowRestartWhenFinished", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AllowSave() As String
            Get
                Return ResourceManager.GetString("AllowSave", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AllUnapproved() As String
            Get
                Return ResourceManager.GetString("AllUnapproved", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AllUsers() As String
            Get
                Return ResourceManager.GetString("AllUsers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Amount() As String
            Get
                Return ResourceManager.GetString("Amount", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Analytics() As String
            Get
                Return ResourceManager.GetString("Analytics", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AndroidPushNotificationsServerKey() As String
            Get
                Return ResourceManager.GetString("AndroidPushNotificationsServerKey", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AndroidSettings() As String
            Get
                Return ResourceManager.GetString("AndroidSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AnonymousProjectLicenses() As String
            Get
                Return ResourceManager.GetString("AnonymousProjectLicenses", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AnonymousUsers() As String
            Get
                Return ResourceManager.GetString("AnonymousUsers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AnswerFile() As String
            Get
                Return ResourceManager.GetString("AnswerFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AnswerFileDataHelp() As String
            Get
                Return ResourceManager.GetString("AnswerFileDataHelp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Approve() As String
            Get
                Return ResourceManager.GetString("Approve", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Approved() As String
            Get
                Return ResourceManager.GetString("Approved", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ApproveFor() As String
            Get
                Return ResourceManager.GetString("ApproveFor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ApproveIndefinitely() As String
            Get
                Return ResourceManager.GetString("ApproveIndefinitely", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ApproveNow() As String
            Get
                Return ResourceManager.GetString("ApproveNow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ApproveUntil() As String
            Get
                Return ResourceManager.GetString("ApproveUntil", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ApproveVersion() As String
            Get
                Return ResourceManager.GetString("ApproveVersion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property April() As String
            Get
                Return ResourceManager.GetString("April", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Assigned() As String
            Get
                Return ResourceManager.GetString("Assigned", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AssignedTo() As String
            Get
                Return ResourceManager.GetString("AssignedTo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AssignedToUserName() As String
            Get
                Return ResourceManager.GetString("AssignedToUserName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Attachment() As String
            Get
                Return ResourceManager.GetString("Attachment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AttachmentEdit() As String
            Get
                Return ResourceManager.GetString("AttachmentEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AttemptError() As String
            Get
                Return ResourceManager.GetString("AttemptError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AttemptInfo() As String
            Get
                Return ResourceManager.GetString("AttemptInfo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AttemptWarning() As String
            Get
                Return ResourceManager.GetString("AttemptWarning", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property August() As String
            Get
                Return ResourceManager.GetString("August", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AutoCreateInProgressForms() As String
            Get
                Return ResourceManager.GetString("AutoCreateInProgressForms", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AutoCreateInProgressFormsTooltip() As String
            Get
                Return ResourceManager.GetString("AutoCreateInProgressFormsTooltip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AvailabilityDateTooltip() As String
            Get
                Return ResourceManager.GetString("AvailabilityDateTooltip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AvailabilityEndDateMustBeFuture() As String
            Get
                Return ResourceManager.GetString("AvailabilityEndDateMustBeFuture", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AvailableDisplayFields() As String
            Get
                Return ResourceManager.GetString("AvailableDisplayFields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AvailableFilterFields() As String
            Get
                Return ResourceManager.GetString("AvailableFilterFields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AvailableSchemaFields() As String
            Get
                Return ResourceManager.GetString("AvailableSchemaFields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AverageTime() As String
            Get
                Return ResourceManager.GetString("AverageTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Back() As String
            Get
                Return ResourceManager.GetString("Back", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BrowserTabName() As String
            Get
                Return ResourceManager.GetString("BrowserTabName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BrowserTabNameToolTip() As String
            Get
                Return ResourceManager.GetString("BrowserTabNameToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Buy() As String
            Get
                Return ResourceManager.GetString("Buy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Cache() As String
            Get
                Return ResourceManager.GetString("Cache", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CacheExpiryHelp() As String
            Get
                Return ResourceManager.GetString("CacheExpiryHelp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CacheUseAnswerFile() As String
            Get
                Return ResourceManager.GetString("CacheUseAnswerFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CacheWarning() As String
            Get
                Return ResourceManager.GetString("CacheWarning", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Cancel() As String
            Get
                Return ResourceManager.GetString("Cancel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CancelAll() As String
            Get
                Return ResourceManager.GetString("CancelAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Cancelled() As String
            Get
                Return ResourceManager.GetString("Cancelled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CancelSubscription() As String
            Get
                Return ResourceManager.GetString("CancelSubscription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CardWarningMessage1() As String
            Get
                Return ResourceManager.GetString("CardWarningMessage1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CardWarningMessage2() As String
            Get
                Return ResourceManager.GetString("CardWarningMessage2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Categories() As String
            Get
                Return ResourceManager.GetString("Categories", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Category() As String
            Get
                Return ResourceManager.GetString("Category", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CategoryEdit() As String
            Get
                Return ResourceManager.GetString("CategoryEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CellOutput() As String
            Get
                Return ResourceManager.GetString("CellOutput", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Certificate() As String
            Get
                Return ResourceManager.GetString("Certificate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CertificateNotFound() As String
            Get
                Return ResourceManager.GetString("CertificateNotFound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CertThumbprint() As String
            Get
                Return ResourceManager.GetString("CertThumbprint", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CertUpload() As String
            Get
                Return ResourceManager.GetString("CertUpload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Change() As String
            Get
                Return ResourceManager.GetString("Change", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ChangePassword() As String
            Get
                Return ResourceManager.GetString("ChangePassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Changesettings() As String
            Get
                Return ResourceManager.GetString("Changesettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckSignature() As String
            Get
                Return ResourceManager.GetString("CheckSignature", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ChooseMonth() As String
            Get
                Return ResourceManager.GetString("ChooseMonth", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ChooseYear() As String
            Get
                Return ResourceManager.GetString("ChooseYear", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClassString() As String
            Get
                Return ResourceManager.GetString("ClassString", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CleanupHours() As String
            Get
                Return ResourceManager.GetString("CleanupHours", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CleanupHoursToolTip() As String
            Get
                Return ResourceManager.GetString("CleanupHoursToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClearSelection() As String
            Get
                Return ResourceManager.GetString("ClearSelection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Close() As String
            Get
                Return ResourceManager.GetString("Close", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Code() As String
            Get
                Return ResourceManager.GetString("Code", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Comment() As String
            Get
                Return ResourceManager.GetString("Comment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CommentPin() As String
            Get
                Return ResourceManager.GetString("CommentPin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CommentPinned() As String
            Get
                Return ResourceManager.GetString("CommentPinned", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Company() As String
            Get
                Return ResourceManager.GetString("Company", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Compare() As String
            Get
                Return ResourceManager.GetString("Compare", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CompareTooltip() As String
            Get
                Return ResourceManager.GetString("CompareTooltip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Completed() As String
            Get
                Return ResourceManager.GetString("Completed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmAddNewUserSubscriptionMsg() As String
            Get
                Return ResourceManager.GetString("ConfirmAddNewUserSubscriptionMsg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmContinueMessage() As String
            Get
                Return ResourceManager.GetString("ConfirmContinueMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmDelete() As String
            Get
                Return ResourceManager.GetString("ConfirmDelete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmFolderDelete() As String
            Get
                Return ResourceManager.GetString("ConfirmFolderDelete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmNewPassword() As String
            Get
                Return ResourceManager.GetString("ConfirmNewPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmNoAccess() As String
            Get
                Return ResourceManager.GetString("ConfirmNoAccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmPassword() As String
            Get
                Return ResourceManager.GetString("ConfirmPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmRemove() As String
            Get
                Return ResourceManager.GetString("ConfirmRemove", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmTerminate() As String
            Get
                Return ResourceManager.GetString("ConfirmTerminate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmTrialAddMessage() As String
            Get
                Return ResourceManager.GetString("ConfirmTrialAddMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConnectionAttributes() As String
            Get
                Return ResourceManager.GetString("ConnectionAttributes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConnectionErrMessage() As String
            Get
                Return ResourceManager.GetString("ConnectionErrMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConnectionSuccessful() As String
            Get
                Return ResourceManager.GetString("ConnectionSuccessful", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConnectionType() As String
            Get
                Return ResourceManager.GetString("ConnectionType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Connector() As String
            Get
                Return ResourceManager.GetString("Connector", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Connectors() As String
            Get
                Return ResourceManager.GetString("Connectors", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConnectorSettings() As String
            Get
                Return ResourceManager.GetString("ConnectorSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConnectWithProvided() As String
            Get
                Return ResourceManager.GetString("ConnectWithProvided", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Contact() As String
            Get
                Return ResourceManager.GetString("Contact", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Contacts() As String
            Get
                Return ResourceManager.GetString("Contacts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Containing() As String
            Get
                Return ResourceManager.GetString("Containing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContentApproval() As String
            Get
                Return ResourceManager.GetString("ContentApproval", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContentApprovalMessage() As String
            Get
                Return ResourceManager.GetString("ContentApprovalMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Contentapprover() As String
            Get
                Return ResourceManager.GetString("Contentapprover", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContentFolderEdit() As String
            Get
                Return ResourceManager.GetString("ContentFolderEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContentImage() As String
            Get
                Return ResourceManager.GetString("ContentImage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContentItem() As String
            Get
                Return ResourceManager.GetString("ContentItem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContentItemDeleteMessage() As String
            Get
                Return ResourceManager.GetString("ContentItemDeleteMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContentItemNew() As String
            Get
                Return ResourceManager.GetString("ContentItemNew", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContentItemSelectMessage() As String
            Get
                Return ResourceManager.GetString("ContentItemSelectMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContentLibrary() As String
            Get
                Return ResourceManager.GetString("ContentLibrary", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContentType() As String
            Get
                Return ResourceManager.GetString("ContentType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContentUpdateComment() As String
            Get
                Return ResourceManager.GetString("ContentUpdateComment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContentVersions() As String
            Get
                Return ResourceManager.GetString("ContentVersions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContinueString() As String
            Get
                Return ResourceManager.GetString("ContinueString", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CopyToClipboard() As String
            Get
                Return ResourceManager.GetString("CopyToClipboard", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Country() As String
            Get
                Return ResourceManager.GetString("Country", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateCopy() As String
            Get
                Return ResourceManager.GetString("CreateCopy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Created() As String
            Get
                Return ResourceManager.GetString("Created", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateOutline() As String
            Get
                Return ResourceManager.GetString("CreateOutline", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateUsers() As String
            Get
                Return ResourceManager.GetString("CreateUsers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateUsersTooltip() As String
            Get
                Return ResourceManager.GetString("CreateUsersTooltip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Credentials() As String
            Get
                Return ResourceManager.GetString("Credentials", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CSV() As String
            Get
                Return ResourceManager.GetString("CSV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Custom() As String
            Get
                Return ResourceManager.GetString("Custom", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CustomFieldEdit() As String
            Get
                Return ResourceManager.GetString("CustomFieldEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CustomFields() As String
            Get
                Return ResourceManager.GetString("CustomFields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CustomisableTextAndMessages() As String
            Get
                Return ResourceManager.GetString("CustomisableTextAndMessages", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CVN() As String
            Get
                Return ResourceManager.GetString("CVN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Daily() As String
            Get
                Return ResourceManager.GetString("Daily", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dashboard() As String
            Get
                Return ResourceManager.GetString("Dashboard", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DataFile() As String
            Get
                Return ResourceManager.GetString("DataFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DataObjectEdit() As String
            Get
                Return ResourceManager.GetString("DataObjectEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DataObjectName() As String
            Get
                Return ResourceManager.GetString("DataObjectName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DataObjects() As String
            Get
                Return ResourceManager.GetString("DataObjects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DataSource() As String
            Get
                Return ResourceManager.GetString("DataSource", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DataSourceEdit() As String
            Get
                Return ResourceManager.GetString("DataSourceEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DataSourceFunction() As String
            Get
                Return ResourceManager.GetString("DataSourceFunction", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DataSourceName() As String
            Get
                Return ResourceManager.GetString("DataSourceName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Datasources() As String
            Get
                Return ResourceManager.GetString("Datasources", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DateAssigned() As String
            Get
                Return ResourceManager.GetString("DateAssigned", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DateCompleted() As String
            Get
                Return ResourceManager.GetString("DateCompleted", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DateCreated() As String
            Get
                Return ResourceManager.GetString("DateCreated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DateModified() As String
            Get
                Return ResourceManager.GetString("DateModified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DateSelectErrMessage() As String
            Get
                Return ResourceManager.GetString("DateSelectErrMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DateString() As String
            Get
                Return ResourceManager.GetString("DateString", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DateUtc() As String
            Get
                Return ResourceManager.GetString("DateUtc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Day() As String
            Get
                Return ResourceManager.GetString("Day", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Days() As String
            Get
                Return ResourceManager.GetString("Days", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property December() As String
            Get
                Return ResourceManager.GetString("December", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultCopies() As String
            Get
                Return ResourceManager.GetString("DefaultCopies", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultCulture() As String
            Get
                Return ResourceManager.GetString("DefaultCulture", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultDashboard() As String
            Get
                Return ResourceManager.GetString("DefaultDashboard", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultData() As String
            Get
                Return ResourceManager.GetString("DefaultData", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultDomain() As String
            Get
                Return ResourceManager.GetString("DefaultDomain", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultDuplex() As String
            Get
                Return ResourceManager.GetString("DefaultDuplex", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultLanguage() As String
            Get
                Return ResourceManager.GetString("DefaultLanguage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultLogInteraction() As String
            Get
                Return ResourceManager.GetString("DefaultLogInteraction", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultOracleConnectionString() As String
            Get
                Return ResourceManager.GetString("DefaultOracleConnectionString", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultPassword() As String
            Get
                Return ResourceManager.GetString("DefaultPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultPdfEmbedFonts() As String
            Get
                Return ResourceManager.GetString("DefaultPdfEmbedFonts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultPrinterName() As String
            Get
                Return ResourceManager.GetString("DefaultPrinterName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultRootUrl() As String
            Get
                Return ResourceManager.GetString("DefaultRootUrl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Defaults() As String
            Get
                Return ResourceManager.GetString("Defaults", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultSecretkey() As String
            Get
                Return ResourceManager.GetString("DefaultSecretkey", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultSourceTrayName() As String
            Get
                Return ResourceManager.GetString("DefaultSourceTrayName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultSQLServerConnectionString() As String
            Get
                Return ResourceManager.GetString("DefaultSQLServerConnectionString", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultString() As String
            Get
                Return ResourceManager.GetString("DefaultString", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultText() As String
            Get
                Return ResourceManager.GetString("DefaultText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultTimezone() As String
            Get
                Return ResourceManager.GetString("DefaultTimezone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultUsername() As String
            Get
                Return ResourceManager.GetString("DefaultUsername", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultWebhookURLendpoint() As String
            Get
                Return ResourceManager.GetString("DefaultWebhookURLendpoint", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefinitionDetails() As String
            Get
                Return ResourceManager.GetString("DefinitionDetails", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Definitions() As String
            Get
                Return ResourceManager.GetString("Definitions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Delete() As String
            Get
                Return ResourceManager.GetString("Delete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeleteAfterWait() As String
            Get
                Return ResourceManager.GetString("DeleteAfterWait", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Deleted() As String
            Get
                Return ResourceManager.GetString("Deleted", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeleteFolder() As String
            Get
                Return ResourceManager.GetString("DeleteFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeleteSelectedContentItems() As String
            Get
                Return ResourceManager.GetString("DeleteSelectedContentItems", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Demo() As String
            Get
                Return ResourceManager.GetString("Demo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Description() As String
            Get
                Return ResourceManager.GetString("Description", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Design() As String
            Get
                Return ResourceManager.GetString("Design", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DesignApp() As String
            Get
                Return ResourceManager.GetString("DesignApp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DesignProjectHelp() As String
            Get
                Return ResourceManager.GetString("DesignProjectHelp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Designprojects() As String
            Get
                Return ResourceManager.GetString("Designprojects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DirectoryServices() As String
            Get
                Return ResourceManager.GetString("DirectoryServices", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DisableAccount() As String
            Get
                Return ResourceManager.GetString("DisableAccount", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DisplayFields() As String
            Get
                Return ResourceManager.GetString("DisplayFields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DisplayFilter() As String
            Get
                Return ResourceManager.GetString("DisplayFilter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DisplayName() As String
            Get
                Return ResourceManager.GetString("DisplayName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Document() As String
            Get
                Return ResourceManager.GetString("Document", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocumentFragment() As String
            Get
                Return ResourceManager.GetString("DocumentFragment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocumentFragmentEdit() As String
            Get
                Return ResourceManager.GetString("DocumentFragmentEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocumentFragments() As String
            Get
                Return ResourceManager.GetString("DocumentFragments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocumentOutput() As String
            Get
                Return ResourceManager.GetString("DocumentOutput", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocumentsGenerated() As String
            Get
                Return ResourceManager.GetString("DocumentsGenerated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocumentText() As String
            Get
                Return ResourceManager.GetString("DocumentText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocuSign() As String
            Get
                Return ResourceManager.GetString("DocuSign", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocxDefaultFormat() As String
            Get
                Return ResourceManager.GetString("DocxDefaultFormat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DoesNotMeetSecuritySettings() As String
            Get
                Return ResourceManager.GetString("DoesNotMeetSecuritySettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Download() As String
            Get
                Return ResourceManager.GetString("Download", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DownloadableDocNumToolTip() As String
            Get
                Return ResourceManager.GetString("DownloadableDocNumToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DownloadExistingAttachment() As String
            Get
                Return ResourceManager.GetString("DownloadExistingAttachment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DownloadExistingFragment() As String
            Get
                Return ResourceManager.GetString("DownloadExistingFragment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Duration() As String
            Get
                Return ResourceManager.GetString("Duration", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Edit() As String
            Get
                Return ResourceManager.GetString("Edit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EditFolder() As String
            Get
                Return ResourceManager.GetString("EditFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Ellipse() As String
            Get
                Return ResourceManager.GetString("Ellipse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Email() As String
            Get
                Return ResourceManager.GetString("Email", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EmailIndividualGroupMembers() As String
            Get
                Return ResourceManager.GetString("EmailIndividualGroupMembers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EmbeddedSigningReturnUrl() As String
            Get
                Return ResourceManager.GetString("EmbeddedSigningReturnUrl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EmbedFonts() As String
            Get
                Return ResourceManager.GetString("EmbedFonts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EnableAuditing() As String
            Get
                Return ResourceManager.GetString("EnableAuditing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EnableAuditingToolTip() As String
            Get
                Return ResourceManager.GetString("EnableAuditingToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Enabled() As String
            Get
                Return ResourceManager.GetString("Enabled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EncryptData() As String
            Get
                Return ResourceManager.GetString("EncryptData", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EncryptDataDescription() As String
            Get
                Return ResourceManager.GetString("EncryptDataDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EndAfter() As String
            Get
                Return ResourceManager.GetString("EndAfter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EndBy() As String
            Get
                Return ResourceManager.GetString("EndBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EndUserLicenseAgreement() As String
            Get
                Return ResourceManager.GetString("EndUserLicenseAgreement", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EndUserLicenseAgreementHTML() As String
            Get
                Return ResourceManager.GetString("EndUserLicenseAgreementHTML", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EndUserLicenseAgreementToolTip() As String
            Get
                Return ResourceManager.GetString("EndUserLicenseAgreementToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EnforceValidation() As String
            Get
                Return ResourceManager.GetString("EnforceValidation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorString() As String
            Get
                Return ResourceManager.GetString("ErrorString", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Every() As String
            Get
                Return ResourceManager.GetString("Every", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Everyweekday() As String
            Get
                Return ResourceManager.GetString("Everyweekday", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExcludedField() As String
            Get
                Return ResourceManager.GetString("ExcludedField", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExcludedFields() As String
            Get
                Return ResourceManager.GetString("ExcludedFields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Expired() As String
            Get
                Return ResourceManager.GetString("Expired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExpiresOn() As String
            Get
                Return ResourceManager.GetString("ExpiresOn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Expiry() As String
            Get
                Return ResourceManager.GetString("Expiry", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExpiryDate() As String
            Get
                Return ResourceManager.GetString("ExpiryDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExpiryDateMustBeFuture() As String
            Get
                Return ResourceManager.GetString("ExpiryDateMustBeFuture", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExpiryWarningMessage() As String
            Get
                Return ResourceManager.GetString("ExpiryWarningMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Export() As String
            Get
                Return ResourceManager.GetString("Export", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExportConnectionAttributes() As String
            Get
                Return ResourceManager.GetString("ExportConnectionAttributes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExportDefaultData() As String
            Get
                Return ResourceManager.GetString("ExportDefaultData", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExternalGroup() As String
            Get
                Return ResourceManager.GetString("ExternalGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Fail() As String
            Get
                Return ResourceManager.GetString("Fail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Failed() As String
            Get
                Return ResourceManager.GetString("Failed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FailedJavascriptNotEnabled() As String
            Get
                Return ResourceManager.GetString("FailedJavascriptNotEnabled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FailedLogin() As String
            Get
                Return ResourceManager.GetString("FailedLogin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FailedLoginDuplicate() As String
            Get
                Return ResourceManager.GetString("FailedLoginDuplicate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FailedLoginTooQuickly() As String
            Get
                Return ResourceManager.GetString("FailedLoginTooQuickly", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FailedTooManyRequestsFromAddress() As String
            Get
                Return ResourceManager.GetString("FailedTooManyRequestsFromAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FaxNumber() As String
            Get
                Return ResourceManager.GetString("FaxNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property February() As String
            Get
                Return ResourceManager.GetString("February", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FieldLength() As String
            Get
                Return ResourceManager.GetString("FieldLength", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property File() As String
            Get
                Return ResourceManager.GetString("File", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileNotValid() As String
            Get
                Return ResourceManager.GetString("FileNotValid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileType() As String
            Get
                Return ResourceManager.GetString("FileType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FilterFields() As String
            Get
                Return ResourceManager.GetString("FilterFields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FinishDate() As String
            Get
                Return ResourceManager.GetString("FinishDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property First() As String
            Get
                Return ResourceManager.GetString("First", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FirstName() As String
            Get
                Return ResourceManager.GetString("FirstName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Folder() As String
            Get
                Return ResourceManager.GetString("Folder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FolderEdit() As String
            Get
                Return ResourceManager.GetString("FolderEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FolderHelp() As String
            Get
                Return ResourceManager.GetString("FolderHelp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FolderName() As String
            Get
                Return ResourceManager.GetString("FolderName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FolderNewProject() As String
            Get
                Return ResourceManager.GetString("FolderNewProject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Folders() As String
            Get
                Return ResourceManager.GetString("Folders", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FoldersHelp() As String
            Get
                Return ResourceManager.GetString("FoldersHelp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ForceUnlock() As String
            Get
                Return ResourceManager.GetString("ForceUnlock", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Form() As String
            Get
                Return ResourceManager.GetString("Form", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Format() As String
            Get
                Return ResourceManager.GetString("Format", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FormInteractionLog() As String
            Get
                Return ResourceManager.GetString("FormInteractionLog", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FormLinkLabelText() As String
            Get
                Return ResourceManager.GetString("FormLinkLabelText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Forms() As String
            Get
                Return ResourceManager.GetString("Forms", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FormSummaryQuestion() As String
            Get
                Return ResourceManager.GetString("FormSummaryQuestion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Fourth() As String
            Get
                Return ResourceManager.GetString("Fourth", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Fragment() As String
            Get
                Return ResourceManager.GetString("Fragment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FragmentPage() As String
            Get
                Return ResourceManager.GetString("FragmentPage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FragmentPortion() As String
            Get
                Return ResourceManager.GetString("FragmentPortion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FragmentProjects() As String
            Get
                Return ResourceManager.GetString("FragmentProjects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FragmentProjectsHelp() As String
            Get
                Return ResourceManager.GetString("FragmentProjectsHelp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Free() As String
            Get
                Return ResourceManager.GetString("Free", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Friday() As String
            Get
                Return ResourceManager.GetString("Friday", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property From() As String
            Get
                Return ResourceManager.GetString("From", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FromAddress() As String
            Get
                Return ResourceManager.GetString("FromAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FromEmailAddress() As String
            Get
                Return ResourceManager.GetString("FromEmailAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FromEmailAddressToolTip() As String
            Get
                Return ResourceManager.GetString("FromEmailAddressToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FullName() As String
            Get
                Return ResourceManager.GetString("FullName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GenDocStamp() As String
            Get
                Return ResourceManager.GetString("GenDocStamp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GenDocStampToolTip() As String
            Get
                Return ResourceManager.GetString("GenDocStampToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property General() As String
            Get
                Return ResourceManager.GetString("General", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GenerateNewKey() As String
            Get
                Return ResourceManager.GetString("GenerateNewKey", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GoogleAnalytics() As String
            Get
                Return ResourceManager.GetString("GoogleAnalytics", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GoogleAnalyticsToolTip() As String
            Get
                Return ResourceManager.GetString("GoogleAnalyticsToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GreaterThanNumber() As String
            Get
                Return ResourceManager.GetString("GreaterThanNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Group() As String
            Get
                Return ResourceManager.GetString("Group", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupAddress() As String
            Get
                Return ResourceManager.GetString("GroupAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupAddressEdit() As String
            Get
                Return ResourceManager.GetString("GroupAddressEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupEdit() As String
            Get
                Return ResourceManager.GetString("GroupEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupHelp() As String
            Get
                Return ResourceManager.GetString("GroupHelp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupName() As String
            Get
                Return ResourceManager.GetString("GroupName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Groups() As String
            Get
                Return ResourceManager.GetString("Groups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HelpText() As String
            Get
                Return ResourceManager.GetString("HelpText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HideNavigationPane() As String
            Get
                Return ResourceManager.GetString("HideNavigationPane", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HideNavigationPaneTooltip() As String
            Get
                Return ResourceManager.GetString("HideNavigationPaneTooltip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HierarchicalMethod() As String
            Get
                Return ResourceManager.GetString("HierarchicalMethod", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HierarchicalXPath() As String
            Get
                Return ResourceManager.GetString("HierarchicalXPath", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property History() As String
            Get
                Return ResourceManager.GetString("History", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Hourly() As String
            Get
                Return ResourceManager.GetString("Hourly", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Hours() As String
            Get
                Return ResourceManager.GetString("Hours", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ID() As String
            Get
                Return ResourceManager.GetString("ID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IdentityLoginUrl() As String
            Get
                Return ResourceManager.GetString("IdentityLoginUrl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IdentityLogoutUrl() As String
            Get
                Return ResourceManager.GetString("IdentityLogoutUrl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Image() As String
            Get
                Return ResourceManager.GetString("Image", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ImageEdit() As String
            Get
                Return ResourceManager.GetString("ImageEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Images() As String
            Get
                Return ResourceManager.GetString("Images", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ImageType() As String
            Get
                Return ResourceManager.GetString("ImageType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Import() As String
            Get
                Return ResourceManager.GetString("Import", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ImportedModifiedDate() As String
            Get
                Return ResourceManager.GetString("ImportedModifiedDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ImportedVersion() As String
            Get
                Return ResourceManager.GetString("ImportedVersion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ImportFailed() As String
            Get
                Return ResourceManager.GetString("ImportFailed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ImportGroup() As String
            Get
                Return ResourceManager.GetString("ImportGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ImportHelp() As String
            Get
                Return ResourceManager.GetString("ImportHelp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ImportMessages() As String
            Get
                Return ResourceManager.GetString("ImportMessages", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ImportProjectToTenant() As String
            Get
                Return ResourceManager.GetString("ImportProjectToTenant", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InactiveUsersOnly() As String
            Get
                Return ResourceManager.GetString("InactiveUsersOnly", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IncludeScheduled() As String
            Get
                Return ResourceManager.GetString("IncludeScheduled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IncludeTerminated() As String
            Get
                Return ResourceManager.GetString("IncludeTerminated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IncludeText() As String
            Get
                Return ResourceManager.GetString("IncludeText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Talrarix() As String
            Get
                Return ResourceManager.GetString("Talrarix", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TalrarixCertificate() As String
            Get
                Return ResourceManager.GetString("TalrarixCertificate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TalrarixDeviceLog() As String
            Get
                Return ResourceManager.GetString("TalrarixDeviceLog", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TalrarixGroup() As String
            Get
                Return ResourceManager.GetString("TalrarixGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TalrarixInteractionLog() As String
            Get
                Return ResourceManager.GetString("TalrarixInteractionLog", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TalrarixInteractionLogDropOff() As String
            Get
                Return ResourceManager.GetString("TalrarixInteractionLogDropOff", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TalrarixInteractionLogInteractionTime() As String
            Get
                Return ResourceManager.GetString("TalrarixInteractionLogInteractionTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TalrarixInteractionLogPage() As String
            Get
                Return ResourceManager.GetString("TalrarixInteractionLogPage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TalrarixInteractionLogSave() As String
            Get
                Return ResourceManager.GetString("TalrarixInteractionLogSave", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TalrarixProject() As String
            Get
                Return ResourceManager.GetString("TalrarixProject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TalrarixProjectPageLog() As String
            Get
                Return ResourceManager.GetString("TalrarixProjectPageLog", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TalrarixResults() As String
            Get
                Return ResourceManager.GetString("TalrarixResults", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TalrarixUser() As String
            Get
                Return ResourceManager.GetString("TalrarixUser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TalrarixUsers() As String
            Get
                Return ResourceManager.GetString("TalrarixUsers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TalrarixWorkflow() As String
            Get
                Return ResourceManager.GetString("TalrarixWorkflow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InfoContentFolderGroups() As String
            Get
                Return ResourceManager.GetString("InfoContentFolderGroups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InfoFolderGroups() As String
            Get
                Return ResourceManager.GetString("InfoFolderGroups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InfoGroupRoles() As String
            Get
                Return ResourceManager.GetString("InfoGroupRoles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InfoImageType() As String
            Get
                Return ResourceManager.GetString("InfoImageType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InfoProjectFolders() As String
            Get
                Return ResourceManager.GetString("InfoProjectFolders", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Information() As String
            Get
                Return ResourceManager.GetString("Information", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InfoRolePermissions() As String
            Get
                Return ResourceManager.GetString("InfoRolePermissions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InfoUserGroups() As String
            Get
                Return ResourceManager.GetString("InfoUserGroups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InfoUserRoles() As String
            Get
                Return ResourceManager.GetString("InfoUserRoles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InheritedPermission() As String
            Get
                Return ResourceManager.GetString("InheritedPermission", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IntegratorKey() As String
            Get
                Return ResourceManager.GetString("IntegratorKey", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CybevexDigitalDashboard() As String
            Get
                Return ResourceManager.GetString("CybevexDigitalDashboard", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CybevexGroup() As String
            Get
                Return ResourceManager.GetString("CybevexGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InternalProjectLicenses() As String
            Get
                Return ResourceManager.GetString("InternalProjectLicenses", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidAnalyticsKey() As String
            Get
                Return ResourceManager.GetString("InvalidAnalyticsKey", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidAnonymousKey() As String
            Get
                Return ResourceManager.GetString("InvalidAnonymousKey", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidAvailabilityDates() As String
            Get
                Return ResourceManager.GetString("InvalidAvailabilityDates", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidCertificate() As String
            Get
                Return ResourceManager.GetString("InvalidCertificate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidDocUpload() As String
            Get
                Return ResourceManager.GetString("InvalidDocUpload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidEndByDate() As String
            Get
                Return ResourceManager.GetString("InvalidEndByDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidExpiryDate() As String
            Get
                Return ResourceManager.GetString("InvalidExpiryDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidFinishDate() As String
            Get
                Return ResourceManager.GetString("InvalidFinishDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidPattern() As String
            Get
                Return ResourceManager.GetString("InvalidPattern", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidProductKey() As String
            Get
                Return ResourceManager.GetString("InvalidProductKey", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidRecurrencePattern() As String
            Get
                Return ResourceManager.GetString("InvalidRecurrencePattern", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidStartDate() As String
            Get
                Return ResourceManager.GetString("InvalidStartDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidStartFinishDate() As String
            Get
                Return ResourceManager.GetString("InvalidStartFinishDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidStartTime() As String
            Get
                Return ResourceManager.GetString("InvalidStartTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidTime() As String
            Get
                Return ResourceManager.GetString("InvalidTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property iOSPushSettings() As String
            Get
                Return ResourceManager.GetString("iOSPushSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Issuer() As String
            Get
                Return ResourceManager.GetString("Issuer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property January() As String
            Get
                Return ResourceManager.GetString("January", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property JobTitle() As String
            Get
                Return ResourceManager.GetString("JobTitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property July() As String
            Get
                Return ResourceManager.GetString("July", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property June() As String
            Get
                Return ResourceManager.GetString("June", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property KeepWorkflowHistory() As String
            Get
                Return ResourceManager.GetString("KeepWorkflowHistory", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property KeepWorkflowHistoryToolTip() As String
            Get
                Return ResourceManager.GetString("KeepWorkflowHistoryToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property KeyCopied() As String
            Get
                Return ResourceManager.GetString("KeyCopied", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Language() As String
            Get
                Return ResourceManager.GetString("Language", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Last() As String
            Get
                Return ResourceManager.GetString("Last", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LastAssignment() As String
            Get
                Return ResourceManager.GetString("LastAssignment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LastFailedSamlLogin() As String
            Get
                Return ResourceManager.GetString("LastFailedSamlLogin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LastName() As String
            Get
                Return ResourceManager.GetString("LastName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LatestVersion() As String
            Get
                Return ResourceManager.GetString("LatestVersion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Layout() As String
            Get
                Return ResourceManager.GetString("Layout", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LayoutOpt() As String
            Get
                Return ResourceManager.GetString("LayoutOpt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Less() As String
            Get
                Return ResourceManager.GetString("Less", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Level() As String
            Get
                Return ResourceManager.GetString("Level", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LicenseDemo() As String
            Get
                Return ResourceManager.GetString("LicenseDemo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LicenseExcceded() As String
            Get
                Return ResourceManager.GetString("LicenseExcceded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LicenseExpiredOn() As String
            Get
                Return ResourceManager.GetString("LicenseExpiredOn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LicenseExpiry() As String
            Get
                Return ResourceManager.GetString("LicenseExpiry", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LicenseHolder() As String
            Get
                Return ResourceManager.GetString("LicenseHolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LicenseHolderAlreadyUsed() As String
            Get
                Return ResourceManager.GetString("LicenseHolderAlreadyUsed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LicenseHolderEmpty() As String
            Get
                Return ResourceManager.GetString("LicenseHolderEmpty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LicenseInvalid() As String
            Get
                Return ResourceManager.GetString("LicenseInvalid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LicenseKeyAlreadyUsed() As String
            Get
                Return ResourceManager.GetString("LicenseKeyAlreadyUsed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LicenseManager() As String
            Get
                Return ResourceManager.GetString("LicenseManager", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LicenseNewSiteOnly() As String
            Get
                Return ResourceManager.GetString("LicenseNewSiteOnly", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LicenseType() As String
            Get
                Return ResourceManager.GetString("LicenseType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Licensing() As String
            Get
                Return ResourceManager.GetString("Licensing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Link() As String
            Get
                Return ResourceManager.GetString("Link", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LinkGroup() As String
            Get
                Return ResourceManager.GetString("LinkGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Location() As String
            Get
                Return ResourceManager.GetString("Location", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Lock() As String
            Get
                Return ResourceManager.GetString("Lock", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Locked() As String
            Get
                Return ResourceManager.GetString("Locked", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LockedBy() As String
            Get
                Return ResourceManager.GetString("LockedBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LockedOut() As String
            Get
                Return ResourceManager.GetString("LockedOut", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LogActions() As String
            Get
                Return ResourceManager.GetString("LogActions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LogActionsTooltip() As String
            Get
                Return ResourceManager.GetString("LogActionsTooltip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LoggedOut() As String
            Get
                Return ResourceManager.GetString("LoggedOut", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Login() As String
            Get
                Return ResourceManager.GetString("Login", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LoginName() As String
            Get
                Return ResourceManager.GetString("LoginName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LogMode() As String
            Get
                Return ResourceManager.GetString("LogMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LogOut() As String
            Get
                Return ResourceManager.GetString("LogOut", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LogPageTransition() As String
            Get
                Return ResourceManager.GetString("LogPageTransition", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Manage() As String
            Get
                Return ResourceManager.GetString("Manage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Managecontentlibrary() As String
            Get
                Return ResourceManager.GetString("Managecontentlibrary", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Managedatasources() As String
            Get
                Return ResourceManager.GetString("Managedatasources", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ManageEntityId() As String
            Get
                Return ResourceManager.GetString("ManageEntityId", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ManageFolders() As String
            Get
                Return ResourceManager.GetString("ManageFolders", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Managegroups() As String
            Get
                Return ResourceManager.GetString("Managegroups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Management() As String
            Get
                Return ResourceManager.GetString("Management", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ManagementConsole() As String
            Get
                Return ResourceManager.GetString("ManagementConsole", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Managesecurity() As String
            Get
                Return ResourceManager.GetString("Managesecurity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ManageUrl() As String
            Get
                Return ResourceManager.GetString("ManageUrl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ManageUrlToolTip() As String
            Get
                Return ResourceManager.GetString("ManageUrlToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Manageusers() As String
            Get
                Return ResourceManager.GetString("Manageusers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Manageworkflowtasks() As String
            Get
                Return ResourceManager.GetString("Manageworkflowtasks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property March() As String
            Get
                Return ResourceManager.GetString("March", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MatchProjectVersion() As String
            Get
                Return ResourceManager.GetString("MatchProjectVersion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MatchProjectVersionTooltip() As String
            Get
                Return ResourceManager.GetString("MatchProjectVersionTooltip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MaxVersions() As String
            Get
                Return ResourceManager.GetString("MaxVersions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MaxVersionsToolTip() As String
            Get
                Return ResourceManager.GetString("MaxVersionsToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property May() As String
            Get
                Return ResourceManager.GetString("May", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MemberOf() As String
            Get
                Return ResourceManager.GetString("MemberOf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Menu() As String
            Get
                Return ResourceManager.GetString("Menu", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MergeSource() As String
            Get
                Return ResourceManager.GetString("MergeSource", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Messages() As String
            Get
                Return ResourceManager.GetString("Messages", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Method() As String
            Get
                Return ResourceManager.GetString("Method", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MhtDesc() As String
            Get
                Return ResourceManager.GetString("MhtDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MinimumNumberofnonAlphanumericCharacters() As String
            Get
                Return ResourceManager.GetString("MinimumNumberofnonAlphanumericCharacters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Minutely() As String
            Get
                Return ResourceManager.GetString("Minutely", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Minutes() As String
            Get
                Return ResourceManager.GetString("Minutes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MobileAppUserLicense() As String
            Get
                Return ResourceManager.GetString("MobileAppUserLicense", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MobileAppUserLicenses() As String
            Get
                Return ResourceManager.GetString("MobileAppUserLicenses", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MobileAppUsers() As String
            Get
                Return ResourceManager.GetString("MobileAppUsers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MobileCache() As String
            Get
                Return ResourceManager.GetString("MobileCache", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MobileCacheHelp() As String
            Get
                Return ResourceManager.GetString("MobileCacheHelp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Modified() As String
            Get
                Return ResourceManager.GetString("Modified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ModifiedBy() As String
            Get
                Return ResourceManager.GetString("ModifiedBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Modules() As String
            Get
                Return ResourceManager.GetString("Modules", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Monday() As String
            Get
                Return ResourceManager.GetString("Monday", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Monthly() As String
            Get
                Return ResourceManager.GetString("Monthly", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Months() As String
            Get
                Return ResourceManager.GetString("Months", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property More() As String
            Get
                Return ResourceManager.GetString("More", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MoveDown() As String
            Get
                Return ResourceManager.GetString("MoveDown", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MoveUp() As String
            Get
                Return ResourceManager.GetString("MoveUp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgAddingGroupFailedLicenseExpired() As String
            Get
                Return ResourceManager.GetString("MsgAddingGroupFailedLicenseExpired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgAdminLicenseOverflow() As String
            Get
                Return ResourceManager.GetString("MsgAdminLicenseOverflow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgAnonymousProjectLicensesExceedsLimit() As String
            Get
                Return ResourceManager.GetString("MsgAnonymousProjectLicensesExceedsLimit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgAnonymousProjectLicensesExceedsLimitBasedOnGroup() As String
            Get
                Return ResourceManager.GetString("MsgAnonymousProjectLicensesExceedsLimitBasedOnGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgDuplicate() As String
            Get
                Return ResourceManager.GetString("MsgDuplicate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgInternalProjectLicensesExceedsLimit() As String
            Get
                Return ResourceManager.GetString("MsgInternalProjectLicensesExceedsLimit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgInternalProjectLicensesExceedsLimitBasedOnGroup() As String
            Get
                Return ResourceManager.GetString("MsgInternalProjectLicensesExceedsLimitBasedOnGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgInvalidCustomImage() As String
            Get
                Return ResourceManager.GetString("MsgInvalidCustomImage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgInvalidImage() As String
            Get
                Return ResourceManager.GetString("MsgInvalidImage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgLicenseFileInvalid() As String
            Get
                Return ResourceManager.GetString("MsgLicenseFileInvalid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgMobileLicensesExceedsLimit() As String
            Get
                Return ResourceManager.GetString("MsgMobileLicensesExceedsLimit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgNameInUse() As String
            Get
                Return ResourceManager.GetString("MsgNameInUse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgNoAttachment() As String
            Get
                Return ResourceManager.GetString("MsgNoAttachment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgNoFragment() As String
            Get
                Return ResourceManager.GetString("MsgNoFragment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgNoImage() As String
            Get
                Return ResourceManager.GetString("MsgNoImage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgOutput() As String
            Get
                Return ResourceManager.GetString("MsgOutput", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgProjectAlreadyExists() As String
            Get
                Return ResourceManager.GetString("MsgProjectAlreadyExists", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgProjectFolderExists() As String
            Get
                Return ResourceManager.GetString("MsgProjectFolderExists", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgProjectInvalidFile() As String
            Get
                Return ResourceManager.GetString("MsgProjectInvalidFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgProjectInvalidVersion() As String
            Get
                Return ResourceManager.GetString("MsgProjectInvalidVersion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgProjectLockedByAnotherUser() As String
            Get
                Return ResourceManager.GetString("MsgProjectLockedByAnotherUser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgPublishFailedLicenseExpired() As String
            Get
                Return ResourceManager.GetString("MsgPublishFailedLicenseExpired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgRestored() As String
            Get
                Return ResourceManager.GetString("MsgRestored", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgRoleLicenseOverflow() As String
            Get
                Return ResourceManager.GetString("MsgRoleLicenseOverflow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgSaved() As String
            Get
                Return ResourceManager.GetString("MsgSaved", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgSavedVersion() As String
            Get
                Return ResourceManager.GetString("MsgSavedVersion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgSettingsError() As String
            Get
                Return ResourceManager.GetString("MsgSettingsError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgTitleInUse() As String
            Get
                Return ResourceManager.GetString("MsgTitleInUse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgUserLicenseOverflow() As String
            Get
                Return ResourceManager.GetString("MsgUserLicenseOverflow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgUsernameInUse() As String
            Get
                Return ResourceManager.GetString("MsgUsernameInUse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Name() As String
            Get
                Return ResourceManager.GetString("Name", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NameIDNotFound() As String
            Get
                Return ResourceManager.GetString("NameIDNotFound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewCategory() As String
            Get
                Return ResourceManager.GetString("NewCategory", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewContentItem() As String
            Get
                Return ResourceManager.GetString("NewContentItem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewContentItemMessage() As String
            Get
                Return ResourceManager.GetString("NewContentItemMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewCustomField() As String
            Get
                Return ResourceManager.GetString("NewCustomField", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewDataObject() As String
            Get
                Return ResourceManager.GetString("NewDataObject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewDataSource() As String
            Get
                Return ResourceManager.GetString("NewDataSource", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewDefinition() As String
            Get
                Return ResourceManager.GetString("NewDefinition", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewDocumentFragment() As String
            Get
                Return ResourceManager.GetString("NewDocumentFragment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewFolder() As String
            Get
                Return ResourceManager.GetString("NewFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewGroup() As String
            Get
                Return ResourceManager.GetString("NewGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewImage() As String
            Get
                Return ResourceManager.GetString("NewImage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewPassword() As String
            Get
                Return ResourceManager.GetString("NewPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewRole() As String
            Get
                Return ResourceManager.GetString("NewRole", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewString() As String
            Get
                Return ResourceManager.GetString("NewString", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewTextItem() As String
            Get
                Return ResourceManager.GetString("NewTextItem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewUser() As String
            Get
                Return ResourceManager.GetString("NewUser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NextRunDate() As String
            Get
                Return ResourceManager.GetString("NextRunDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property No() As String
            Get
                Return ResourceManager.GetString("No", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoCategories() As String
            Get
                Return ResourceManager.GetString("NoCategories", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoContentItems() As String
            Get
                Return ResourceManager.GetString("NoContentItems", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoCredentials() As String
            Get
                Return ResourceManager.GetString("NoCredentials", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoCustomFields() As String
            Get
                Return ResourceManager.GetString("NoCustomFields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoDataObjects() As String
            Get
                Return ResourceManager.GetString("NoDataObjects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoDataSources() As String
            Get
                Return ResourceManager.GetString("NoDataSources", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoDisplayFields() As String
            Get
                Return ResourceManager.GetString("NoDisplayFields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoDocumentFragments() As String
            Get
                Return ResourceManager.GetString("NoDocumentFragments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoExpired() As String
            Get
                Return ResourceManager.GetString("NoExpired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoExpiredOn() As String
            Get
                Return ResourceManager.GetString("NoExpiredOn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoFolders() As String
            Get
                Return ResourceManager.GetString("NoFolders", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoFragmentProjects() As String
            Get
                Return ResourceManager.GetString("NoFragmentProjects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoGroups() As String
            Get
                Return ResourceManager.GetString("NoGroups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoHistory() As String
            Get
                Return ResourceManager.GetString("NoHistory", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoImages() As String
            Get
                Return ResourceManager.GetString("NoImages", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property None() As String
            Get
                Return ResourceManager.GetString("None", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoNeedsApproval() As String
            Get
                Return ResourceManager.GetString("NoNeedsApproval", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoOfTimesDisplayed() As String
            Get
                Return ResourceManager.GetString("NoOfTimesDisplayed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoProjects() As String
            Get
                Return ResourceManager.GetString("NoProjects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoRelatedProjects() As String
            Get
                Return ResourceManager.GetString("NoRelatedProjects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoResponsesErrMessage() As String
            Get
                Return ResourceManager.GetString("NoResponsesErrMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoResults() As String
            Get
                Return ResourceManager.GetString("NoResults", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoRoles() As String
            Get
                Return ResourceManager.GetString("NoRoles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoTexts() As String
            Get
                Return ResourceManager.GetString("NoTexts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NotProvided() As String
            Get
                Return ResourceManager.GetString("NotProvided", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoUserMatch() As String
            Get
                Return ResourceManager.GetString("NoUserMatch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoUsers() As String
            Get
                Return ResourceManager.GetString("NoUsers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoValidLicense() As String
            Get
                Return ResourceManager.GetString("NoValidLicense", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property November() As String
            Get
                Return ResourceManager.GetString("November", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NumberInUse() As String
            Get
                Return ResourceManager.GetString("NumberInUse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NumberOfDownloadableDocuments() As String
            Get
                Return ResourceManager.GetString("NumberOfDownloadableDocuments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NumericType() As String
            Get
                Return ResourceManager.GetString("NumericType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ObjectType() As String
            Get
                Return ResourceManager.GetString("ObjectType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Occurrences() As String
            Get
                Return ResourceManager.GetString("Occurrences", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property October() As String
            Get
                Return ResourceManager.GetString("October", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ODBC() As String
            Get
                Return ResourceManager.GetString("ODBC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OdpDesc() As String
            Get
                Return ResourceManager.GetString("OdpDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OdsDesc() As String
            Get
                Return ResourceManager.GetString("OdsDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OdtDesc() As String
            Get
                Return ResourceManager.GetString("OdtDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OfEvery() As String
            Get
                Return ResourceManager.GetString("OfEvery", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OfString() As String
            Get
                Return ResourceManager.GetString("OfString", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OK() As String
            Get
                Return ResourceManager.GetString("OK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OLEDB() As String
            Get
                Return ResourceManager.GetString("OLEDB", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Open() As String
            Get
                Return ResourceManager.GetString("Open", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Oracle() As String
            Get
                Return ResourceManager.GetString("Oracle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Organisation() As String
            Get
                Return ResourceManager.GetString("Organisation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Output() As String
            Get
                Return ResourceManager.GetString("Output", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Overwrite() As String
            Get
                Return ResourceManager.GetString("Overwrite", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OverwriteExisting() As String
            Get
                Return ResourceManager.GetString("OverwriteExisting", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OverwriteExistingContentItems() As String
            Get
                Return ResourceManager.GetString("OverwriteExistingContentItems", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Owner() As String
            Get
                Return ResourceManager.GetString("Owner", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PageNofX() As String
            Get
                Return ResourceManager.GetString("PageNofX", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Password() As String
            Get
                Return ResourceManager.GetString("Password", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PasswordLength() As String
            Get
                Return ResourceManager.GetString("PasswordLength", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PasswordNeverExpires() As String
            Get
                Return ResourceManager.GetString("PasswordNeverExpires", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PasswordNoMatch() As String
            Get
                Return ResourceManager.GetString("PasswordNoMatch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PasswordValidation_ComplexPassword() As String
            Get
                Return ResourceManager.GetString("PasswordValidation_ComplexPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PasswordValidation_DisallowCommonPwd() As String
            Get
                Return ResourceManager.GetString("PasswordValidation_DisallowCommonPwd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PasswordValidation_History() As String
            Get
                Return ResourceManager.GetString("PasswordValidation_History", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PasswordValidation_MinimumLength() As String
            Get
                Return ResourceManager.GetString("PasswordValidation_MinimumLength", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PasswordValidation_MinimumNumericCharacters() As String
            Get
                Return ResourceManager.GetString("PasswordValidation_MinimumNumericCharacters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Pause() As String
            Get
                Return ResourceManager.GetString("Pause", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PauseAll() As String
            Get
                Return ResourceManager.GetString("PauseAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Paused() As String
            Get
                Return ResourceManager.GetString("Paused", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Pay() As String
            Get
                Return ResourceManager.GetString("Pay", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PDFDesc() As String
            Get
                Return ResourceManager.GetString("PDFDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PdfFormat() As String
            Get
                Return ResourceManager.GetString("PdfFormat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PdfStitch() As String
            Get
                Return ResourceManager.GetString("PdfStitch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PendingApproval() As String
            Get
                Return ResourceManager.GetString("PendingApproval", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PerformanceAnalytics() As String
            Get
                Return ResourceManager.GetString("PerformanceAnalytics", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Permissions() As String
            Get
                Return ResourceManager.GetString("Permissions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PhoneNumber() As String
            Get
                Return ResourceManager.GetString("PhoneNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PleaseNote() As String
            Get
                Return ResourceManager.GetString("PleaseNote", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PostalAddress() As String
            Get
                Return ResourceManager.GetString("PostalAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PostalZipCode() As String
            Get
                Return ResourceManager.GetString("PostalZipCode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PostGenerationInstructions() As String
            Get
                Return ResourceManager.GetString("PostGenerationInstructions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PowerPointBinaryDesc() As String
            Get
                Return ResourceManager.GetString("PowerPointBinaryDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PowerPointPptxDesc() As String
            Get
                Return ResourceManager.GetString("PowerPointPptxDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Prefix() As String
            Get
                Return ResourceManager.GetString("Prefix", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Presentation() As String
            Get
                Return ResourceManager.GetString("Presentation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PresentationOutput() As String
            Get
                Return ResourceManager.GetString("PresentationOutput", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Preview() As String
            Get
                Return ResourceManager.GetString("Preview", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Previewed() As String
            Get
                Return ResourceManager.GetString("Previewed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Price() As String
            Get
                Return ResourceManager.GetString("Price", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PriceUSD() As String
            Get
                Return ResourceManager.GetString("PriceUSD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Produce() As String
            Get
                Return ResourceManager.GetString("Produce", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProduceEntityId() As String
            Get
                Return ResourceManager.GetString("ProduceEntityId", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProduceUrl() As String
            Get
                Return ResourceManager.GetString("ProduceUrl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProduceUrlToolTip() As String
            Get
                Return ResourceManager.GetString("ProduceUrlToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProductionEnvironment() As String
            Get
                Return ResourceManager.GetString("ProductionEnvironment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProductKeyExpiryWarning() As String
            Get
                Return ResourceManager.GetString("ProductKeyExpiryWarning", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Project() As String
            Get
                Return ResourceManager.GetString("Project", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProjectEdit() As String
            Get
                Return ResourceManager.GetString("ProjectEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProjectFile() As String
            Get
                Return ResourceManager.GetString("ProjectFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProjectImport() As String
            Get
                Return ResourceManager.GetString("ProjectImport", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProjectImportMsg() As String
            Get
                Return ResourceManager.GetString("ProjectImportMsg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProjectLockedMsg() As String
            Get
                Return ResourceManager.GetString("ProjectLockedMsg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProjectName() As String
            Get
                Return ResourceManager.GetString("ProjectName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProjectNotFound() As String
            Get
                Return ResourceManager.GetString("ProjectNotFound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProjectPublishFolders() As String
            Get
                Return ResourceManager.GetString("ProjectPublishFolders", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Projects() As String
            Get
                Return ResourceManager.GetString("Projects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProjectType() As String
            Get
                Return ResourceManager.GetString("ProjectType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProjectUnlockMsg() As String
            Get
                Return ResourceManager.GetString("ProjectUnlockMsg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProjectVersions() As String
            Get
                Return ResourceManager.GetString("ProjectVersions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProvisionTenant() As String
            Get
                Return ResourceManager.GetString("ProvisionTenant", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PsDesc() As String
            Get
                Return ResourceManager.GetString("PsDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PublicationSettings() As String
            Get
                Return ResourceManager.GetString("PublicationSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Publish() As String
            Get
                Return ResourceManager.GetString("Publish", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PublishFolders() As String
            Get
                Return ResourceManager.GetString("PublishFolders", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PublishOptions() As String
            Get
                Return ResourceManager.GetString("PublishOptions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PublishProject() As String
            Get
                Return ResourceManager.GetString("PublishProject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PublishProjectHelp() As String
            Get
                Return ResourceManager.GetString("PublishProjectHelp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Publishprojects() As String
            Get
                Return ResourceManager.GetString("Publishprojects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Purchased() As String
            Get
                Return ResourceManager.GetString("Purchased", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PurchaseNow() As String
            Get
                Return ResourceManager.GetString("PurchaseNow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PushNotification() As String
            Get
                Return ResourceManager.GetString("PushNotification", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Queued() As String
            Get
                Return ResourceManager.GetString("Queued", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RangeOfRecurrence() As String
            Get
                Return ResourceManager.GetString("RangeOfRecurrence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Reassign() As String
            Get
                Return ResourceManager.GetString("Reassign", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReassignTask() As String
            Get
                Return ResourceManager.GetString("ReassignTask", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RecurEvery() As String
            Get
                Return ResourceManager.GetString("RecurEvery", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RecurrencePattern() As String
            Get
                Return ResourceManager.GetString("RecurrencePattern", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Recurring() As String
            Get
                Return ResourceManager.GetString("Recurring", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RefreshRate() As String
            Get
                Return ResourceManager.GetString("RefreshRate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RegionalOptions() As String
            Get
                Return ResourceManager.GetString("RegionalOptions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RelatedProjects() As String
            Get
                Return ResourceManager.GetString("RelatedProjects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RememberThisBrowser() As String
            Get
                Return ResourceManager.GetString("RememberThisBrowser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Remove() As String
            Get
                Return ResourceManager.GetString("Remove", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RemoveAll() As String
            Get
                Return ResourceManager.GetString("RemoveAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RemoveArrow() As String
            Get
                Return ResourceManager.GetString("RemoveArrow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RemoveSelected() As String
            Get
                Return ResourceManager.GetString("RemoveSelected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Report() As String
            Get
                Return ResourceManager.GetString("Report", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Reports() As String
            Get
                Return ResourceManager.GetString("Reports", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Report_Response() As String
            Get
                Return ResourceManager.GetString("Report_Response", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Report_ResultsCSV() As String
            Get
                Return ResourceManager.GetString("Report_ResultsCSV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Report_Usage() As String
            Get
                Return ResourceManager.GetString("Report_Usage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RequestInvoice() As String
            Get
                Return ResourceManager.GetString("RequestInvoice", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RequireApprovals() As String
            Get
                Return ResourceManager.GetString("RequireApprovals", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RequireApprovalsToolTip() As String
            Get
                Return ResourceManager.GetString("RequireApprovalsToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Required() As String
            Get
                Return ResourceManager.GetString("Required", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RequiredField() As String
            Get
                Return ResourceManager.GetString("RequiredField", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RequiredPasswordChange() As String
            Get
                Return ResourceManager.GetString("RequiredPasswordChange", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RequireEula() As String
            Get
                Return ResourceManager.GetString("RequireEula", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RequireEulaToolTip() As String
            Get
                Return ResourceManager.GetString("RequireEulaToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Reset() As String
            Get
                Return ResourceManager.GetString("Reset", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResetEula() As String
            Get
                Return ResourceManager.GetString("ResetEula", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResetEulaToolTip() As String
            Get
                Return ResourceManager.GetString("ResetEulaToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResetPassword() As String
            Get
                Return ResourceManager.GetString("ResetPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResetTemporaryUserPassword() As String
            Get
                Return ResourceManager.GetString("ResetTemporaryUserPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Resources() As String
            Get
                Return ResourceManager.GetString("Resources", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResponseMetadata() As String
            Get
                Return ResourceManager.GetString("ResponseMetadata", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResponsesHelp() As String
            Get
                Return ResourceManager.GetString("ResponsesHelp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResponseSummary() As String
            Get
                Return ResourceManager.GetString("ResponseSummary", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Responses_Hash() As String
            Get
                Return ResourceManager.GetString("Responses_Hash", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Restore() As String
            Get
                Return ResourceManager.GetString("Restore", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RestoreVersionComment() As String
            Get
                Return ResourceManager.GetString("RestoreVersionComment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RestrictAvailabilityDates() As String
            Get
                Return ResourceManager.GetString("RestrictAvailabilityDates", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResultsCompleted() As String
            Get
                Return ResourceManager.GetString("ResultsCompleted", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResultsCompletionTime() As String
            Get
                Return ResourceManager.GetString("ResultsCompletionTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResultsCurrentState() As String
            Get
                Return ResourceManager.GetString("ResultsCurrentState", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResultsRunId() As String
            Get
                Return ResourceManager.GetString("ResultsRunId", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResultsUsername() As String
            Get
                Return ResourceManager.GetString("ResultsUsername", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResultsWorkflowInProgress() As String
            Get
                Return ResourceManager.GetString("ResultsWorkflowInProgress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResumeAll() As String
            Get
                Return ResourceManager.GetString("ResumeAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResumeString() As String
            Get
                Return ResourceManager.GetString("ResumeString", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RetainAuditDays() As String
            Get
                Return ResourceManager.GetString("RetainAuditDays", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RetainAuditDaysToolTip() As String
            Get
                Return ResourceManager.GetString("RetainAuditDaysToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RetainGenerationDays() As String
            Get
                Return ResourceManager.GetString("RetainGenerationDays", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RetainGenerationDaysToolTip() As String
            Get
                Return ResourceManager.GetString("RetainGenerationDaysToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RetainWorkflowDays() As String
            Get
                Return ResourceManager.GetString("RetainWorkflowDays", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RetainWorkflowDaysToolTip() As String
            Get
                Return ResourceManager.GetString("RetainWorkflowDaysToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Retention() As String
            Get
                Return ResourceManager.GetString("Retention", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReturnValue() As String
            Get
                Return ResourceManager.GetString("ReturnValue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RevisionsPendingApproval() As String
            Get
                Return ResourceManager.GetString("RevisionsPendingApproval", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Role() As String
            Get
                Return ResourceManager.GetString("Role", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RoleName() As String
            Get
                Return ResourceManager.GetString("RoleName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Roles() As String
            Get
                Return ResourceManager.GetString("Roles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RSAPrivateKey() As String
            Get
                Return ResourceManager.GetString("RSAPrivateKey", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RSSFeed() As String
            Get
                Return ResourceManager.GetString("RSSFeed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RtfDesc() As String
            Get
                Return ResourceManager.GetString("RtfDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RunActionButton() As String
            Get
                Return ResourceManager.GetString("RunActionButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RunActionButtonFail() As String
            Get
                Return ResourceManager.GetString("RunActionButtonFail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RunForAll() As String
            Get
                Return ResourceManager.GetString("RunForAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SaaS() As String
            Get
                Return ResourceManager.GetString("SaaS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Saml2() As String
            Get
                Return ResourceManager.GetString("Saml2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SampleDocument() As String
            Get
                Return ResourceManager.GetString("SampleDocument", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Saturday() As String
            Get
                Return ResourceManager.GetString("Saturday", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Save() As String
            Get
                Return ResourceManager.GetString("Save", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SaveProject() As String
            Get
                Return ResourceManager.GetString("SaveProject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Scale() As String
            Get
                Return ResourceManager.GetString("Scale", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Schedule() As String
            Get
                Return ResourceManager.GetString("Schedule", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Scheduled() As String
            Get
                Return ResourceManager.GetString("Scheduled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ScheduleProject() As String
            Get
                Return ResourceManager.GetString("ScheduleProject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Schema() As String
            Get
                Return ResourceManager.GetString("Schema", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SchemaFields() As String
            Get
                Return ResourceManager.GetString("SchemaFields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Search() As String
            Get
                Return ResourceManager.GetString("Search", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Second() As String
            Get
                Return ResourceManager.GetString("Second", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Security() As String
            Get
                Return ResourceManager.GetString("Security", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityComplexPasswords() As String
            Get
                Return ResourceManager.GetString("SecurityComplexPasswords", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityComplexPasswordsDescription() As String
            Get
                Return ResourceManager.GetString("SecurityComplexPasswordsDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityDisallowCommonPwds() As String
            Get
                Return ResourceManager.GetString("SecurityDisallowCommonPwds", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityDisallowCommonPwdsDescription() As String
            Get
                Return ResourceManager.GetString("SecurityDisallowCommonPwdsDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityEscapeExcelFormulas() As String
            Get
                Return ResourceManager.GetString("SecurityEscapeExcelFormulas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityEscapeExcelFormulasDescription() As String
            Get
                Return ResourceManager.GetString("SecurityEscapeExcelFormulasDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityInvalidAttemptsBeforeLockOut() As String
            Get
                Return ResourceManager.GetString("SecurityInvalidAttemptsBeforeLockOut", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityInvalidAttemptsBeforeLockOutDescription() As String
            Get
                Return ResourceManager.GetString("SecurityInvalidAttemptsBeforeLockOutDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityMaximumPasswordAge() As String
            Get
                Return ResourceManager.GetString("SecurityMaximumPasswordAge", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityMaximumPasswordAgeDescription() As String
            Get
                Return ResourceManager.GetString("SecurityMaximumPasswordAgeDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityMinimumNumericCharacters() As String
            Get
                Return ResourceManager.GetString("SecurityMinimumNumericCharacters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityNumberOfOldPasswordsToKeep() As String
            Get
                Return ResourceManager.GetString("SecurityNumberOfOldPasswordsToKeep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityNumberOfOldPasswordsToKeepDescription() As String
            Get
                Return ResourceManager.GetString("SecurityNumberOfOldPasswordsToKeepDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityPage() As String
            Get
                Return ResourceManager.GetString("SecurityPage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityPageEdit() As String
            Get
                Return ResourceManager.GetString("SecurityPageEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityPasswordLength() As String
            Get
                Return ResourceManager.GetString("SecurityPasswordLength", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityPasswordLengthDescription() As String
            Get
                Return ResourceManager.GetString("SecurityPasswordLengthDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectDate() As String
            Get
                Return ResourceManager.GetString("SelectDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectSameType() As String
            Get
                Return ResourceManager.GetString("SelectSameType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectString() As String
            Get
                Return ResourceManager.GetString("SelectString", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectValidReassignUser() As String
            Get
                Return ResourceManager.GetString("SelectValidReassignUser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Sell() As String
            Get
                Return ResourceManager.GetString("Sell", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property September() As String
            Get
                Return ResourceManager.GetString("September", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ServiceFee() As String
            Get
                Return ResourceManager.GetString("ServiceFee", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SetAsHomePage() As String
            Get
                Return ResourceManager.GetString("SetAsHomePage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SetDefaultGroup() As String
            Get
                Return ResourceManager.GetString("SetDefaultGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Setting() As String
            Get
                Return ResourceManager.GetString("Setting", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Settings() As String
            Get
                Return ResourceManager.GetString("Settings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SharePoint() As String
            Get
                Return ResourceManager.GetString("SharePoint", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShortDescription() As String
            Get
                Return ResourceManager.GetString("ShortDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Show() As String
            Get
                Return ResourceManager.GetString("Show", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowDatasourceData() As String
            Get
                Return ResourceManager.GetString("ShowDatasourceData", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowFormActivity() As String
            Get
                Return ResourceManager.GetString("ShowFormActivity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowFormActivityTooltip() As String
            Get
                Return ResourceManager.GetString("ShowFormActivityTooltip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowOptional() As String
            Get
                Return ResourceManager.GetString("ShowOptional", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowOptionalToolTip() As String
            Get
                Return ResourceManager.GetString("ShowOptionalToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowProfilePage() As String
            Get
                Return ResourceManager.GetString("ShowProfilePage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowProfilePageToolTip() As String
            Get
                Return ResourceManager.GetString("ShowProfilePageToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowVariables() As String
            Get
                Return ResourceManager.GetString("ShowVariables", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SignIn() As String
            Get
                Return ResourceManager.GetString("SignIn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SingleSignOn() As String
            Get
                Return ResourceManager.GetString("SingleSignOn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Spreadsheet() As String
            Get
                Return ResourceManager.GetString("Spreadsheet", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SQLServer() As String
            Get
                Return ResourceManager.GetString("SQLServer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Standard() As String
            Get
                Return ResourceManager.GetString("Standard", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StartDate() As String
            Get
                Return ResourceManager.GetString("StartDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StartDateMustBeBeforeEndDate() As String
            Get
                Return ResourceManager.GetString("StartDateMustBeBeforeEndDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StartDateMustBeBeforeOrEqualToEndDate() As String
            Get
                Return ResourceManager.GetString("StartDateMustBeBeforeOrEqualToEndDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Started() As String
            Get
                Return ResourceManager.GetString("Started", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StartTime() As String
            Get
                Return ResourceManager.GetString("StartTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property State() As String
            Get
                Return ResourceManager.GetString("State", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StateProvinceRegion() As String
            Get
                Return ResourceManager.GetString("StateProvinceRegion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Status() As String
            Get
                Return ResourceManager.GetString("Status", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StoredProcedure() As String
            Get
                Return ResourceManager.GetString("StoredProcedure", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StoreLocationData() As String
            Get
                Return ResourceManager.GetString("StoreLocationData", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StoreLocationDataToolTip() As String
            Get
                Return ResourceManager.GetString("StoreLocationDataToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StreetAddress() As String
            Get
                Return ResourceManager.GetString("StreetAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SuburbTownCity() As String
            Get
                Return ResourceManager.GetString("SuburbTownCity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Summary() As String
            Get
                Return ResourceManager.GetString("Summary", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Sunday() As String
            Get
                Return ResourceManager.GetString("Sunday", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Supplier() As String
            Get
                Return ResourceManager.GetString("Supplier", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SupplierWebsite() As String
            Get
                Return ResourceManager.GetString("SupplierWebsite", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SupportContract() As String
            Get
                Return ResourceManager.GetString("SupportContract", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SupportLicenseInfo() As String
            Get
                Return ResourceManager.GetString("SupportLicenseInfo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Sync() As String
            Get
                Return ResourceManager.GetString("Sync", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SystemInProgressTasks() As String
            Get
                Return ResourceManager.GetString("SystemInProgressTasks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SystemName() As String
            Get
                Return ResourceManager.GetString("SystemName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SystemNameToolTip() As String
            Get
                Return ResourceManager.GetString("SystemNameToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TableView() As String
            Get
                Return ResourceManager.GetString("TableView", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TaskHistory() As String
            Get
                Return ResourceManager.GetString("TaskHistory", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Tasks() As String
            Get
                Return ResourceManager.GetString("Tasks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TempDocFolder() As String
            Get
                Return ResourceManager.GetString("TempDocFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TempDocFolderToolTip() As String
            Get
                Return ResourceManager.GetString("TempDocFolderToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Template() As String
            Get
                Return ResourceManager.GetString("Template", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TemporaryFilePath() As String
            Get
                Return ResourceManager.GetString("TemporaryFilePath", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TemporaryUserSave() As String
            Get
                Return ResourceManager.GetString("TemporaryUserSave", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TenancyKey() As String
            Get
                Return ResourceManager.GetString("TenancyKey", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TenancyKeyInvalid() As String
            Get
                Return ResourceManager.GetString("TenancyKeyInvalid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Terminate() As String
            Get
                Return ResourceManager.GetString("Terminate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Terminated() As String
            Get
                Return ResourceManager.GetString("Terminated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Test() As String
            Get
                Return ResourceManager.GetString("Test", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TestConnection() As String
            Get
                Return ResourceManager.GetString("TestConnection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Text() As String
            Get
                Return ResourceManager.GetString("Text", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TextItemEdit() As String
            Get
                Return ResourceManager.GetString("TextItemEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property The() As String
            Get
                Return ResourceManager.GetString("The", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Third() As String
            Get
                Return ResourceManager.GetString("Third", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Thumbprint() As String
            Get
                Return ResourceManager.GetString("Thumbprint", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Thursday() As String
            Get
                Return ResourceManager.GetString("Thursday", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TIBCO() As String
            Get
                Return ResourceManager.GetString("TIBCO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TimeBetweenLogonAttempts() As String
            Get
                Return ResourceManager.GetString("TimeBetweenLogonAttempts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TimeBetweenLogonAttemptsDescription() As String
            Get
                Return ResourceManager.GetString("TimeBetweenLogonAttemptsDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Timeout() As String
            Get
                Return ResourceManager.GetString("Timeout", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TimeTakenSeconds() As String
            Get
                Return ResourceManager.GetString("TimeTakenSeconds", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Timezone() As String
            Get
                Return ResourceManager.GetString("Timezone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Title() As String
            Get
                Return ResourceManager.GetString("Title", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TooManyDataSourcesForBasicLicence() As String
            Get
                Return ResourceManager.GetString("TooManyDataSourcesForBasicLicence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TopTenProjects() As String
            Get
                Return ResourceManager.GetString("TopTenProjects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TopTenUsers() As String
            Get
                Return ResourceManager.GetString("TopTenUsers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ToResource() As String
            Get
                Return ResourceManager.GetString("ToResource", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Total() As String
            Get
                Return ResourceManager.GetString("Total", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Transactional() As String
            Get
                Return ResourceManager.GetString("Transactional", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TransactionEmail() As String
            Get
                Return ResourceManager.GetString("TransactionEmail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TransactionEmailToolTip() As String
            Get
                Return ResourceManager.GetString("TransactionEmailToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TRIM() As String
            Get
                Return ResourceManager.GetString("TRIM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TroubleshootingMode() As String
            Get
                Return ResourceManager.GetString("TroubleshootingMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TroubleshootingModeTooltip() As String
            Get
                Return ResourceManager.GetString("TroubleshootingModeTooltip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Tuesday() As String
            Get
                Return ResourceManager.GetString("Tuesday", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TwoFactor() As String
            Get
                Return ResourceManager.GetString("TwoFactor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TwoFactorCode() As String
            Get
                Return ResourceManager.GetString("TwoFactorCode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Type() As String
            Get
                Return ResourceManager.GetString("Type", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnderstandAndAcceptEula() As String
            Get
                Return ResourceManager.GetString("UnderstandAndAcceptEula", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnfinishedComment() As String
            Get
                Return ResourceManager.GetString("UnfinishedComment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UniqueField() As String
            Get
                Return ResourceManager.GetString("UniqueField", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnknownFormat() As String
            Get
                Return ResourceManager.GetString("UnknownFormat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnknownUser() As String
            Get
                Return ResourceManager.GetString("UnknownUser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Unlimited() As String
            Get
                Return ResourceManager.GetString("Unlimited", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnlimitedAnonymousProjects() As String
            Get
                Return ResourceManager.GetString("UnlimitedAnonymousProjects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnlimitedInternalProjects() As String
            Get
                Return ResourceManager.GetString("UnlimitedInternalProjects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnlimitedUsers() As String
            Get
                Return ResourceManager.GetString("UnlimitedUsers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnlinkGroup() As String
            Get
                Return ResourceManager.GetString("UnlinkGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Unlock() As String
            Get
                Return ResourceManager.GetString("Unlock", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnlockProject() As String
            Get
                Return ResourceManager.GetString("UnlockProject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Unscheduled() As String
            Get
                Return ResourceManager.GetString("Unscheduled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UntilString() As String
            Get
                Return ResourceManager.GetString("UntilString", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update() As String
            Get
                Return ResourceManager.GetString("Update", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateFields() As String
            Get
                Return ResourceManager.GetString("UpdateFields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Upload() As String
            Get
                Return ResourceManager.GetString("Upload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UploadNewAttachment() As String
            Get
                Return ResourceManager.GetString("UploadNewAttachment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UploadNewFragment() As String
            Get
                Return ResourceManager.GetString("UploadNewFragment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UploadNewImage() As String
            Get
                Return ResourceManager.GetString("UploadNewImage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UploadNewLicenseFile() As String
            Get
                Return ResourceManager.GetString("UploadNewLicenseFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property URL() As String
            Get
                Return ResourceManager.GetString("URL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property User() As String
            Get
                Return ResourceManager.GetString("User", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserAnswerFiles() As String
            Get
                Return ResourceManager.GetString("UserAnswerFiles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserAssignedAndGroupTasks() As String
            Get
                Return ResourceManager.GetString("UserAssignedAndGroupTasks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserAssignedTasks() As String
            Get
                Return ResourceManager.GetString("UserAssignedTasks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserAvailableForms() As String
            Get
                Return ResourceManager.GetString("UserAvailableForms", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserCreationError() As String
            Get
                Return ResourceManager.GetString("UserCreationError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserDocuments() As String
            Get
                Return ResourceManager.GetString("UserDocuments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserEdit() As String
            Get
                Return ResourceManager.GetString("UserEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserFormActivity() As String
            Get
                Return ResourceManager.GetString("UserFormActivity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserGroup() As String
            Get
                Return ResourceManager.GetString("UserGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserGroupSecurity() As String
            Get
                Return ResourceManager.GetString("UserGroupSecurity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserGroupTasks() As String
            Get
                Return ResourceManager.GetString("UserGroupTasks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserHelp() As String
            Get
                Return ResourceManager.GetString("UserHelp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserLicenseKeyInvalid() As String
            Get
                Return ResourceManager.GetString("UserLicenseKeyInvalid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserLicenses() As String
            Get
                Return ResourceManager.GetString("UserLicenses", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Username() As String
            Get
                Return ResourceManager.GetString("Username", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UsernameText() As String
            Get
                Return ResourceManager.GetString("UsernameText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UsernameTextToolTip() As String
            Get
                Return ResourceManager.GetString("UsernameTextToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserProfileMapping() As String
            Get
                Return ResourceManager.GetString("UserProfileMapping", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Users() As String
            Get
                Return ResourceManager.GetString("Users", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserSecurity() As String
            Get
                Return ResourceManager.GetString("UserSecurity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UsersMustReaccept() As String
            Get
                Return ResourceManager.GetString("UsersMustReaccept", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UsingExpiredData() As String
            Get
                Return ResourceManager.GetString("UsingExpiredData", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ValidDirectory() As String
            Get
                Return ResourceManager.GetString("ValidDirectory", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ValidEmailAddress() As String
            Get
                Return ResourceManager.GetString("ValidEmailAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Value() As String
            Get
                Return ResourceManager.GetString("Value", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Version() As String
            Get
                Return ResourceManager.GetString("Version", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VersionCannotBeDefinedWithMatchProjectVersion() As String
            Get
                Return ResourceManager.GetString("VersionCannotBeDefinedWithMatchProjectVersion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VersionComment() As String
            Get
                Return ResourceManager.GetString("VersionComment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VersionHistory() As String
            Get
                Return ResourceManager.GetString("VersionHistory", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VersionInUse() As String
            Get
                Return ResourceManager.GetString("VersionInUse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VersionsHelp() As String
            Get
                Return ResourceManager.GetString("VersionsHelp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property View() As String
            Get
                Return ResourceManager.GetString("View", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ViewMessages() As String
            Get
                Return ResourceManager.GetString("ViewMessages", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Warning() As String
            Get
                Return ResourceManager.GetString("Warning", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WarningExpiresOn() As String
            Get
                Return ResourceManager.GetString("WarningExpiresOn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WarningMessage() As String
            Get
                Return ResourceManager.GetString("WarningMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WatchFolder() As String
            Get
                Return ResourceManager.GetString("WatchFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WebService() As String
            Get
                Return ResourceManager.GetString("WebService", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Wednesday() As String
            Get
                Return ResourceManager.GetString("Wednesday", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Weekly() As String
            Get
                Return ResourceManager.GetString("Weekly", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WeeksOn() As String
            Get
                Return ResourceManager.GetString("WeeksOn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WinApp() As String
            Get
                Return ResourceManager.GetString("WinApp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WindowsAuthentication() As String
            Get
                Return ResourceManager.GetString("WindowsAuthentication", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WizardFinishPage() As String
            Get
                Return ResourceManager.GetString("WizardFinishPage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WordBinaryDesc() As String
            Get
                Return ResourceManager.GetString("WordBinaryDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WordDocxDesc() As String
            Get
                Return ResourceManager.GetString("WordDocxDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Workflow() As String
            Get
                Return ResourceManager.GetString("Workflow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WorkflowStep() As String
            Get
                Return ResourceManager.GetString("WorkflowStep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WorkflowTaskModified() As String
            Get
                Return ResourceManager.GetString("WorkflowTaskModified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property XlsDesc() As String
            Get
                Return ResourceManager.GetString("XlsDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property XlsxDesc() As String
            Get
                Return ResourceManager.GetString("XlsxDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property XML() As String
            Get
                Return ResourceManager.GetString("XML", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property XPath() As String
            Get
                Return ResourceManager.GetString("XPath", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property XpsDesc() As String
            Get
                Return ResourceManager.GetString("XpsDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Yearly() As String
            Get
                Return ResourceManager.GetString("Yearly", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Yes() As String
            Get
                Return ResourceManager.GetString("Yes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property YesExpiresOn() As String
            Get
                Return ResourceManager.GetString("YesExpiresOn", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
