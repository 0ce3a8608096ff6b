/*
 * A permission with its Guid, name and description, kept in private fields behind plain properties
 * that neither check nor change values.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public class Permission
    {
        private Guid m_PermissionGuid;
        private string m_Name;
        private string m_Description;

        public Guid PermissionGuid
        {
            get { return m_PermissionGuid; }
            set { m_PermissionGuid = value; }
        }

        public string Name
        {
            get { return m_Name; }
            set { m_Name = value; }
        }

        public string Description
        {
            get { return m_Description; }
            set { m_Description = value; }
        }
    }
}
