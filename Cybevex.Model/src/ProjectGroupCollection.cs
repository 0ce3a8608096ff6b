/*
 * Indexes project groups by ProjectGroupGuid; adding a duplicate Guid throws ArgumentException.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class ProjectGroupCollection : KeyedCollection<Guid, ProjectGroup>
    {
        protected override Guid GetKeyForItem(ProjectGroup item)
        {
            return item.ProjectGroupGuid;
        }
    }
}
