/*
 * Holds one user record in memory and moves it to and from the database through stored procedures.
 * Each column-bound property reads or writes one slot of a field array that is indexed by
 * FieldEnums, so the constructor's column definitions also drive how LoadData maps reader columns.
 * Load and Update pass this object to DbUtilities with an SPType, and SPName and SetParameters
 * turn that SPType into a procedure name and parameter list. Subscribing and unsubscribing first
 * store the target group in m_SubscribeGroup and m_Unsubscribe, which those two overrides read
 * during the call. Password rule checks and licence-limit checks run before a password change or a
 * group subscription is accepted.
 */
using Cybevex.Controller;
using Cybevex.Model;
using System;

namespace Cybevex.DataObjects
{
    [Serializable()]
    public class User : DataMemberBase
    {
        #region Private members
        /// <summary>
        /// Must equal the number of FieldEnums members, which is 21 now. The constructor writes one
        /// slot per member, so adding a member without raising this value throws
        /// IndexOutOfRangeException when a User is constructed.
        /// </summary>
        private const int FIELD_COUNT = 21;
        /// <summary>
        /// Backing store for every column-bound property. Each slot holds a column name, database
        /// type, size and current value. A slot is reached by casting a FieldEnums member to int.
        /// </summary>
        private FieldType[] m_FieldArray = new FieldType[FIELD_COUNT];
        /// <summary>
        /// Filled in LoadData from the same reader, right after the user's own columns have been
        /// read.
        /// </summary>
        private UserGroups m_UserGroups = new UserGroups();
        /// <summary>
        /// Scratch group whose ID and IsDefault are set just before each spSubscribe call.
        /// SetParameters reads them back for that call only.
        /// </summary>
        private UserGroup m_SubscribeGroup = new UserGroup();
        /// <summary>
        /// Written by Load and read by SetParameters for spSelect, where it decides whether the
        /// UserGuid and ShowActive parameters are sent.
        /// </summary>
        private IDTypeEnum m_LoadIDType;

        /// <summary>
        /// Each value is an index into m_FieldArray. The constructor and every property index by
        /// member name, so the order here only sets the order in which LoadData walks the slots.
        /// </summary>
        private enum FieldEnums
        {
            fldID,
            fldUsername,
            fldPassword,
            fldWinNT,
            fldBusinessUnitGuid,
            fldUserGuid,
            fldCulture,
            fldSelectedTheme,
            fldChangePassword,
            fldPasswordFormat,
            fldPasswordSalt,
            fldDisabled,
            fldAddressId,
            fldTimezone,
            fldLanguage,
            fldInvalidLogonAttempts,
            fldPasswordSetUtc,
            fldEulaAcceptanceUtc,
            fldIsGuest,
            fldTwoFactorSecret,
            fldIsTemporaryUser
        } 
        /// <summary>
        /// Lazy cache filled on the first call to Roles(), and kept for the rest of this object's
        /// life.
        /// </summary>
        private Roles m_Roles;

        /// <summary>
        /// Picks between the subscribe and unsubscribe procedure for spSubscribe. SPName and
        /// SetParameters both read it, so it has to be set before ExecuteUpdateProcedure runs.
        /// </summary>
        private bool m_Unsubscribe;
        /// <summary>
        /// Dirty flag raised by most setters. For a user that already exists, Update calls the
        /// update procedure only while this is true.
        /// </summary>
        private bool m_Changed;
        #endregion

        #region Public Properties
        ///<summary>
        ///Gets or sets the ID of the User
        ///</summary>
        ///<value>User ID</value>
        ///<returns>User ID</returns>
        public int ID
        {
            // An ID of 0 marks a user that has not been inserted yet; Update tests for exactly
            // that value to choose an insert.
            get { return DbUtilities.GetFieldValueInt(m_FieldArray[((int)FieldEnums.fldID)]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldID)], value); m_Changed = true; }
        }

        ///<summary>
        ///Gets or sets the Username of the User
        ///</summary>
        ///<value>Username</value>
        ///<returns>Username</returns>
        public string Username
        {
            get { return DbUtilities.GetFieldValueString(m_FieldArray[((int)FieldEnums.fldUsername)]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldUsername)], value); m_Changed = true; }
        }

        ///<summary>
        ///Gets or sets the Password of the User.
        ///</summary>
        ///<value>Password</value>
        ///<returns>Password</returns>
        public string Password
        {
            // Returns the stored hash, not the plain text. SetParameters and the password history
            // both work with this hashed value.
            get { return DbUtilities.GetFieldValueString(m_FieldArray[((int)FieldEnums.fldPassword)]); }
            set
            {
                // Hashes the plain text with PasswordSalt before storing it. The salt getter
                // creates a salt if none is set, so the salt in place at this moment is the one
                // the hash depends on. Setting PasswordSalt afterwards leaves the stored hash
                // built with the earlier salt.
                DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldPassword)], UserController.HashPasswordFormat4(value, PasswordSalt));
                // Records the hash format together with the value, replacing the default of 1 that
                // the constructor gives.
                PasswordFormat = 4;
                m_Changed = true;
                // Tells Update to write a password history entry after the next successful save.
                m_PasswordChanged = true;
            }
        }

        public UserGroups UserGroups
        {
            // Returns the collection that LoadData filled; it stays empty until a Load has read
            // group rows.
            get { return m_UserGroups; }
        }

        ///<summary>
        ///Gets or sets the flag determining if the Windows Login details are used for the User
        ///</summary>
        ///<value>Flag</value>
        ///<returns>Flag</returns>
        public bool WinNTUser
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[((int)FieldEnums.fldWinNT)]); }
            // Unlike most setters in this class, this one leaves m_Changed untouched.
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldWinNT)], value); }
        }

        ///<summary>
        ///Gets or sets the Unique ID of the Business Unit the User belongs
        ///</summary>
        ///<value>Business Unit GUID</value>
        ///<returns>Business Unit GUID</returns>
        public System.Guid BusinessUnitGuid
        {
            get { return DbUtilities.GetFieldValueGuid(m_FieldArray[((int)FieldEnums.fldBusinessUnitGuid)]); }
            // Also leaves m_Changed untouched. Roles() reads this value the first time it runs.
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldBusinessUnitGuid)], value); }
        }

        ///<summary>
        ///Gets or sets the Unique ID of the User
        ///</summary>
        ///<value>User GUID</value>
        ///<returns>User GUID</returns>
        public System.Guid UserGuid
        {
            get
            {
                // Reading this property on a user without a GUID creates a new one in memory.
                // Reading it therefore changes state, and the new value persists only when a later
                // Update sends it. Unlike most setters, this path and the setter below leave
                // m_Changed alone.
                if (DbUtilities.GetFieldValueGuid(m_FieldArray[((int)FieldEnums.fldUserGuid)]) == System.Guid.Empty)
                {
                    DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldUserGuid)], Guid.NewGuid());
                }
                return DbUtilities.GetFieldValueGuid(m_FieldArray[((int)FieldEnums.fldUserGuid)]);
            }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldUserGuid)], value); }
        }

        ///<summary>
        ///Gets the Roles.  Roles determine what a User can do.
        ///</summary>
        ///<returns>Roles</returns>
        public Roles Roles()
        {
            // Runs on the first call only, using the BusinessUnitGuid and UserGuid current at that
            // moment. Changing either one later does not reload the cached roles. On a new user,
            // this call also creates a UserGuid through the lazy getter.
            if (m_Roles == default)
            {
                m_Roles = new Roles("", "");
                m_Roles.Load(BusinessUnitGuid, IDTypeEnum.typeUserID, UserGuid);
            }
            return m_Roles;
        }

        ///<summary>
        ///Gets or sets the Culture settings used by the User
        ///</summary>
        ///<value>Culture</value>
        ///<returns>Culture</returns>
        public string Culture
        {
            get { return DbUtilities.GetFieldValueString(m_FieldArray[((int)FieldEnums.fldCulture)]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldCulture)], value); m_Changed = true; }
        }

        ///<summary>
        ///Gets or sets the Language settings used by the User
        ///</summary>
        ///<value>Language</value>
        ///<returns>Language</returns>
        public string Language
        {
            get { return DbUtilities.GetFieldValueString(m_FieldArray[((int)FieldEnums.fldLanguage)]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldLanguage)], value); m_Changed = true; }
        }

        ///<summary>
        ///Gets or sets the last Selected Theme of the User
        ///</summary>
        ///<value>Selected Theme</value>
        ///<returns>Selected Theme</returns>
        public string SelectedTheme
        {
            get { return DbUtilities.GetFieldValueString(m_FieldArray[((int)FieldEnums.fldSelectedTheme)]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldSelectedTheme)], value); m_Changed = true; }
        }

        ///<summary>
        ///Gets or sets the flag determining if the User must change their Password at the next logon
        ///</summary>
        ///<value>Flag</value>
        ///<returns>Flag</returns>
        public bool ChangePassword
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[((int)FieldEnums.fldChangePassword)]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldChangePassword)], value); m_Changed = true; }
        }

        ///<summary>
        ///Gets or sets the Password Format used when Encrypting Passwords
        ///</summary>
        ///<value>Password Format</value>
        ///<returns>Password Format</returns>
        public int PasswordFormat
        {
            get { return DbUtilities.GetFieldValueInt(m_FieldArray[((int)FieldEnums.fldPasswordFormat)]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldPasswordFormat)], value); m_Changed = true; }
        }

        ///<summary>
        ///Gets or sets the Password Salt used when Encrypting Passwords
        ///</summary>
        ///<value>Password Salt</value>
        ///<returns>Password Salt</returns>
        public string PasswordSalt
        {
            get
            {
                // Lazily creates a salt through UserController.CreateSalt when the slot is null or
                // empty. This path does not raise m_Changed, unlike the setter.
                if (string.IsNullOrEmpty(DbUtilities.GetFieldValueString(m_FieldArray[((int)FieldEnums.fldPasswordSalt)])))
                {
                    DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldPasswordSalt)], UserController.CreateSalt());
                }
                return DbUtilities.GetFieldValueString(m_FieldArray[((int)FieldEnums.fldPasswordSalt)]);
            }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldPasswordSalt)], value); m_Changed = true; }
        }

        ///<summary>
        ///Gets or sets the flag determining if the User is Disabled (meaning they will be unable to logon)
        ///</summary>
        ///<value>Flag</value>
        ///<returns>Flag</returns>
        public bool IsDisabled
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[((int)FieldEnums.fldDisabled)]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldDisabled)], value); m_Changed = true; }
        }

        ///<summary>
        ///Gets or sets the flag determining if the user is anonymous guest login for public interview
        ///</summary>
        ///<value>Flag</value>
        ///<returns>Flag</returns>
        public bool IsGuest
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[((int)FieldEnums.fldIsGuest)]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldIsGuest)], value); m_Changed = true; }
        }

        ///<summary>
        ///Gets or sets the number of Invalid Logon Attempts made by the User
        ///</summary>
        ///<value>Count</value>
        ///<returns>Count</returns>
        public int InvalidLogonAttempts
        {
            get { return DbUtilities.GetFieldValueInt(m_FieldArray[((int)FieldEnums.fldInvalidLogonAttempts)]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldInvalidLogonAttempts)], value); m_Changed = true; }
        }

        ///<summary>
        ///Gets or sets the DateTime of when the User's password was last changed
        ///</summary>
        ///<value>DateTime</value>
        ///<returns>DateTime</returns>
        public DateTime PasswordSetUtc
        {
            get { return DbUtilities.GetFieldValueDateTime(m_FieldArray[((int)FieldEnums.fldPasswordSetUtc)]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldPasswordSetUtc)], value); m_Changed = true; }
        }

        ///<summary>
        ///Gets or sets the DateTime of when the User accepted the End User Licence Agreement
        ///</summary>
        ///<value>DateTime</value>
        ///<returns>DateTime</returns>
        public DateTime? EulaAcceptanceUtc
        {
            get 
            {
                // The stored value is read as a plain DateTime, and a sentinel year stands in for
                // an unset date.
                DateTime objDate = DbUtilities.GetFieldValueDateTime(m_FieldArray[((int)FieldEnums.fldEulaAcceptanceUtc)]);
                // A year equal to that of DateTime.FromOADate(0), which is 1899, is returned as
                // null, meaning no acceptance is recorded. Every other date is returned unchanged.
                if (objDate.Year == DateTime.FromOADate(0).Year)
                    return null;
                else
                    return objDate;
            }
            // The nullable value is passed straight to SetFieldValue, so assigning null stores
            // whatever that helper makes of a null.
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldEulaAcceptanceUtc)], value); m_Changed = true; }
        }

        ///<summary>
        ///Gets or sets the ID of the Address Book Entry details linked to the User
        ///</summary>
        ///<value>Address ID</value>
        ///<returns>Address ID</returns>
        public int AddressId
        {
            get { return DbUtilities.GetFieldValueInt(m_FieldArray[((int)FieldEnums.fldAddressId)]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldAddressId)], value); m_Changed = true; }
        }

        ///<summary>
        ///Gets or sets the Time Zone used by the User
        ///</summary>
        ///<value>Time Zone</value>
        ///<returns>Time Zone</returns>
        public string Timezone
        {
            get { return DbUtilities.GetFieldValueString(m_FieldArray[((int)FieldEnums.fldTimezone)]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldTimezone)], value); m_Changed = true; }
        }

        ///<summary>
        ///Gets or sets the Two Factor Auth Secret
        ///</summary>
        ///<value>Secret</value>
        ///<returns>Secret</returns>
        public string TwoFactorSecret
        {
            get { return DbUtilities.GetFieldValueString(m_FieldArray[((int)FieldEnums.fldTwoFactorSecret)]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldTwoFactorSecret)], value); m_Changed = true; }
        }

        ///<summary>
        ///Gets or sets if the user is temporary
        ///</summary>
        ///<value>True or False</value>
        ///<returns>True or False</returns>
        public bool IsTemporaryUser
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[((int)FieldEnums.fldIsTemporaryUser)]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[((int)FieldEnums.fldIsTemporaryUser)], value); m_Changed = true; }
        }
        #endregion Properties

        #region Constructor
        ///<summary>
        ///Initialises an instance of the User Class.
        ///</summary>
        ///<param name="ConnString">Connection String.</param>
        ///<param name="DbType">Database Platform.</param>
        public User(string ConnString = "", string DbType = "")
        {
            // The first argument is the column name that LoadData uses to find this value in the
            // reader. Renaming a database column means changing the string here. The third
            // argument is the size, with 0 for fixed-size types, and the last is the initial
            // value.
            m_FieldArray[((int)FieldEnums.fldID)] = DbUtilities.InstantiateField("User_ID", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            // The size comes from UsernameMaxLength, the same constant SetParameters uses for the
            // Username parameter, so the two stay in step.
            m_FieldArray[((int)FieldEnums.fldUsername)] = DbUtilities.InstantiateField("Username", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), UsernameMaxLength, "");
            // The column holds the salted hash, not plain text. Its 1000 matches the Password
            // parameter size in SetParameters.
            m_FieldArray[((int)FieldEnums.fldPassword)] = DbUtilities.InstantiateField("PWDHash", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), 1000, "");
            m_FieldArray[((int)FieldEnums.fldWinNT)] = DbUtilities.InstantiateField("WinNT_User", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[((int)FieldEnums.fldBusinessUnitGuid)] = DbUtilities.InstantiateField("Business_Unit_Guid", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), 0, System.Guid.Empty);
            m_FieldArray[((int)FieldEnums.fldUserGuid)] = DbUtilities.InstantiateField("User_Guid", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), 0, System.Guid.Empty);
            m_FieldArray[((int)FieldEnums.fldCulture)] = DbUtilities.InstantiateField("Culture", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), 11, "");
            m_FieldArray[((int)FieldEnums.fldLanguage)] = DbUtilities.InstantiateField("Language", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), 11, "");
            m_FieldArray[((int)FieldEnums.fldSelectedTheme)] = DbUtilities.InstantiateField("SelectedTheme", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), 100, "");
            m_FieldArray[((int)FieldEnums.fldChangePassword)] = DbUtilities.InstantiateField("ChangePassword", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            // New users start with format 1; the Password setter changes this to 4 when it stores
            // a hash.
            m_FieldArray[((int)FieldEnums.fldPasswordFormat)] = DbUtilities.InstantiateField("PwdFormat", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 1);
            m_FieldArray[((int)FieldEnums.fldPasswordSalt)] = DbUtilities.InstantiateField("PwdSalt", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), 128, "");
            m_FieldArray[((int)FieldEnums.fldDisabled)] = DbUtilities.InstantiateField("Disabled", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[((int)FieldEnums.fldAddressId)] = DbUtilities.InstantiateField("Address_Id", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[((int)FieldEnums.fldTimezone)] = DbUtilities.InstantiateField("Timezone", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), 50, "");
            m_FieldArray[((int)FieldEnums.fldInvalidLogonAttempts)] = DbUtilities.InstantiateField("Invalid_Logon_Attempts", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            // Both date columns start as null. EulaAcceptanceUtc then relies on its sentinel-year
            // check to report a missing date.
            m_FieldArray[((int)FieldEnums.fldPasswordSetUtc)] = DbUtilities.InstantiateField("Password_Set_Utc", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtDateTime), 0, null);
            m_FieldArray[((int)FieldEnums.fldEulaAcceptanceUtc)] = DbUtilities.InstantiateField("EulaAcceptanceUtc", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtDateTime), 0, null);
            m_FieldArray[((int)FieldEnums.fldIsGuest)] = DbUtilities.InstantiateField("IsGuest", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[((int)FieldEnums.fldTwoFactorSecret)] = DbUtilities.InstantiateField("TwoFactorSecret", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), 100, "");
            m_FieldArray[((int)FieldEnums.fldIsTemporaryUser)] = DbUtilities.InstantiateField("IsTemporaryUser", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);

        }
        #endregion Constructor

        /// <summary>
        /// Copies the reader's current row into the field array and then lets m_UserGroups continue
        /// with the same reader. Its result is the groups' result, and false if anything outside
        /// the per-column step throws. The reader must already be positioned on a row, as Load
        /// arranges.
        /// </summary>
        protected internal override bool LoadData(System.Data.SqlClient.SqlDataReader DataReader, ref bool EndOfRecords)
        {
            try
            {
                // Walks the slots in FieldEnums order and looks each one up in the reader by its
                // stored column name.
                for (var i = 0; i < m_FieldArray.Length; i++)
                {
                    try
                    {
                        // Goes through SetFieldValue directly, bypassing the property setters.
                        // Loading therefore never re-hashes the password, and never raises
                        // m_Changed or m_PasswordChanged.
                        DbUtilities.SetFieldValue(ref m_FieldArray[i], DataReader[m_FieldArray[i].Name]);
                    }
                    catch { }
                }

                // Hands over the reader, still on the current row, and the end-of-records flag by
                // reference, so the group collection decides how far to read.
                return m_UserGroups.LoadData(DataReader, ref EndOfRecords);
            }
            catch
            {
                return false;
            }
        }

        protected internal override void SetParameters(System.Data.SqlClient.SqlParameterCollection Parameters, DataMemberBase.SPType Index)
        {
            switch (Index)
            {
                case DataMemberBase.SPType.spSelect:
                    // Only a load of type typeUserID adds the UserGuid and ShowActive parameters.
                    // Every other load type sends the four common parameters alone.
                    if (m_LoadIDType == IDTypeEnum.typeUserID)
                    {
                        // In both branches, the business unit, user name and group ID are sent as
                        // empty or zero, so the lookup rests on ID, plus UserGuid for typeUserID.
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserID"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, ID));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("BusinessUnitGuid"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), System.Data.ParameterDirection.Input, -1, System.Guid.Empty));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserName"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), System.Data.ParameterDirection.Input, 40, ""));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGroupID"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, 0));
                        // Reads the raw slot rather than the UserGuid property. This sends the
                        // stored value, Guid.Empty if none, and avoids creating a new GUID in the
                        // middle of a load.
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGuid"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), System.Data.ParameterDirection.Input, -1, DbUtilities.GetFieldValueGuid(m_FieldArray[((int)FieldEnums.fldUserGuid)])));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("ShowActive"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, 0));
                    }
                    else
                    {
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserID"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, ID));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("BusinessUnitGuid"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), System.Data.ParameterDirection.Input, -1, System.Guid.Empty));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserName"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), System.Data.ParameterDirection.Input, 40, ""));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGroupID"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, 0));
                    }

                    // The error-code parameter is appended for select and subscribe calls, but not
                    // for insert or update.
                    Parameters.Add(DbPlatform.CreateErrorCodeParameter());
                    break;

                // Insert and update share one parameter list and one procedure; ID is 0 for an
                // insert.
                case DataMemberBase.SPType.spInsert:
                case DataMemberBase.SPType.spUpdate:
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserID"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, ID));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("Username"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), System.Data.ParameterDirection.Input, UsernameMaxLength, Username));
                    // Password returns the stored hash, so the hash is what reaches the procedure
                    // under the name Password.
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("Password"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), System.Data.ParameterDirection.Input, 1000, Password));
                    // An output parameter with no input value; Update receives the new key back
                    // through the newID argument of ExecuteUpdateProcedure.
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("NewID"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Output, -1, null));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("WinNT_User"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, WinNTUser));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("BusinessUnitGuid"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), System.Data.ParameterDirection.Input, -1, BusinessUnitGuid));
                    // Going through the UserGuid property means an insert without a GUID creates
                    // one here, before the row is written.
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("User_Guid"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), System.Data.ParameterDirection.Input, -1, UserGuid));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("SelectedTheme"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), System.Data.ParameterDirection.Input, 100, SelectedTheme));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("ChangePassword"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, ChangePassword));
                    // Likewise, reading PasswordSalt creates a salt if none exists yet, so every
                    // saved row carries one.
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("PasswordSalt"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), System.Data.ParameterDirection.Input, 128, PasswordSalt));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("PasswordFormat"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, PasswordFormat));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("Disabled"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, IsDisabled));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("Address_Id"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, AddressId));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("Timezone"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), System.Data.ParameterDirection.Input, 50, Timezone));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("Culture"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), System.Data.ParameterDirection.Input, 11, Culture));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("Language"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), System.Data.ParameterDirection.Input, 11, Language));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("InvalidLogonAttempts"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, InvalidLogonAttempts));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("PasswordSetUtc"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtDateTime), System.Data.ParameterDirection.Input, -1, PasswordSetUtc));
                    // A null EulaAcceptanceUtc, including one made from the sentinel year, is sent
                    // as DBNull.Value rather than as a date.
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("EulaAcceptedUtc"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtDateTime), System.Data.ParameterDirection.Input, -1, EulaAcceptanceUtc == null ? (object)DBNull.Value : EulaAcceptanceUtc));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("IsGuest"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, IsGuest));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("TwoFactorSecret"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), System.Data.ParameterDirection.Input, 100, TwoFactorSecret));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("IsTemporaryUser"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, IsTemporaryUser));
                    break;

                case DataMemberBase.SPType.spSubscribe:
                    // Subscribing also sends the Default flag from m_SubscribeGroup; unsubscribing
                    // sends only the group and user IDs.
                    if (!m_Unsubscribe)
                    {
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGroupID"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, m_SubscribeGroup.ID));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserID"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, ID));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("Default"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, m_SubscribeGroup.IsDefault));
                    }
                    else
                    {
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGroupID"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, m_SubscribeGroup.ID));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserID"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, ID));
                    }
                    Parameters.Add(DbPlatform.CreateErrorCodeParameter());
                    break;

                // spDelete adds no parameters, and SPName returns null for it.
                case DataMemberBase.SPType.spDelete:
                    break;
            }
        }

        /// <summary>
        /// Maps each SPType to a stored procedure name through DbPlatform. For spSubscribe, the
        /// answer depends on m_Unsubscribe, which must already be set.
        /// </summary>
        protected internal override string SPName(DataMemberBase.SPType Index)
        {
            switch (Index)
            {
                case DataMemberBase.SPType.spInsert:
                case DataMemberBase.SPType.spUpdate:
                    return DbPlatform.GetProcedureName(DbPlatform.ProcedureEnum.procUpdateUser);
                case DataMemberBase.SPType.spSelect:
                    // Load uses this same procedure. Its rows feed the user fields and then
                    // m_UserGroups through LoadData.
                    return DbPlatform.GetProcedureName(DbPlatform.ProcedureEnum.procUserGroupByUser);    
                case DataMemberBase.SPType.spSubscribe:
                    if (m_Unsubscribe)
                    {
                        return DbPlatform.GetProcedureName(DbPlatform.ProcedureEnum.procUnsubscribeUserGroup);
                    }
                    else
                    {
                        return DbPlatform.GetProcedureName(DbPlatform.ProcedureEnum.procSubscribeUserGroup);
                    }
                // Any other SPType, spDelete included, gets null.
                default:
                    return null;
            }
        }

        ///<summary>
        ///Populate the properties with information from the database.
        ///</summary>
        ///<param name="ID">User ID.</param>
        ///<returns>True if the List has been loaded otherwise False</returns>
        public bool Load(int ID, IDTypeEnum LoadType = IDTypeEnum.typeNone)
        {
            try
            {
                // Goes through the ID setter, so a load also raises m_Changed.
                this.ID = ID;
                m_LoadIDType = LoadType;
                // This runs the spSelect procedure with the parameters SetParameters builds from
                // ID and m_LoadIDType.
                using (var objReader = DbUtilities.ExecuteRecordsetProcedure(this, DataMemberBase.SPType.spSelect))
                {
                    // lngEOF is true when there are no rows, or when the first Read returns false;
                    // otherwise the reader now sits on the first row.
                    var lngEOF = (objReader.HasRows ? !(objReader.Read()) : true);
                    // Returns false without touching any field when no row is found. Otherwise the
                    // result is whatever LoadData reports. Any exception, including one from
                    // opening the reader, also yields false.
                    return !lngEOF && LoadData(objReader, ref lngEOF);
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Inserts when ID is 0 and updates otherwise. exceedsLicenseLimit is always reset to false
        /// first, then set to true only when an insert is refused because of the user licence
        /// count.
        /// </summary>
        public void Update(ref bool exceedsLicenseLimit)
        {
            exceedsLicenseLimit = false;

            if (ID == 0)
            {
                // Inserting a new user
                if (!IsTemporaryUser || !LicenseController.HasModule(BusinessUnitGuid, CybevexModule.PublicLinks))
                {
                    // The licence check is skipped only for a temporary user in a business unit
                    // that has the PublicLinks module. Every other new user is counted.
                    int licensedUserAccounts = LicenseController.GetLicense(BusinessUnitGuid).NumUsersAllowed;
                    // A limit of int.MaxValue means unlimited. Otherwise the current count must
                    // exceed the limit to refuse the insert. For example, with a limit of 10, a
                    // count of 10 still inserts and a count of 11 refuses.
                    if (licensedUserAccounts != int.MaxValue
                        && UserController.GetUserCount(BusinessUnitGuid) > licensedUserAccounts)
                    {
                        exceedsLicenseLimit = true;
                    }
                }

                if (!exceedsLicenseLimit)
                {
                    var newID = 0;
                    // newID comes back from the procedure through the ref argument. If it stays 0,
                    // ID is not set and no password history is written.
                    DbUtilities.ExecuteUpdateProcedure(this, DataMemberBase.SPType.spInsert, ref newID);
                    if (newID != 0)
                    {
                        // Goes through the ID setter, which also raises m_Changed.
                        ID = newID;
                        // The stored hash is recorded, and m_PasswordChanged is cleared so a later
                        // Update does not write the same entry again.
                        UserController.InsertPasswordHistory(BusinessUnitGuid, UserGuid, Password);
                        m_PasswordChanged = false; 
                    }
                }
            }
            else
            {
                if (m_Changed)
                {
                    // The update runs only while m_Changed is true. Password history is then
                    // written only if the Password setter ran since the last save.
                    DbUtilities.ExecuteUpdateProcedure(this, DataMemberBase.SPType.spUpdate);
                    if (m_PasswordChanged)
                    {
                        UserController.InsertPasswordHistory(BusinessUnitGuid, UserGuid, Password);
                        m_PasswordChanged = false;
                    }
                }
            }
        }

        #region Password Validation
        /// <summary>
        /// Raised by the Password setter and cleared by Update once the history entry is written.
        /// </summary>
        private bool m_PasswordChanged;
        /// <summary>
        /// The punctuation counted as special characters in the complexity check. Matching is exact
        /// per character.
        /// </summary>
        const string m_SpecialCharacters = "~!@#$%^&*_-+=`|\\(){}[]:;'<>\",.?/";
        /// <summary>
        /// Maximum username length, shared by the column definition and the insert/update
        /// parameter.
        /// </summary>
        public const int UsernameMaxLength = 256;

        /// <summary>
        /// Applies the business unit's password options in a fixed order: minimum length,
        /// complexity, the common-password list, then history. It returns false at the first
        /// failure and sets message to that rule's error. It returns true when every enabled rule
        /// passes. The hash argument is used only for the history check.
        /// </summary>
        public bool ValidatePasswordAgainstSecuritySettings(string password, string hash, ref PasswordValidationError message)
        {
            // A null or empty password passes at once, and message is left unchanged.
            if (password == default || String.IsNullOrEmpty(password))
                return true;

            int intMinSize = GlobalOptionsController.GetMinimumPasswordLength(BusinessUnitGuid, false);
            // A minimum of 0 or less turns this rule off. For example, with a minimum of 8, a
            // 7-character password fails.
            if (intMinSize > 0 && password.Length < intMinSize)
            {
                message = PasswordValidationError.MinimumLength;
                return false;
            }

            if (GlobalOptionsController.GetComplexPasswords(BusinessUnitGuid, false))
            {
                // A password that contains the username, compared without regard to case, fails
                // complexity. An empty Username matches at position 0, so every password fails
                // here while this option is on.
                if (password.IndexOf(Username, StringComparison.OrdinalIgnoreCase) > -1)
                {
                    message = PasswordValidationError.ComplexPassword;
                    return false;
                }

                // Each flag records whether at least one character of that kind appears anywhere
                // in the password.
                bool blnLower = false, blnUpper = false, blnSpecialCharacter = false, blnSpecial = false, blnNumeral = false;
                foreach (var chrChar in password)
                {
                    if (char.IsLower(chrChar))
                        blnLower = true;

                    if (char.IsUpper(chrChar))
                        blnUpper = true;

                    if (char.IsDigit(chrChar))
                        blnNumeral = true;

                    if (m_SpecialCharacters.IndexOf(chrChar) > -1)
                        blnSpecialCharacter = true;

                    // Counts letters that are neither lower nor upper case, such as letters from
                    // scripts without case, as their own category.
                    if (char.IsLetter(chrChar) && !char.IsLower(chrChar) && !char.IsUpper(chrChar))
                        blnSpecial = true;
                }

                int count = 0;

                if (blnLower)
                    count += 1;

                if (blnUpper)
                    count += 1;

                if (blnNumeral)
                    count += 1;

                if (blnSpecialCharacter)
                    count += 1;

                if (blnSpecial)
                    count += 1;

                // At least three of the five categories must be present. For example, Abc12345 has
                // lower, upper and digit, which makes 3 and passes. abcdefg1 has only lower and
                // digit, which makes 2 and fails.
                if (count < 3)
                {
                    message = PasswordValidationError.ComplexPassword;
                    return false;
                }
            }

            if (GlobalOptionsController.GetDisallowCommonPwds(BusinessUnitGuid, false))
            {
                // The same username test as the complexity rule, reported as a common-password
                // error when only this option is on.
                if (password.IndexOf(Username, StringComparison.OrdinalIgnoreCase) > -1)
                {
                    message = PasswordValidationError.DisallowCommonPwd;
                    return false;
                }

                // The list comes from a text resource embedded in this assembly, with one entry
                // per line.
                using (var dataStream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Cybevex.DataObjects.CommonPasswordDenialList.txt"))
                {
                    using (var dataReader = new System.IO.StreamReader(dataStream))
                    {
                        // Reads until Peek returns -1 at end of stream, comparing line by line.
                        while (dataReader.Peek() >= 0)
                        {
                            var item = dataReader.ReadLine();
                            // Blank lines are skipped. A match must be exact and case-sensitive,
                            // so a password that differs from an entry only in case passes.
                            if (!(item == default || String.IsNullOrEmpty(item)) && item.Equals(password))
                            {
                                message = PasswordValidationError.DisallowCommonPwd;
                                return false;
                            }
                        }
                    }
                }
            }

            // Runs only when the history count option is above 0, and checks the supplied hash
            // against this user's earlier hashes.
            if ((GlobalOptionsController.GetPasswordHistoryCount(BusinessUnitGuid, false) > 0)
                && UserController.HasPasswordBeenUsed(UserGuid, hash))
            {
                message = PasswordValidationError.PasswordHistory;
                return false;
            }

            return true;
        }
        #endregion Password Validation

        #region Subscribe
        /// <summary>
        /// Loads the target group and checks both the project licence and the mobile-app licence.
        /// Only when both allow it does it store the group in m_SubscribeGroup and run spSubscribe.
        /// Otherwise it throws, and no database change is made.
        /// </summary>
        public void SubscribeUserGroup(int groupId, bool setDefault = false)
        {
            UserGroup objGroup = new UserGroup();
            // The full group is needed because both licence checks read its GUID, name, ID and
            // system-group flag.
            objGroup.Load(groupId);

            // These message strings collect group names from the licence checks, but nothing reads
            // them after this method returns.
            string licenseMessageRuntime = "";
            string licenseMessageDesigner = "";
            string mobileLicenseWarn = "";
            // The && stops evaluation, so the mobile check runs only if the project check has
            // already passed.
            if (IsProjectLicenseAvailable(BusinessUnitGuid, UserGuid, objGroup, ref licenseMessageRuntime, ref licenseMessageDesigner)
                && IsMobileUserLicenseAvailable(BusinessUnitGuid, objGroup, ref mobileLicenseWarn))
            {

                // These fields must be set before the call below, because SetParameters reads them
                // while it builds the parameters.
                m_SubscribeGroup.ID = groupId;
                m_SubscribeGroup.IsDefault = setDefault;
                m_Unsubscribe = false;
                DbUtilities.ExecuteUpdateProcedure(this, DataMemberBase.SPType.spSubscribe);
            }
            else
            {
                // A refusal from either licence check ends up as this same general Exception.
                throw new Exception("Adding users to this group (id: " + groupId + ") exceeds a licence count, check Licensing to see limits.");
            }
        }

        /// <summary>
        /// Adapts a UserGroup to the private check below using its GroupGuid and Name.
        /// </summary>
        public static bool IsProjectLicenseAvailable(Guid businessUnitGuid, Guid userGuid, UserGroup group, ref string displayMessageTemporary, ref string displayMessageInternal)
        {
            return IsProjectLicenseAvailable(businessUnitGuid, userGuid, group.GroupGuid, group.Name, ref displayMessageTemporary, ref displayMessageInternal);
        }

        /// <summary>
        /// The same adaptation for a Model.Group.
        /// </summary>
        public static bool IsProjectLicenseAvailable(Guid businessUnitGuid, Guid userGuid, Model.Group group, ref string displayMessageTemporary, ref string displayMessageInternal)
        {
            return IsProjectLicenseAvailable(businessUnitGuid, userGuid, group.GroupGuid, group.Name, ref displayMessageTemporary, ref displayMessageInternal);
        }

        /// <summary>
        /// Chooses between the guest path and the internal path using the user's IsGuest flag. On
        /// refusal, it appends the group name and a comma to that path's message. Over several
        /// calls, the message builds a list such as "Sales, Support, ".
        /// </summary>
        private static bool IsProjectLicenseAvailable(Guid businessUnitGuid, Guid userGuid, Guid groupGuid, string groupName, ref string displayMessageTemporary, ref string displayMessageInternal)
        {
            Model.License license = LicenseController.GetLicense(businessUnitGuid);
            Model.User user = UserController.GetUser(userGuid);
            // A user that is not found, or is not a guest, takes the internal branch. The guest
            // branch also applies only when the licence lacks unlimited anonymous projects.
            if (user != null && user.IsGuest && !license.HasUnlimitedAnonymousProjects)
            {
                // Refuses only when both calls return false: the group access check and the
                // project licence check for the group's project count.
                if (!UserController.CheckUserAccessByGroup(groupGuid, true)
                    && !LicenseController.IsProjectLicenseAvailable(businessUnitGuid, true, ProjectController.GetProjectCount(Guid.Empty, groupGuid, true)))
                {
                    displayMessageTemporary += groupName + ", ";
                    return false;
                }
            }
            else
            {
                // An unlimited internal licence passes at once. Otherwise the access check and the
                // project licence check must both fail for a refusal.
                if (!license.HasUnlimitedInternalProjects
                    && !UserController.CheckUserAccessByGroup(groupGuid, false)
                    && !LicenseController.IsProjectLicenseAvailable(businessUnitGuid, false, ProjectController.GetProjectCount(Guid.Empty, groupGuid, false)))
                {
                    displayMessageInternal += groupName + ", ";
                    return false;
                }
            }

            // Reached when the relevant branch found no reason to refuse.
            return true;
        }

        /// <summary>
        /// Adapts a UserGroup by its ID, Name and IsSystemGroup flag.
        /// </summary>
        public static bool IsMobileUserLicenseAvailable(Guid businessUnitGuid, UserGroup group, ref string displayMessageOffline)
        {
            return IsMobileUserLicenseAvailable(businessUnitGuid, group.ID, group.Name, group.IsSystemGroup, ref displayMessageOffline);
        }

        /// <summary>
        /// The same adaptation for a Model.Group, using GroupId.
        /// </summary>
        public static bool IsMobileUserLicenseAvailable(Guid businessUnitGuid, Model.Group group, ref string displayMessageOffline)
        {
            return IsMobileUserLicenseAvailable(businessUnitGuid, group.GroupId, group.Name, group.IsSystemGroup, ref displayMessageOffline);
        }

        /// <summary>
        /// Only the system group named exactly "Mobile App Users" is limited. The name comparison
        /// is ordinal and case-sensitive, and every other group passes.
        /// </summary>
        private static bool IsMobileUserLicenseAvailable(Guid businessUnitGuid, int groupId, string groupName, bool isSystemGroup, ref string displayMessageOffline)
        {
            if (isSystemGroup && groupName.Equals("Mobile App Users", StringComparison.Ordinal))
            {
                // int.MaxValue means unlimited. Otherwise the current count must be below the
                // limit. For example, with a limit of 5, a count of 4 allows one more user and a
                // count of 5 refuses.
                int mobile_app_user_limit = LicenseController.GetLicense(businessUnitGuid).NumAppUsersAllowed;
                if (mobile_app_user_limit == int.MaxValue)
                {
                    return true;
                }
                else if (UserController.GetUsersCount(businessUnitGuid, groupId, "", "", "", 1) < mobile_app_user_limit)
                {
                    return true;
                }
                else
                {
                    // Appends the group name and a comma so callers checking several groups can
                    // list each refused one.
                    displayMessageOffline += groupName + ", ";
                    return false;
                }
            }
            else
            {
                return true;
            }
        }
        #endregion Subscribe

        #region Unsubscribe
        /// <summary>
        /// Runs spSubscribe with m_Unsubscribe set, so SPName picks the unsubscribe procedure. No
        /// licence check runs on this path.
        /// </summary>
        public void UnsubscribeUserGroup(long GroupID)
        {
            // The long is narrowed to int because the group ID is stored and sent as int.
            m_SubscribeGroup.ID = (int)GroupID;
            // IsDefault keeps its last value, but the unsubscribe branch of SetParameters does not
            // send it.
            m_Unsubscribe = true;
            DbUtilities.ExecuteUpdateProcedure(this, DataMemberBase.SPType.spSubscribe);
        }
        #endregion Unsubscribe

        #region Temporary User
        /// <summary>
        /// Builds and saves a temporary user for the given business unit, linked to a new address
        /// book entry. The licence outcome of Update is discarded. If the insert returned no ID,
        /// the user comes back with ID 0.
        /// </summary>
        public static User CreateTemporaryUser(string email, string fullName, Guid businessUnit)
        {
            var user = new User();
            var address = new AddressBookItem();
            var showExceeded = false;

            user.BusinessUnitGuid = businessUnit;
            // Reading UserGuid creates the GUID here, so the username equals the GUID that the
            // insert later stores.
            user.Username = user.UserGuid.ToString();
            user.IsTemporaryUser = true;

            address.EmailAddress = email;
            address.FullName = fullName;
            // The address is saved before its AddressId is read on the next line.
            AddressController.Update(address);

            user.AddressId = address.AddressId;
            // For a temporary user, Update skips the user licence count only when the business
            // unit has the PublicLinks module.
            user.Update(ref showExceeded);

            return user;
        }
        #endregion Temporary User
    }
}
