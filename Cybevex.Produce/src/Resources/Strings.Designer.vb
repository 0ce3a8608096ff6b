Namespace Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Web.Application.StronglyTypedResourceProxyBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class Strings

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Resources.Strings", Global.System.Reflection.Assembly.Load("App_GlobalResources"))
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property Accept() As String
            Get
                Return ResourceManager.GetString("Accept", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Action() As String
            Get
                Return ResourceManager.GetString("Action", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActionFailed() As String
            Get
                Return ResourceManager.GetString("ActionFailed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActionFailedMessage() As String
            Get
                Return ResourceManager.GetString("ActionFailedMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Actions() As String
            Get
                Return ResourceManager.GetString("Actions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActionSucceeded() As String
            Get
                Return ResourceManager.GetString("ActionSucceeded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Add() As String
            Get
                Return ResourceManager.GetString("Add", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Additional() As String
            Get
                Return ResourceManager.GetString("Additional", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Address() As String
            Get
                Return ResourceManager.GetString("Address", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AddressBook() As String
            Get
                Return ResourceManager.GetString("AddressBook", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AddressImportDesc() As String
            Get
                Return ResourceManager.GetString("AddressImportDesc", resourceCulture)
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

        Friend Shared ReadOnly Property AddRow() As String
            Get
                Return ResourceManager.GetString("AddRow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AddtoAddressBook() As String
            Get
                Return ResourceManager.GetString("AddtoAddressBook", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AddToContentLibrary() As String
            Get
                Return ResourceManager.GetString("AddToContentLibrary", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AddToolTip() As String
            Get
                Return ResourceManager.GetString("AddToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property All() As String
            Get
                Return ResourceManager.GetString("All", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AllowComments() As String
            Get
                Return ResourceManager.GetString("AllowComments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AnswerFile() As String
            Get
                Return ResourceManager.GetString("AnswerFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AnswerFiles() As String
            Get
                Return ResourceManager.GetString("AnswerFiles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Aqua() As String
            Get
                Return ResourceManager.GetString("Aqua", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Archive() As String
            Get
                Return ResourceManager.GetString("Archive", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AssignedBy() As String
            Get
                Return ResourceManager.GetString("AssignedBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AssignedDate() As String
            Get
                Return ResourceManager.GetString("AssignedDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AssignedTo() As String
            Get
                Return ResourceManager.GetString("AssignedTo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AssignedToMe() As String
            Get
                Return ResourceManager.GetString("AssignedToMe", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Attachment() As String
            Get
                Return ResourceManager.GetString("Attachment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Back() As String
            Get
                Return ResourceManager.GetString("Back", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BackArrow() As String
            Get
                Return ResourceManager.GetString("BackArrow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BeginANewForm() As String
            Get
                Return ResourceManager.GetString("BeginANewForm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Black() As String
            Get
                Return ResourceManager.GetString("Black", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Blue() As String
            Get
                Return ResourceManager.GetString("Blue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Brown() As String
            Get
                Return ResourceManager.GetString("Brown", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Cancel() As String
            Get
                Return ResourceManager.GetString("Cancel", resourceCulture)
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

        Friend Shared ReadOnly Property Clear() As String
            Get
                Return ResourceManager.GetString("Clear", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClearContent() As String
            Get
                Return ResourceManager.GetString("ClearContent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClearFile() As String
            Get
                Return ResourceManager.GetString("ClearFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClickForHelp() As String
            Get
                Return ResourceManager.GetString("ClickForHelp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Close() As String
            Get
                Return ResourceManager.GetString("Close", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CloseHelp() As String
            Get
                Return ResourceManager.GetString("CloseHelp", resourceCulture)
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

        Friend Shared ReadOnly Property Comments() As String
            Get
                Return ResourceManager.GetString("Comments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CommentsFor() As String
            Get
                Return ResourceManager.GetString("CommentsFor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Completed() As String
            Get
                Return ResourceManager.GetString("Completed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CompletedBy() As String
            Get
                Return ResourceManager.GetString("CompletedBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmArchive() As String
            Get
                Return ResourceManager.GetString("ConfirmArchive", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmDelete() As String
            Get
                Return ResourceManager.GetString("ConfirmDelete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmNewPassword() As String
            Get
                Return ResourceManager.GetString("ConfirmNewPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmPassword() As String
            Get
                Return ResourceManager.GetString("ConfirmPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Contacts() As String
            Get
                Return ResourceManager.GetString("Contacts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Contract() As String
            Get
                Return ResourceManager.GetString("Contract", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CornflowerBlue() As String
            Get
                Return ResourceManager.GetString("CornflowerBlue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Country() As String
            Get
                Return ResourceManager.GetString("Country", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Create() As String
            Get
                Return ResourceManager.GetString("Create", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreatedBy() As String
            Get
                Return ResourceManager.GetString("CreatedBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreatingDocument() As String
            Get
                Return ResourceManager.GetString("CreatingDocument", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Creator() As String
            Get
                Return ResourceManager.GetString("Creator", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CultureString() As String
            Get
                Return ResourceManager.GetString("CultureString", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CurrentlyCreating() As String
            Get
                Return ResourceManager.GetString("CurrentlyCreating", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CurrentlySubmitting() As String
            Get
                Return ResourceManager.GetString("CurrentlySubmitting", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CurrentPassword() As String
            Get
                Return ResourceManager.GetString("CurrentPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CurrentUserGroup() As String
            Get
                Return ResourceManager.GetString("CurrentUserGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CustomQuestionCannotLaunch() As String
            Get
                Return ResourceManager.GetString("CustomQuestionCannotLaunch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CustomQuestionLicenseMissing() As String
            Get
                Return ResourceManager.GetString("CustomQuestionLicenseMissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DarkBlue() As String
            Get
                Return ResourceManager.GetString("DarkBlue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DarkGreen() As String
            Get
                Return ResourceManager.GetString("DarkGreen", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DarkOliveGreen() As String
            Get
                Return ResourceManager.GetString("DarkOliveGreen", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DarkViolet() As String
            Get
                Return ResourceManager.GetString("DarkViolet", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DataQuestion() As String
            Get
                Return ResourceManager.GetString("DataQuestion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DataResults() As String
            Get
                Return ResourceManager.GetString("DataResults", resourceCulture)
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

        Friend Shared ReadOnly Property DateDue() As String
            Get
                Return ResourceManager.GetString("DateDue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DateGenerated() As String
            Get
                Return ResourceManager.GetString("DateGenerated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DecisionAcknowledged() As String
            Get
                Return ResourceManager.GetString("DecisionAcknowledged", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Delete() As String
            Get
                Return ResourceManager.GetString("Delete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeleteCommentConfirm() As String
            Get
                Return ResourceManager.GetString("DeleteCommentConfirm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeleteRow() As String
            Get
                Return ResourceManager.GetString("DeleteRow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeleteSelected() As String
            Get
                Return ResourceManager.GetString("DeleteSelected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeleteToolTip() As String
            Get
                Return ResourceManager.GetString("DeleteToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DemoFormMessage() As String
            Get
                Return ResourceManager.GetString("DemoFormMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Description() As String
            Get
                Return ResourceManager.GetString("Description", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescriptionMandatory() As String
            Get
                Return ResourceManager.GetString("DescriptionMandatory", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DimGray() As String
            Get
                Return ResourceManager.GetString("DimGray", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Disable() As String
            Get
                Return ResourceManager.GetString("Disable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Documents() As String
            Get
                Return ResourceManager.GetString("Documents", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocumentTitle() As String
            Get
                Return ResourceManager.GetString("DocumentTitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DoesNotMeetSecuritySettings() As String
            Get
                Return ResourceManager.GetString("DoesNotMeetSecuritySettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DownloadAll() As String
            Get
                Return ResourceManager.GetString("DownloadAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DSProviderLicenceMissing() As String
            Get
                Return ResourceManager.GetString("DSProviderLicenceMissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Email() As String
            Get
                Return ResourceManager.GetString("Email", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EmailSent() As String
            Get
                Return ResourceManager.GetString("EmailSent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EmptyTable() As String
            Get
                Return ResourceManager.GetString("EmptyTable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Enable() As String
            Get
                Return ResourceManager.GetString("Enable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EndUserLicenseAgreement() As String
            Get
                Return ResourceManager.GetString("EndUserLicenseAgreement", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EnterEmailInstruction() As String
            Get
                Return ResourceManager.GetString("EnterEmailInstruction", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EnterEmailName() As String
            Get
                Return ResourceManager.GetString("EnterEmailName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EnterSaveDescription() As String
            Get
                Return ResourceManager.GetString("EnterSaveDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Eraser() As String
            Get
                Return ResourceManager.GetString("Eraser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorDocs() As String
            Get
                Return ResourceManager.GetString("ErrorDocs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERRORInvalidAccessCode() As String
            Get
                Return ResourceManager.GetString("ERRORInvalidAccessCode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorsOccurred() As String
            Get
                Return ResourceManager.GetString("ErrorsOccurred", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_OfflineWorkflowTransition() As String
            Get
                Return ResourceManager.GetString("Error_OfflineWorkflowTransition", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExistingAddress() As String
            Get
                Return ResourceManager.GetString("ExistingAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExitMessage() As String
            Get
                Return ResourceManager.GetString("ExitMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Expand() As String
            Get
                Return ResourceManager.GetString("Expand", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Export() As String
            Get
                Return ResourceManager.GetString("Export", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExportAddresses() As String
            Get
                Return ResourceManager.GetString("ExportAddresses", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExportSelected() As String
            Get
                Return ResourceManager.GetString("ExportSelected", resourceCulture)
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

        Friend Shared ReadOnly Property FailedToReassignTask() As String
            Get
                Return ResourceManager.GetString("FailedToReassignTask", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FaxCoverSheet() As String
            Get
                Return ResourceManager.GetString("FaxCoverSheet", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FaxNumber() As String
            Get
                Return ResourceManager.GetString("FaxNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FaxPrompt() As String
            Get
                Return ResourceManager.GetString("FaxPrompt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FetchData() As String
            Get
                Return ResourceManager.GetString("FetchData", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileName() As String
            Get
                Return ResourceManager.GetString("FileName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileNameBrackets() As String
            Get
                Return ResourceManager.GetString("FileNameBrackets", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileNoLongerAvailable() As String
            Get
                Return ResourceManager.GetString("FileNoLongerAvailable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSizeExceeded() As String
            Get
                Return ResourceManager.GetString("FileSizeExceeded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSizeLarge() As String
            Get
                Return ResourceManager.GetString("FileSizeLarge", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FilesToDownload() As String
            Get
                Return ResourceManager.GetString("FilesToDownload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileToDownload() As String
            Get
                Return ResourceManager.GetString("FileToDownload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FillDown() As String
            Get
                Return ResourceManager.GetString("FillDown", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FillDownPage() As String
            Get
                Return ResourceManager.GetString("FillDownPage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Finish() As String
            Get
                Return ResourceManager.GetString("Finish", resourceCulture)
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

        Friend Shared ReadOnly Property Folders() As String
            Get
                Return ResourceManager.GetString("Folders", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ForgotPassword() As String
            Get
                Return ResourceManager.GetString("ForgotPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Form() As String
            Get
                Return ResourceManager.GetString("Form", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FormActivity() As String
            Get
                Return ResourceManager.GetString("FormActivity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Forms() As String
            Get
                Return ResourceManager.GetString("Forms", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FormsAssignedToMe() As String
            Get
                Return ResourceManager.GetString("FormsAssignedToMe", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FormsAssignedToMyGroup() As String
            Get
                Return ResourceManager.GetString("FormsAssignedToMyGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FragmentMissing() As String
            Get
                Return ResourceManager.GetString("FragmentMissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FullName() As String
            Get
                Return ResourceManager.GetString("FullName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GenDocFromFile() As String
            Get
                Return ResourceManager.GetString("GenDocFromFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property General() As String
            Get
                Return ResourceManager.GetString("General", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GeneratedDocuments() As String
            Get
                Return ResourceManager.GetString("GeneratedDocuments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GenerateDocument() As String
            Get
                Return ResourceManager.GetString("GenerateDocument", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GeolocationNotSupported() As String
            Get
                Return ResourceManager.GetString("GeolocationNotSupported", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Gold() As String
            Get
                Return ResourceManager.GetString("Gold", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Gray() As String
            Get
                Return ResourceManager.GetString("Gray", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Green() As String
            Get
                Return ResourceManager.GetString("Green", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupNotFound() As String
            Get
                Return ResourceManager.GetString("GroupNotFound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Help() As String
            Get
                Return ResourceManager.GetString("Help", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property History() As String
            Get
                Return ResourceManager.GetString("History", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Home() As String
            Get
                Return ResourceManager.GetString("Home", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HotPink() As String
            Get
                Return ResourceManager.GetString("HotPink", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IfYes() As String
            Get
                Return ResourceManager.GetString("IfYes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Import() As String
            Get
                Return ResourceManager.GetString("Import", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IncorrectCsv() As String
            Get
                Return ResourceManager.GetString("IncorrectCsv", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Indigo() As String
            Get
                Return ResourceManager.GetString("Indigo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InfoEmpty() As String
            Get
                Return ResourceManager.GetString("InfoEmpty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InfoFiltered() As String
            Get
                Return ResourceManager.GetString("InfoFiltered", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InkColour() As String
            Get
                Return ResourceManager.GetString("InkColour", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InProgress() As String
            Get
                Return ResourceManager.GetString("InProgress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InProgressForms() As String
            Get
                Return ResourceManager.GetString("InProgressForms", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Insert() As String
            Get
                Return ResourceManager.GetString("Insert", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InsertToolTip() As String
            Get
                Return ResourceManager.GetString("InsertToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Invalid() As String
            Get
                Return ResourceManager.GetString("Invalid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ItemImportDesc() As String
            Get
                Return ResourceManager.GetString("ItemImportDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property JobTitle() As String
            Get
                Return ResourceManager.GetString("JobTitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Khaki() As String
            Get
                Return ResourceManager.GetString("Khaki", resourceCulture)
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

        Friend Shared ReadOnly Property LastName() As String
            Get
                Return ResourceManager.GetString("LastName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LastUpdated() As String
            Get
                Return ResourceManager.GetString("LastUpdated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LastUsed() As String
            Get
                Return ResourceManager.GetString("LastUsed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Latitude() As String
            Get
                Return ResourceManager.GetString("Latitude", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LightBlue() As String
            Get
                Return ResourceManager.GetString("LightBlue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LightGray() As String
            Get
                Return ResourceManager.GetString("LightGray", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LightGreen() As String
            Get
                Return ResourceManager.GetString("LightGreen", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LightSteelBlue() As String
            Get
                Return ResourceManager.GetString("LightSteelBlue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Lime() As String
            Get
                Return ResourceManager.GetString("Lime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LimeGreen() As String
            Get
                Return ResourceManager.GetString("LimeGreen", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Load() As String
            Get
                Return ResourceManager.GetString("Load", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LoadAnswerFile() As String
            Get
                Return ResourceManager.GetString("LoadAnswerFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Loading() As String
            Get
                Return ResourceManager.GetString("Loading", resourceCulture)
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

        Friend Shared ReadOnly Property LogOut() As String
            Get
                Return ResourceManager.GetString("LogOut", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Longitude() As String
            Get
                Return ResourceManager.GetString("Longitude", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MailMergeOptions() As String
            Get
                Return ResourceManager.GetString("MailMergeOptions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Manage() As String
            Get
                Return ResourceManager.GetString("Manage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Mandatory() As String
            Get
                Return ResourceManager.GetString("Mandatory", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Maroon() As String
            Get
                Return ResourceManager.GetString("Maroon", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Menu() As String
            Get
                Return ResourceManager.GetString("Menu", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MergeToSeparate() As String
            Get
                Return ResourceManager.GetString("MergeToSeparate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MergeToSingle() As String
            Get
                Return ResourceManager.GetString("MergeToSingle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MidnightBlue() As String
            Get
                Return ResourceManager.GetString("MidnightBlue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MoveRow() As String
            Get
                Return ResourceManager.GetString("MoveRow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgInvalidAddressBookFile() As String
            Get
                Return ResourceManager.GetString("MsgInvalidAddressBookFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgInvalidFileType() As String
            Get
                Return ResourceManager.GetString("MsgInvalidFileType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgInvalidFileTypeSpecified() As String
            Get
                Return ResourceManager.GetString("MsgInvalidFileTypeSpecified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgInvalidPendingWorkflow() As String
            Get
                Return ResourceManager.GetString("MsgInvalidPendingWorkflow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MsgSaved() As String
            Get
                Return ResourceManager.GetString("MsgSaved", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Name() As String
            Get
                Return ResourceManager.GetString("Name", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NameRequired() As String
            Get
                Return ResourceManager.GetString("NameRequired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewAddress() As String
            Get
                Return ResourceManager.GetString("NewAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewPassword() As String
            Get
                Return ResourceManager.GetString("NewPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NextPage() As String
            Get
                Return ResourceManager.GetString("NextPage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NextState() As String
            Get
                Return ResourceManager.GetString("NextState", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NextStateInvalid() As String
            Get
                Return ResourceManager.GetString("NextStateInvalid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NextSteps() As String
            Get
                Return ResourceManager.GetString("NextSteps", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property No() As String
            Get
                Return ResourceManager.GetString("No", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoAnswerFiles() As String
            Get
                Return ResourceManager.GetString("NoAnswerFiles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoDataFileSelected() As String
            Get
                Return ResourceManager.GetString("NoDataFileSelected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoDocs() As String
            Get
                Return ResourceManager.GetString("NoDocs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoDocuments() As String
            Get
                Return ResourceManager.GetString("NoDocuments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoFormActivity() As String
            Get
                Return ResourceManager.GetString("NoFormActivity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoInProgress() As String
            Get
                Return ResourceManager.GetString("NoInProgress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NonCanvasBrowser() As String
            Get
                Return ResourceManager.GetString("NonCanvasBrowser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property None() As String
            Get
                Return ResourceManager.GetString("None", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoneSelected() As String
            Get
                Return ResourceManager.GetString("NoneSelected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoPersonFound() As String
            Get
                Return ResourceManager.GetString("NoPersonFound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoResults() As String
            Get
                Return ResourceManager.GetString("NoResults", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NotAnswered() As String
            Get
                Return ResourceManager.GetString("NotAnswered", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoUserRecordFound() As String
            Get
                Return ResourceManager.GetString("NoUserRecordFound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NumberSelected() As String
            Get
                Return ResourceManager.GetString("NumberSelected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NumericType() As String
            Get
                Return ResourceManager.GetString("NumericType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OK() As String
            Get
                Return ResourceManager.GetString("OK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Olive() As String
            Get
                Return ResourceManager.GetString("Olive", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Open() As String
            Get
                Return ResourceManager.GetString("Open", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OptionalQuestion() As String
            Get
                Return ResourceManager.GetString("OptionalQuestion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Orange() As String
            Get
                Return ResourceManager.GetString("Orange", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OrderByFolder() As String
            Get
                Return ResourceManager.GetString("OrderByFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OrderByProject() As String
            Get
                Return ResourceManager.GetString("OrderByProject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Organisation() As String
            Get
                Return ResourceManager.GetString("Organisation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PageNofX() As String
            Get
                Return ResourceManager.GetString("PageNofX", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PaleTurquoise() As String
            Get
                Return ResourceManager.GetString("PaleTurquoise", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Password() As String
            Get
                Return ResourceManager.GetString("Password", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PasswordNoMatch() As String
            Get
                Return ResourceManager.GetString("PasswordNoMatch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PhoneNumber() As String
            Get
                Return ResourceManager.GetString("PhoneNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Pink() As String
            Get
                Return ResourceManager.GetString("Pink", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PleaseWait() As String
            Get
                Return ResourceManager.GetString("PleaseWait", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Plum() As String
            Get
                Return ResourceManager.GetString("Plum", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Popular() As String
            Get
                Return ResourceManager.GetString("Popular", resourceCulture)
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

        Friend Shared ReadOnly Property Prefix() As String
            Get
                Return ResourceManager.GetString("Prefix", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Preview() As String
            Get
                Return ResourceManager.GetString("Preview", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PreviousUserOrGroup() As String
            Get
                Return ResourceManager.GetString("PreviousUserOrGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Profile() As String
            Get
                Return ResourceManager.GetString("Profile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProgressSaved() As String
            Get
                Return ResourceManager.GetString("ProgressSaved", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Project() As String
            Get
                Return ResourceManager.GetString("Project", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Projects() As String
            Get
                Return ResourceManager.GetString("Projects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Purple() As String
            Get
                Return ResourceManager.GetString("Purple", resourceCulture)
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

        Friend Shared ReadOnly Property Recent() As String
            Get
                Return ResourceManager.GetString("Recent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RecentDocuments() As String
            Get
                Return ResourceManager.GetString("RecentDocuments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RecentProjects() As String
            Get
                Return ResourceManager.GetString("RecentProjects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RecipientEmail() As String
            Get
                Return ResourceManager.GetString("RecipientEmail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RecipientName() As String
            Get
                Return ResourceManager.GetString("RecipientName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Red() As String
            Get
                Return ResourceManager.GetString("Red", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReEnterPassword() As String
            Get
                Return ResourceManager.GetString("ReEnterPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RegionalOptions() As String
            Get
                Return ResourceManager.GetString("RegionalOptions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReloadAnswers() As String
            Get
                Return ResourceManager.GetString("ReloadAnswers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReloadLastAnswer() As String
            Get
                Return ResourceManager.GetString("ReloadLastAnswer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RememberThisBrowser() As String
            Get
                Return ResourceManager.GetString("RememberThisBrowser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RemoveInProgress() As String
            Get
                Return ResourceManager.GetString("RemoveInProgress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RemoveSelected() As String
            Get
                Return ResourceManager.GetString("RemoveSelected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RequiredField() As String
            Get
                Return ResourceManager.GetString("RequiredField", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RequiredName() As String
            Get
                Return ResourceManager.GetString("RequiredName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RequiredPasswordChange() As String
            Get
                Return ResourceManager.GetString("RequiredPasswordChange", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResetPassword() As String
            Get
                Return ResourceManager.GetString("ResetPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResetPwdInstruction() As String
            Get
                Return ResourceManager.GetString("ResetPwdInstruction", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResetTemporaryUserPassword() As String
            Get
                Return ResourceManager.GetString("ResetTemporaryUserPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Restart() As String
            Get
                Return ResourceManager.GetString("Restart", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Resubmit() As String
            Get
                Return ResourceManager.GetString("Resubmit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Save() As String
            Get
                Return ResourceManager.GetString("Save", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SaveAnswers() As String
            Get
                Return ResourceManager.GetString("SaveAnswers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SeaGreen() As String
            Get
                Return ResourceManager.GetString("SeaGreen", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Search() As String
            Get
                Return ResourceManager.GetString("Search", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SearchByUsername() As String
            Get
                Return ResourceManager.GetString("SearchByUsername", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SearchForGroup() As String
            Get
                Return ResourceManager.GetString("SearchForGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SearchForUser() As String
            Get
                Return ResourceManager.GetString("SearchForUser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectaTemplate() As String
            Get
                Return ResourceManager.GetString("SelectaTemplate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectContentFileMsg() As String
            Get
                Return ResourceManager.GetString("SelectContentFileMsg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectContentMultipleFileMsg() As String
            Get
                Return ResourceManager.GetString("SelectContentMultipleFileMsg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectData() As String
            Get
                Return ResourceManager.GetString("SelectData", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectDataFile() As String
            Get
                Return ResourceManager.GetString("SelectDataFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectDataFileMsg() As String
            Get
                Return ResourceManager.GetString("SelectDataFileMsg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectDataMultipleFileMsg() As String
            Get
                Return ResourceManager.GetString("SelectDataMultipleFileMsg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectDate() As String
            Get
                Return ResourceManager.GetString("SelectDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Selected() As String
            Get
                Return ResourceManager.GetString("Selected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectMultipleBackgroundImageMsg() As String
            Get
                Return ResourceManager.GetString("SelectMultipleBackgroundImageMsg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectNextGroupToAssign() As String
            Get
                Return ResourceManager.GetString("SelectNextGroupToAssign", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectRow() As String
            Get
                Return ResourceManager.GetString("SelectRow", resourceCulture)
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

        Friend Shared ReadOnly Property SendTo() As String
            Get
                Return ResourceManager.GetString("SendTo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SessionExpiredMessage() As String
            Get
                Return ResourceManager.GetString("SessionExpiredMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowPageOfPage() As String
            Get
                Return ResourceManager.GetString("ShowPageOfPage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SignOut() As String
            Get
                Return ResourceManager.GetString("SignOut", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Silver() As String
            Get
                Return ResourceManager.GetString("Silver", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SlateBlue() As String
            Get
                Return ResourceManager.GetString("SlateBlue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SortBy() As String
            Get
                Return ResourceManager.GetString("SortBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StartUpload() As String
            Get
                Return ResourceManager.GetString("StartUpload", resourceCulture)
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

        Friend Shared ReadOnly Property StreetAddress() As String
            Get
                Return ResourceManager.GetString("StreetAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Submit() As String
            Get
                Return ResourceManager.GetString("Submit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SubscriptionExpiredInfo() As String
            Get
                Return ResourceManager.GetString("SubscriptionExpiredInfo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SuburbTownCity() As String
            Get
                Return ResourceManager.GetString("SuburbTownCity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TabPage() As String
            Get
                Return ResourceManager.GetString("TabPage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Tan() As String
            Get
                Return ResourceManager.GetString("Tan", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TaskHasBeenAbandoned() As String
            Get
                Return ResourceManager.GetString("TaskHasBeenAbandoned", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TaskReassigned() As String
            Get
                Return ResourceManager.GetString("TaskReassigned", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Tasks() As String
            Get
                Return ResourceManager.GetString("Tasks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Teal() As String
            Get
                Return ResourceManager.GetString("Teal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Template() As String
            Get
                Return ResourceManager.GetString("Template", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TemplateHelp() As String
            Get
                Return ResourceManager.GetString("TemplateHelp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Templates() As String
            Get
                Return ResourceManager.GetString("Templates", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TemplateWizard() As String
            Get
                Return ResourceManager.GetString("TemplateWizard", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TestFormMessage() As String
            Get
                Return ResourceManager.GetString("TestFormMessage", resourceCulture)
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

        Friend Shared ReadOnly Property ToggleActionDropdown() As String
            Get
                Return ResourceManager.GetString("ToggleActionDropdown", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Tomato() As String
            Get
                Return ResourceManager.GetString("Tomato", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TooManyDocuments() As String
            Get
                Return ResourceManager.GetString("TooManyDocuments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TurnOn() As String
            Get
                Return ResourceManager.GetString("TurnOn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Turquoise() As String
            Get
                Return ResourceManager.GetString("Turquoise", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TwoFactor() As String
            Get
                Return ResourceManager.GetString("TwoFactor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TwoFactorAppInstall() As String
            Get
                Return ResourceManager.GetString("TwoFactorAppInstall", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TwoFactorAppInstall2() As String
            Get
                Return ResourceManager.GetString("TwoFactorAppInstall2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TwoFactorAuthenticationSetup() As String
            Get
                Return ResourceManager.GetString("TwoFactorAuthenticationSetup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TwoFactorCode() As String
            Get
                Return ResourceManager.GetString("TwoFactorCode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TwoFactorManualEntry() As String
            Get
                Return ResourceManager.GetString("TwoFactorManualEntry", resourceCulture)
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

        Friend Shared ReadOnly Property UnfinishedDocument() As String
            Get
                Return ResourceManager.GetString("UnfinishedDocument", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Unlock() As String
            Get
                Return ResourceManager.GetString("Unlock", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Upload() As String
            Get
                Return ResourceManager.GetString("Upload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UploadFile() As String
            Get
                Return ResourceManager.GetString("UploadFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Uploading() As String
            Get
                Return ResourceManager.GetString("Uploading", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UploadNew() As String
            Get
                Return ResourceManager.GetString("UploadNew", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UseCurrentLocation() As String
            Get
                Return ResourceManager.GetString("UseCurrentLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserGroups() As String
            Get
                Return ResourceManager.GetString("UserGroups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserHeading() As String
            Get
                Return ResourceManager.GetString("UserHeading", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserID() As String
            Get
                Return ResourceManager.GetString("UserID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Username() As String
            Get
                Return ResourceManager.GetString("Username", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserNotFound() As String
            Get
                Return ResourceManager.GetString("UserNotFound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Validated() As String
            Get
                Return ResourceManager.GetString("Validated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ViewAddressBook() As String
            Get
                Return ResourceManager.GetString("ViewAddressBook", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WebsiteTheme() As String
            Get
                Return ResourceManager.GetString("WebsiteTheme", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property White() As String
            Get
                Return ResourceManager.GetString("White", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Workflow() As String
            Get
                Return ResourceManager.GetString("Workflow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WorkflowErrorMessage() As String
            Get
                Return ResourceManager.GetString("WorkflowErrorMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WorkflowTaskAlreadyDone() As String
            Get
                Return ResourceManager.GetString("WorkflowTaskAlreadyDone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WriteComment() As String
            Get
                Return ResourceManager.GetString("WriteComment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Yellow() As String
            Get
                Return ResourceManager.GetString("Yellow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Yes() As String
            Get
                Return ResourceManager.GetString("Yes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ZeroRecords() As String
            Get
                Return ResourceManager.GetString("ZeroRecords", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ZeroTemplates() As String
            Get
                Return ResourceManager.GetString("ZeroTemplates", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ZoomIn() As String
            Get
                Return ResourceManager.GetString("ZoomIn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ZoomOut() As String
            Get
                Return ResourceManager.GetString("ZoomOut", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
