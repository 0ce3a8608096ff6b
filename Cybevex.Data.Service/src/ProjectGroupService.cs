/*
 * Reads project groups from the catalog: either those a user reaches through folder group
 * membership, within any enforced publish window, or those matching one identifier.
 */
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using Cybevex.Model;

namespace Cybevex.Data.Service
{
    public class ProjectGroupService
    {
        CybevexCatalog db;

        public ProjectGroupService()
        {
            db = new CybevexCatalog();
        }

        public ProjectGroupService(CybevexCatalog catalog)
        {
            db = catalog;
        }
    
        /// <summary>
        /// A group qualifies when its folder has a group containing the user and, if the period is
        /// enforced, today lies in [start, finish). Null bounds are open, so a group starting today
        /// is included, and one finishing today is not. Distinct drops repeated rows.
        /// </summary>
        public IEnumerable<ProjectGroup> Available(Guid userGuid)
        {
            return (from projectGroup in db.ProjectGroups
                    join folder in db.Folders on projectGroup.FolderGuid equals folder.FolderGuid
                    where folder.Groups.Any(g => g.Users.Any(u => u.UserGuid == userGuid))
                    && (projectGroup.EnforceAvailabilityPeriod == false
                    || ((projectGroup.PublishStartDate == null || projectGroup.PublishStartDate <= DateTime.Today)
                    && (projectGroup.PublishFinishDate == null || projectGroup.PublishFinishDate > DateTime.Today)))
                    select projectGroup).Distinct();
        }

        public System.Collections.Generic.IEnumerable<ProjectGroup> ProjectGroup(Guid groupGuid)
        {
            return db.ProjectGroups.Where(x => x.ProjectGroupGuid == groupGuid).AsEnumerable();
        }
    }
}
