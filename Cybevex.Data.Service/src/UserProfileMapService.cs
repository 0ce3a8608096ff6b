/*
 * Reads and saves the user profile field mappings of one business unit through a context held by
 * each instance. GetConfiguredMapping narrows GetAllMapping to mappings whose FieldTo is set.
 * UpdateMapping looks for a stored mapping with the same ProfileMapGuid in the same unit and
 * inserts the object if there is none. Otherwise it copies FieldTo and CustomFieldId onto the
 * tracked row, storing an empty FieldTo as null so the configured list drops it, and saves at
 * once.
 */
using System.Collections;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using System.Linq.Expressions;
using Cybevex.Model;
using System;

namespace Cybevex.Data.Service
{
    /// <summary>
    /// Each instance owns its own CybevexCatalog context, so entities loaded here are tracked only
    /// by this instance.
    /// </summary>
    public class UserProfileMapService
    {
        private CybevexCatalog db = new CybevexCatalog();

        public IEnumerable<UserProfileMapping> GetConfiguredMapping(Guid businessUnitGuid)
        {
            // Both queries stay deferred, so the FieldTo filter runs together with the business
            // unit filter each time the result is enumerated.
            return (from UserProfileMapping m in GetAllMapping(businessUnitGuid)
                    where !string.IsNullOrEmpty(m.FieldTo)
                    select m);
        }

        public IEnumerable<UserProfileMapping> GetAllMapping(Guid businessUnitGuid)
        {
            return (from UserProfileMapping m in db.UserProfileMapping
                    where m.BusinessUnitGuid == businessUnitGuid
                    select m);
        }

        public void UpdateMapping(UserProfileMapping userProfileMapping)
        {
            // The lookup is limited to the incoming BusinessUnitGuid, so a mapping whose
            // ProfileMapGuid exists only under another unit is inserted as new.
            UserProfileMapping original = GetAllMapping(userProfileMapping.BusinessUnitGuid).FirstOrDefault(m => m.ProfileMapGuid == userProfileMapping.ProfileMapGuid);

            if (original == null)
            {
                // The caller's object is the one that becomes tracked and saved.
                db.UserProfileMapping.Add(userProfileMapping);
            }
            else
            {
                // Call FirstOrDefault on the current context otherwise we'll end up with an unexpected conflict
                original.FieldTo = string.IsNullOrEmpty(userProfileMapping.FieldTo) ? null : userProfileMapping.FieldTo;
                original.CustomFieldId = userProfileMapping.CustomFieldId;
                db.Entry(original).State = EntityState.Modified;
            }

            Save();
        }

        public void Save()
        {
            db.SaveChanges();
        }
    }
}
