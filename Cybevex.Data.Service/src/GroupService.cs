/*
 * Filters the catalog's groups by business unit, optionally keeping only the auto-assigned ones.
 */
using Cybevex.Model;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Cybevex.Data.Service
{
    public class GroupService
    {
        CybevexCatalog db = new CybevexCatalog();

        public IEnumerable<Group> GetGroups(Guid businessUnitGuid)
        {
            // Query execution is deferred: the filter runs against the catalog each time the
            // result is enumerated.
            return from Group g in db.Groups
                   where g.BusinessUnitGuid == businessUnitGuid
                   select g;
        }

        public IEnumerable<Group> GetAutoAssignedGroups(Guid businessUnitGuid)
        {
            // Keeps a group only when IsAutoAssigned equals true.
            return from Group g in db.Groups
                   where g.BusinessUnitGuid == businessUnitGuid && g.IsAutoAssigned == true
                   select g;
        }
    }
}
