/*
 * Links one permission to one role by their Guids, kept in private fields behind plain properties.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public class RolePermission
    {
        private Guid m_PermissionGuid;
        private Guid m_RoleGuid;

        public Guid PermissionGuid
        {
            get { return m_PermissionGuid; }
            set { m_PermissionGuid = value; }
        }

        public Guid RoleGuid
        {
            get { return m_RoleGuid; }
            set { m_RoleGuid = value; }
        }
    }
}
