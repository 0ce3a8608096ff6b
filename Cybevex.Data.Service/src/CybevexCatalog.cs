/*
 * Maps the application's model classes onto an existing relational schema through Entity Framework
 * 6, whose table and column names differ from the class and property names. Each new context gets
 * its connection from DbUtils.Conn(), turns off database initialization and turns on lazy loading.
 * Queries through the DbSet properties use the model built in OnModelCreating, which renames
 * tables and columns, picks keys, leaves some properties unmapped, names the join tables for
 * many-to-many links and sets up several required or optional relationships. Several entities are
 * mapped to objects whose names start with vw and sit beside the tables they mirror.
 */
using Cybevex.Model;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations.Schema;

namespace Cybevex.Data.Service
{
    /// <summary>
    /// Each DbSet below exposes one mapped entity; UserGroupSubscriptionAi has no set of its own
    /// and is reached only through UserAi.Groups, yet it is still part of the model because
    /// OnModelCreating configures it explicitly.
    /// </summary>
    public class CybevexCatalog : DbContext
    {
        /// <summary>
        /// Every instance asks DbUtils.Conn() afresh for the argument handed to the DbContext base
        /// constructor, so connection details are settled per context, not once per process.
        /// </summary>
        public CybevexCatalog()
            : base(DbUtils.Conn())
        {
            // Passing null removes any initializer, so EF never creates, migrates or checks the
            // schema; a mismatch between this mapping and the database shows up only as a SQL
            // error when a query or save runs. The setting is global for the type, so repeating it
            // in every constructor just registers null again.
            Database.SetInitializer<CybevexCatalog>(null);
            // Navigation properties declared virtual load with their own query on first access
            // while this context is alive; touching one after the context is disposed throws
            // instead of loading.
            this.Configuration.LazyLoadingEnabled = true;
        }

        /// <summary>
        /// Gets or sets the business unit set.
        /// </summary>
        /// <value>The BusinessUnits set.</value>
        public DbSet<BusinessUnit> BusinessUnits { get; set; }

        /// <summary>
        /// Gets or sets the Documents set.
        /// </summary>
        /// <value>The documents set.</value>
        public DbSet<Document> Documents { get; set; }

        /// <summary>
        /// Gets or sets the folders set.
        /// </summary>
        /// <value>The folders set.</value>
        public DbSet<Folder> Folders { get; set; }

        /// <summary>
        /// Gets or sets the groups set.
        /// </summary>
        /// <value>The groups set.</value>
        public DbSet<Group> Groups { get; set; }

        /// <summary>
        /// Gets or sets the projects set.
        /// </summary>
        /// <value>The projects set.</value>
        public DbSet<Project> Projects { get; set; }

        /// <summary>
        /// Gets or sets the available projects set.
        /// </summary>
        /// <value>The available projects set.</value>
        public DbSet<ProjectAi> ProjectsAi { get; set; }

        /// <summary>
        /// Gets or sets the project versions set.
        /// </summary>
        /// <value>The project versions set.</value>
        public DbSet<ProjectVersion> ProjectVersions { get; set; }

        /// <summary>
        /// Gets or sets the current project versions set.
        /// </summary>
        /// <value>The versions set.</value>
        public DbSet<ProjectVersionLatest> ProjectVersionLatests { get; set; }

        /// <summary>
        /// Gets or sets the project group set.
        /// </summary>
        /// <value>The project group set.</value>
        public DbSet<ProjectGroup> ProjectGroups { get; set; }

        /// <summary>
        /// Gets or sets the queued job set.
        /// </summary>
        /// <value>The queued job set.</value>
        public DbSet<QueuedJob> QueuedJobs { get; set; }

        /// <summary>
        /// Gets or sets the roles set.
        /// </summary>
        /// <value>The roles set.</value>
        public DbSet<Role> Roles { get; set; }

        /// <summary>
        /// Gets or sets the task list set.
        /// </summary>
        /// <value>The task list set.</value>
        public DbSet<TaskList> TaskLists { get; set; }

        /// <summary>
        /// Gets or sets the task list state set.
        /// </summary>
        /// <value>The task list state set.</value>
        public DbSet<TaskListState> TaskListStates { get; set; }
        /// <summary>
        /// Gets or sets the user set.
        /// </summary>
        /// <value>The user set.</value>
        public DbSet<User> Users { get; set; }

        /// <summary>
        /// Gets or sets the available users set.
        /// </summary>
        /// <value>The available users set.</value>
        public DbSet<UserAi> UsersAi { get; set; }

        /// <summary>
        /// Gets or sets the workflow escalation set.
        /// </summary>
        /// <value>The workflow escalation set.</value>
        public DbSet<WorkflowEscalation> WorkflowEscalation { get; set; }

        /// <summary>
        /// Gets or sets the address set.
        /// </summary>
        /// <value>The address set.</value>
        public DbSet<Address> Address { get; set; }

        /// <summary>
        /// These four sets follow the same pattern as those above; their tables and keys are set
        /// near the end of OnModelCreating.
        /// </summary>
        public DbSet<UserProfileMapping> UserProfileMapping { get; set; }
        public DbSet<ProjectLog> ProjectLogs { get; set; }
        public DbSet<ResponseMetadataField> ResponseMetadataFields { get; set; }
        public DbSet<ResponseMetadataFieldValue> ResponseMetadataFieldValues { get; set; }

        /// <summary>
        /// EF calls this once per context type when it first builds the model and caches the
        /// result, so a change here takes effect only after the process restarts.
        /// </summary>
        protected override void OnModelCreating(DbModelBuilder modelBuilder)
        {
            base.OnModelCreating(modelBuilder);

            // Users live in Cybevex_User and are identified by UserGuid; UserId is a separate
            // column, not the key.
            modelBuilder.Entity<User>().ToTable("Cybevex_User");
            modelBuilder.Entity<User>().HasKey(u => u.UserGuid);
            // Identity means the database assigns User_ID: EF leaves it out of inserts and reads
            // the new value back after SaveChanges.
            modelBuilder.Entity<User>().Property(u => u.UserId)
                .HasColumnName("User_ID")
                .HasDatabaseGeneratedOption(DatabaseGeneratedOption.Identity);
            modelBuilder.Entity<User>().Property(u => u.UserGuid).HasColumnName("User_Guid");
            modelBuilder.Entity<User>().Property(u => u.BusinessUnitGuid).HasColumnName("Business_Unit_Guid");
            modelBuilder.Entity<User>().Property(u => u.IsDisabled).HasColumnName("Disabled");
            modelBuilder.Entity<User>().Property(u => u.Password).HasColumnName("pwdhash");
            modelBuilder.Entity<User>().Property(u => u.PasswordFormat).HasColumnName("PwdFormat");
            modelBuilder.Entity<User>().Property(u => u.PasswordSalt).HasColumnName("PwdSalt");
            modelBuilder.Entity<User>().Property(u => u.AddressId).HasColumnName("Address_ID");
            // Ignored properties never reach the database; whatever is set on them is lost when
            // the entity is loaded again.
            modelBuilder.Entity<User>().Ignore(u => u.IsWindowsUser);
            modelBuilder.Entity<User>().Ignore(u => u.CurrentAnswerFileId);
            modelBuilder.Entity<User>().Property(u => u.InvalidLogonAttempts).HasColumnName("Invalid_Logon_Attempts");
            modelBuilder.Entity<User>().Property(u => u.PasswordSetUtc).HasColumnName("Password_Set_Utc");
            modelBuilder.Entity<User>().Property(u => u.LockedUntilUtc).HasColumnName("Locked_Until_Utc");
            modelBuilder.Entity<User>().Property(u => u.EulaAcceptanceUtc).HasColumnName("EulaAcceptanceUtc");
            // The join table User_Role has columns UserGuid and RoleGuid; the left key is the
            // entity HasMany is called on, here User. Adding or removing an item in user.Roles
            // becomes an insert or delete on User_Role at SaveChanges.
            modelBuilder.Entity<User>().HasMany(u => u.Roles).WithMany(r => r.Users).Map(m =>
            {
                m.ToTable("User_Role");
                m.MapLeftKey("UserGuid");
                m.MapRightKey("RoleGuid");
            });
            // Same pattern for group membership, stored in User_Group_Subscription with UserGuid
            // on the left and GroupGuid on the right.
            modelBuilder.Entity<User>().HasMany(u => u.Groups).WithMany(g => g.Users).Map(m =>
            {
                m.ToTable("User_Group_Subscription");
                m.MapLeftKey("UserGuid");
                m.MapRightKey("GroupGuid");
            });
            // A user must point at an Address_Book row through AddressId, and Address.Users is the
            // inverse collection. If only AddressDetails is set on a new user, EF inserts the
            // address first and copies its generated id into AddressId.
            modelBuilder.Entity<User>().HasRequired(u => u.AddressDetails).WithMany(t => t.Users).HasForeignKey(u => u.AddressId);

            // Available users
            modelBuilder.Entity<UserAi>().ToTable("vwUserAi");
            // The vwUserAi mapping is keyed on UserGuid, so EF keeps one instance per user.
            modelBuilder.Entity<UserAi>().HasKey(u => u.UserGuid);
            // Each UserAi owns a collection of subscription rows matched on UserGuid;
            // WithOptional() gives the subscription no navigation back to the user.
            modelBuilder.Entity<UserAi>().HasMany(u => u.Groups).WithOptional().HasForeignKey(pp => pp.UserGuid);

            modelBuilder.Entity<UserGroupSubscriptionAi>().ToTable("vwUserGroupSubscriptionAI");
            modelBuilder.Entity<UserGroupSubscriptionAi>().HasKey(u => u.UserGuid);
            // This second HasKey replaces the one above, so the effective key is (UserGuid,
            // GroupGuid). A user in three groups yields three rows; with UserGuid alone EF would
            // fold them into one tracked instance.
            modelBuilder.Entity<UserGroupSubscriptionAi>().HasKey(u => new { u.UserGuid, u.GroupGuid });


            modelBuilder.Entity<BusinessUnit>().ToTable("Business_Unit");
            // Business units are keyed on Business_Unit_GUID; the other entities hold this value
            // in their own BusinessUnitGuid columns but no relationship to BusinessUnit is
            // configured here.
            modelBuilder.Entity<BusinessUnit>().HasKey(bu => bu.BusinessUnitGuid);
            modelBuilder.Entity<BusinessUnit>().Property(bu => bu.BusinessUnitGuid).HasColumnName("Business_Unit_GUID");
            modelBuilder.Entity<BusinessUnit>().Property(bu => bu.TenancyKeyDateUtc).HasColumnName("TenancyKeyDateUtc");
            modelBuilder.Entity<BusinessUnit>().Ignore(bu => bu.TenantType);

            // Roles map to Administrator_Level, with Description read from AdminLevel_Description.
            modelBuilder.Entity<Role>().ToTable("Administrator_Level");
            modelBuilder.Entity<Role>().HasKey(r => r.RoleGuid);
            modelBuilder.Entity<Role>().Property(r => r.Description).HasColumnName("AdminLevel_Description");
            modelBuilder.Entity<Role>().Property(r => r.BusinessUnitGuid).HasColumnName("Business_Unit_Guid");

            modelBuilder.Entity<Group>().ToTable("User_Group");
            modelBuilder.Entity<Group>().HasKey(g => g.GroupGuid);
            modelBuilder.Entity<Group>().Property(g => g.GroupGuid).HasColumnName("Group_Guid");
            // As with UserId, the database generates User_Group_ID while GroupGuid stays the key.
            modelBuilder.Entity<Group>().Property(g => g.GroupId)
                .HasColumnName("User_Group_ID")
                .HasDatabaseGeneratedOption(DatabaseGeneratedOption.Identity);
            modelBuilder.Entity<Group>().Property(g => g.BusinessUnitGuid).HasColumnName("Business_Unit_Guid");
            modelBuilder.Entity<Group>().Property(g => g.IsAutoAssigned).HasColumnName("AutoAssignment");
            // IsExternalGroup is stored in the WinNT_Group column.
            modelBuilder.Entity<Group>().Property(g => g.IsExternalGroup).HasColumnName("WinNT_Group");
            modelBuilder.Entity<Group>().Property(g => g.IsSystemGroup).HasColumnName("SystemGroup");
            modelBuilder.Entity<Group>().Property(g => g.AddressId).HasColumnName("Address_ID");

            // Group-to-role links live in User_Group_Role, GroupGuid on the left and RoleGuid on
            // the right; Role.Groups is the inverse side.
            modelBuilder.Entity<Group>().HasMany(g => g.Roles).WithMany(r => r.Groups).Map(m =>
            {
                m.ToTable("User_Group_Role");
                m.MapLeftKey("GroupGuid");
                m.MapRightKey("RoleGuid");
            });
            // Like users, every group must reference an Address_Book row through AddressId;
            // Address.Groups collects the groups sharing that address.
            modelBuilder.Entity<Group>().HasRequired(g => g.AddressDetails).WithMany(t => t.Groups).HasForeignKey(g => g.AddressId);

            modelBuilder.Entity<Address>().ToTable("Address_Book");
            modelBuilder.Entity<Address>().HasKey(a => a.AddressId);
            // Address_Id is generated by the database, which is what lets a new address and the
            // user or group pointing at it be saved in one SaveChanges call.
            modelBuilder.Entity<Address>().Property(a => a.AddressId)
                .HasColumnName("Address_Id")
                .HasDatabaseGeneratedOption(DatabaseGeneratedOption.Identity);

            modelBuilder.Entity<Address>().Property(a => a.Address1).HasColumnName("Postal_Address_1");
            modelBuilder.Entity<Address>().Property(a => a.Address2).HasColumnName("Postal_Address_2");
            modelBuilder.Entity<Address>().Property(a => a.Country).HasColumnName("Postal_Address_Country");
            modelBuilder.Entity<Address>().Property(a => a.Email).HasColumnName("Email_Address");
            modelBuilder.Entity<Address>().Property(a => a.FaxNumber).HasColumnName("Fax_Number");
            modelBuilder.Entity<Address>().Property(a => a.FirstName).HasColumnName("First_Name");
            modelBuilder.Entity<Address>().Property(a => a.FullName).HasColumnName("Full_Name");
            // JobTitle is stored in the column named Title.
            modelBuilder.Entity<Address>().Property(a => a.JobTitle).HasColumnName("Title");
            modelBuilder.Entity<Address>().Property(a => a.LastName).HasColumnName("Last_Name");
            modelBuilder.Entity<Address>().Property(a => a.Organisation).HasColumnName("Organisation_Name");
            modelBuilder.Entity<Address>().Property(a => a.PhoneNumber).HasColumnName("Phone_Number");
            modelBuilder.Entity<Address>().Property(a => a.Postcode).HasColumnName("Postal_Address_Postcode");
            modelBuilder.Entity<Address>().Property(a => a.State).HasColumnName("Postal_Address_State");
            modelBuilder.Entity<Address>().Property(a => a.Suburb).HasColumnName("Postal_Address_Suburb");
            modelBuilder.Entity<Address>().Property(a => a.StreetAddress1).HasColumnName("Street_Address_1");
            modelBuilder.Entity<Address>().Property(a => a.StreetAddress2).HasColumnName("Street_Address_2");
            modelBuilder.Entity<Address>().Property(a => a.StreetCountry).HasColumnName("Street_Address_Country");
            modelBuilder.Entity<Address>().Property(a => a.StreetPostcode).HasColumnName("Street_Address_Postcode");
            modelBuilder.Entity<Address>().Property(a => a.StreetState).HasColumnName("Street_Address_State");
            modelBuilder.Entity<Address>().Property(a => a.StreetSuburb).HasColumnName("Street_Address_Suburb");
            // EmailIndividualMembers sits on the address, so users and groups both carry it
            // through their AddressDetails.
            modelBuilder.Entity<Address>().Property(a => a.EmailIndividualMembers).HasColumnName("Email_Individual_Members");

            // Task lists are stored in ActionList, and their key column is ActionListId.
            modelBuilder.Entity<TaskList>().ToTable("ActionList");
            modelBuilder.Entity<TaskList>().HasKey(a => a.TaskListId);
            modelBuilder.Entity<TaskList>().Property(a => a.TaskListId).HasColumnName("ActionListId");

            modelBuilder.Entity<TaskListState>().ToTable("ActionListState");
            // Each state row has its own key, ActionListStateId, separate from the task list it
            // belongs to.
            modelBuilder.Entity<TaskListState>().HasKey(a => a.TaskListStateId);
            // TaskListId links a state to its task list (TaskList.TaskListState, found by EF's
            // naming convention). No relationship is configured to previous states.
            modelBuilder.Entity<TaskListState>().Property(a => a.TaskListId).HasColumnName("ActionListId");
            modelBuilder.Entity<TaskListState>().Property(a => a.TaskListStateId).HasColumnName("ActionListStateId");
            // PreviousTaskListStateId is a plain column holding another state's id; walking the
            // chain means querying by that id.
            modelBuilder.Entity<TaskListState>().Property(a => a.PreviousTaskListStateId).HasColumnName("PreviousActionListStateId");

            // Escalations map to Workflow_Escalation with EscalationId as key; ActionListStateId
            // and RecurrenceId are plain columns with no configured relationship.
            modelBuilder.Entity<WorkflowEscalation>().ToTable("Workflow_Escalation");
            modelBuilder.Entity<WorkflowEscalation>().HasKey(a => a.WorkflowEscalationId);
            modelBuilder.Entity<WorkflowEscalation>().Property(a => a.WorkflowEscalationId).HasColumnName("EscalationId");
            modelBuilder.Entity<WorkflowEscalation>().Property(a => a.ActionListStateId).HasColumnName("ActionListStateId");
            modelBuilder.Entity<WorkflowEscalation>().Property(a => a.RecurrenceId).HasColumnName("RecurrenceId");
            modelBuilder.Entity<WorkflowEscalation>().Property(a => a.EscalateOnUtc).HasColumnName("EscalateOnUtc");
            modelBuilder.Entity<WorkflowEscalation>().Property(a => a.EscalationTypeId).HasColumnName("EscalationTypeId");

            #region Templates
            // Project groups are keyed on Template_Group_Guid. Unlike UserId and GroupId,
            // ProjectGroupId is not marked as generated, so EF writes whatever value the entity
            // holds on insert.
            modelBuilder.Entity<ProjectGroup>().ToTable("Template_Group");
            modelBuilder.Entity<ProjectGroup>().HasKey(p => p.ProjectGroupGuid);
            modelBuilder.Entity<ProjectGroup>().Property(p => p.ProjectGroupId).HasColumnName("Template_Group_ID");
            modelBuilder.Entity<ProjectGroup>().Property(p => p.ProjectGroupGuid).HasColumnName("Template_Group_Guid");
            modelBuilder.Entity<ProjectGroup>().Property(p => p.FinishText).HasColumnName("WizardFinishText");
            modelBuilder.Entity<ProjectGroup>().Property(p => p.EnforceAvailabilityPeriod).HasColumnName("EnforcePublishPeriod");
            // ContentGuid is stored in Template_Guid and serves as the foreign key for the Content
            // navigation below.
            modelBuilder.Entity<ProjectGroup>().Property(p => p.ContentGuid).HasColumnName("Template_Guid");
            modelBuilder.Entity<ProjectGroup>().Property(p => p.LayoutGuid).HasColumnName("Layout_Guid");
            modelBuilder.Entity<ProjectGroup>().Property(p => p.ContentVersion).HasColumnName("Template_Version");
            modelBuilder.Entity<ProjectGroup>().Property(p => p.LayoutVersion).HasColumnName("Layout_Version");
            modelBuilder.Entity<ProjectGroup>().Property(p => p.FolderGuid).HasColumnName("Folder_Guid");

            // Name and Skin are not stored on Template_Group, so they hold only what code assigns
            // after loading.
            modelBuilder.Entity<ProjectGroup>().Ignore(p => p.Name);
            modelBuilder.Entity<ProjectGroup>().Ignore(p => p.Skin);

            // Content is required and found through ContentGuid; Layout is optional through
            // LayoutGuid, so LayoutGuid must be a nullable type, and null means the group has no
            // layout. WithMany() with no argument leaves the target entities without a collection
            // pointing back.
            modelBuilder.Entity<ProjectGroup>().HasRequired(p => p.Content).WithMany().HasForeignKey(pp => pp.ContentGuid);
            modelBuilder.Entity<ProjectGroup>().HasOptional(p => p.Layout).WithMany().HasForeignKey(pp => pp.LayoutGuid);


            // Project is the principal of a required one-to-one with ProjectVersion; both sides
            // expose a navigation, Project.ProjectVersion and ProjectVersion.Project.
            modelBuilder.Entity<Project>().HasRequired(p => p.ProjectVersion).WithRequiredPrincipal(pv => pv.Project);
            // Project entities are rows of Template, and most Template_* column names below
            // correspond to Project properties.
            modelBuilder.Entity<Project>().ToTable("Template");
            modelBuilder.Entity<Project>().HasKey(p => p.ProjectGuid);
            modelBuilder.Entity<Project>().Property(p => p.BusinessUnitGuid).HasColumnName("Business_Unit_GUID");
            // Project.ModifiedByGuid is stored in Modified_By, while ModifiedBy is ignored below.
            modelBuilder.Entity<Project>().Property(p => p.ModifiedByGuid).HasColumnName("Modified_By");
            modelBuilder.Entity<Project>().Property(p => p.ModifiedDateUtc).HasColumnName("Modified_Date");
            modelBuilder.Entity<Project>().Property(p => p.ProjectGuid).HasColumnName("Template_Guid");
            modelBuilder.Entity<Project>().Property(p => p.ProjectId).HasColumnName("Template_ID");
            modelBuilder.Entity<Project>().Property(p => p.ProjectTypeId).HasColumnName("Template_Type_ID");
            modelBuilder.Entity<Project>().Property(p => p.Version).HasColumnName("Template_Version");
            // These five properties have no columns on Template; each exists on loaded entities
            // only after code fills it.
            modelBuilder.Entity<Project>().Ignore(p => p.SupplierGuid);
            modelBuilder.Entity<Project>().Ignore(p => p.ModifiedBy);
            modelBuilder.Entity<Project>().Ignore(p => p.LockedBy);
            modelBuilder.Entity<Project>().Ignore(p => p.CurrentVersionComment);
            modelBuilder.Entity<Project>().Ignore(p => p.FeatureFlags);
            // Only FeatureFlagsValue is persisted, in the FeatureFlags column; the FeatureFlags
            // property itself is ignored above, so code that changes flags must do so through a
            // value that ends up in FeatureFlagsValue to be saved.
            modelBuilder.Entity<Project>().Property(p => p.FeatureFlagsValue).HasColumnName("FeatureFlags");
            modelBuilder.Entity<Project>().Property(p => p.ImportModifiedDateUtc).HasColumnName("Import_Date");

            // Available templates
            modelBuilder.Entity<ProjectAi>().ToTable("vwProjectAi");
            // vwProjectAi rows are keyed by ProjectGuid, so EF keeps at most one tracked instance
            // per project.
            modelBuilder.Entity<ProjectAi>().HasKey(p => p.ProjectGuid);

            modelBuilder.Entity<ProjectVersion>().ToTable("Template_Version");
            // A version is identified by the pair (ProjectGuid, Version), so one project can have
            // many rows here, one per version number.
            modelBuilder.Entity<ProjectVersion>().HasKey(pv => new { pv.ProjectGuid, pv.Version });
            modelBuilder.Entity<ProjectVersion>().Property(pv => pv.Version).HasColumnName("Template_Version");
            modelBuilder.Entity<ProjectVersion>().Property(pv => pv.ProjectGuid).HasColumnName("Template_Guid");
            modelBuilder.Entity<ProjectVersion>().Property(pv => pv.ModifiedDateUtc).HasColumnName("Modified_Date");
            modelBuilder.Entity<ProjectVersion>().Property(pv => pv.ModifiedBy).HasColumnName("Modified_By");
            modelBuilder.Entity<ProjectVersion>().Property(pv => pv.Definition).HasColumnName("Project_Definition");
            // Same split as on Project: FeatureFlags is ignored and FeatureFlagsValue carries the
            // stored flags.
            modelBuilder.Entity<ProjectVersion>().Ignore(pv => pv.FeatureFlags);
            modelBuilder.Entity<ProjectVersion>().Property(pv => pv.FeatureFlagsValue).HasColumnName("FeatureFlags");
            modelBuilder.Entity<ProjectVersion>().Property(pv => pv.ImportModifiedDateUtc).HasColumnName("Import_Date");

            modelBuilder.Entity<ProjectVersionLatest>().ToTable("vwTemplateVersionLatest");
            // Keyed on ProjectGuid alone, so EF expects at most one row per project from
            // vwTemplateVersionLatest, unlike Template_Version's composite key.
            modelBuilder.Entity<ProjectVersionLatest>().HasKey(pv => pv.ProjectGuid);
            modelBuilder.Entity<ProjectVersionLatest>().Property(pv => pv.Version).HasColumnName("Template_Version");
            modelBuilder.Entity<ProjectVersionLatest>().Property(pv => pv.ProjectGuid).HasColumnName("Template_Guid");
            modelBuilder.Entity<ProjectVersionLatest>().Property(pv => pv.ModifiedDateUtc).HasColumnName("Modified_Date");
            modelBuilder.Entity<ProjectVersionLatest>().Property(pv => pv.ModifiedBy).HasColumnName("Modified_By");
            modelBuilder.Entity<ProjectVersionLatest>().Property(pv => pv.Definition).HasColumnName("Project_Definition");

            // Folders are keyed on Folder_Guid and their Name comes from Folder_Name.
            modelBuilder.Entity<Folder>().ToTable("Folder");
            modelBuilder.Entity<Folder>().HasKey(f => f.FolderGuid);
            modelBuilder.Entity<Folder>().Property(f => f.FolderGuid).HasColumnName("Folder_Guid");
            modelBuilder.Entity<Folder>().Property(f => f.BusinessUnitGuid).HasColumnName("Business_Unit_GUID");
            modelBuilder.Entity<Folder>().Property(f => f.Name).HasColumnName("Folder_Name");

            // Folder-to-group links live in Folder_Group, FolderGuid on the left and GroupGuid on
            // the right; Group.Folders is the inverse side.
            modelBuilder.Entity<Folder>().HasMany(f => f.Groups).WithMany(g => g.Folders).Map(m =>
            {
                m.ToTable("Folder_Group");
                m.MapLeftKey("FolderGuid");
                m.MapRightKey("GroupGuid");
            });

            modelBuilder.Entity<Document>().ToTable("Document");
            // Documents are identified by the pair (DocumentId, Extension), so the same DocumentId
            // can appear once for each extension.
            modelBuilder.Entity<Document>().HasKey(d => new { d.DocumentId, d.Extension });
            // DateCreatedUtc is read from the DateCreated column; ProjectName and DiskDetails are
            // ignored below and are empty on loaded documents.
            modelBuilder.Entity<Document>().Property(d => d.DateCreatedUtc).HasColumnName("DateCreated");
            modelBuilder.Entity<Document>().Ignore(p => p.ProjectName);
            modelBuilder.Entity<Document>().Ignore(p => p.DiskDetails);

            // Queued jobs come from ProcessJob keyed on JobId, with Status stored in
            // CurrentStatus.
            modelBuilder.Entity<QueuedJob>().ToTable("ProcessJob");
            modelBuilder.Entity<QueuedJob>().HasKey(q => q.JobId);
            modelBuilder.Entity<QueuedJob>().Property(q => q.Status).HasColumnName("CurrentStatus");
            // Six QueuedJob properties have no column and are never persisted by this context.
            modelBuilder.Entity<QueuedJob>().Ignore(q => q.QueueUntilUtc);
            modelBuilder.Entity<QueuedJob>().Ignore(q => q.DateStartedUtc);
            modelBuilder.Entity<QueuedJob>().Ignore(q => q.HasMessages);
            modelBuilder.Entity<QueuedJob>().Ignore(q => q.JobDefinitionGuid);
            modelBuilder.Entity<QueuedJob>().Ignore(q => q.ProjectName);
            modelBuilder.Entity<QueuedJob>().Ignore(q => q.UserName);

            // Profile mappings are keyed on ProfileMapGuid in UserProfileMap.
            modelBuilder.Entity<UserProfileMapping>().ToTable("UserProfileMap");
            modelBuilder.Entity<UserProfileMapping>().HasKey(m => m.ProfileMapGuid);
            modelBuilder.Entity<UserProfileMapping>().Property(m => m.BusinessUnitGuid).HasColumnName("Business_Unit_GUID");

            modelBuilder.Entity<ProjectLog>().ToTable("Template_Log");
            // Template_Log rows are keyed on Log_Guid; the eleven ignored properties below are not
            // saved or loaded by this context.
            modelBuilder.Entity<ProjectLog>().HasKey(l => l.LogGuid);
            modelBuilder.Entity<ProjectLog>().Property(l => l.LogGuid).HasColumnName("Log_Guid");
            modelBuilder.Entity<ProjectLog>().Ignore(l => l.ActionListStateId);
            modelBuilder.Entity<ProjectLog>().Ignore(l => l.AnswerFile);
            modelBuilder.Entity<ProjectLog>().Ignore(l => l.CompletionState);
            modelBuilder.Entity<ProjectLog>().Ignore(l => l.FinishTimeUtc);
            modelBuilder.Entity<ProjectLog>().Ignore(l => l.LastPageGuid);
            modelBuilder.Entity<ProjectLog>().Ignore(l => l.Latitude);
            modelBuilder.Entity<ProjectLog>().Ignore(l => l.LoginTimeUtc);
            modelBuilder.Entity<ProjectLog>().Ignore(l => l.Longitude);
            modelBuilder.Entity<ProjectLog>().Ignore(l => l.ProjectGroupGuid);
            modelBuilder.Entity<ProjectLog>().Ignore(l => l.StartTimeUtc);
            modelBuilder.Entity<ProjectLog>().Ignore(l => l.UserGuid);

            // Metadata fields are keyed on the FieldGuid column, exposed as
            // ResponseMetadataFieldGuid.
            modelBuilder.Entity<ResponseMetadataField>().ToTable("ResponseMetaData_Field");
            modelBuilder.Entity<ResponseMetadataField>().HasKey(f => f.ResponseMetadataFieldGuid);
            modelBuilder.Entity<ResponseMetadataField>().Property(f => f.ResponseMetadataFieldGuid).HasColumnName("FieldGuid");

            modelBuilder.Entity<ResponseMetadataFieldValue>().ToTable("ResponseMetaData_Value");
            // A value is identified by the pair (FieldGuid, RunId), so each field holds at most
            // one value per run; no relationship to ResponseMetadataField is configured, so values
            // are matched to fields by FieldGuid in queries.
            modelBuilder.Entity<ResponseMetadataFieldValue>().HasKey(r => new { r.FieldGuid, r.RunId });

            #endregion Templates
        }
    }
}
