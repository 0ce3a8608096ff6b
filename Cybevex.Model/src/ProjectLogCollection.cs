/*
 * Indexes project logs by LogGuid; a duplicate LogGuid on add throws ArgumentException.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class ProjectLogCollection : KeyedCollection<Guid, ProjectLog>
    {
        protected override Guid GetKeyForItem(ProjectLog item)
        {
            return item.LogGuid;
        }
    }
}
