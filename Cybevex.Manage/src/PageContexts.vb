''' <summary>
''' The page a Manage screen shows, as content pages tell the master (SetPageContext). The name of each
''' value is also the resource key of its breadcrumb text (BreadCrumb).
''' </summary>
Public Enum PageContexts
    NotSet
    AttachmentEdit
    Categories
    CategoryEdit
    ConnectorSettings
    ContentApproval
    ContentFolderEdit
    ContentItemNew
    ContentLibrary
    ContentVersions
    CustomFieldEdit
    CustomFields
    DataObjectEdit
    DataObjects
    DataSourceEdit
    Datasources
    DefaultPage
    DefinitionDetails
    Definitions
    DocumentFragmentEdit
    FolderEdit
    FragmentProjects
    GroupAddressEdit
    GroupEdit
    Groups
    ImageEdit
    LicenseManager
    ManagementConsole
    ProjectEdit
    ProjectImport
    ProjectPublishFolders
    ProjectVersions
    Projects
    PublishFolders
    PublishProject
    ReassignTask
    RelatedProjects
    Reports
    SaveProject
    ScheduleProject
    SecurityPage
    SecurityPageEdit
    Settings
    TaskHistory
    Tasks
    TextItemEdit
    UnlockProject
    UserEdit
    UserSecurity
    Users
    ViewMessages
End Enum
