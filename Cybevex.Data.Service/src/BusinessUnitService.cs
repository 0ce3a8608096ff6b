/*
 * Looks up one business unit by GUID, using a catalog instance created with each service object.
 */
using Cybevex.Model;
using System;
using System.Linq;

namespace Cybevex.Data.Service
{
    public class BusinessUnitService
    {
        CybevexCatalog db = new CybevexCatalog();

        public BusinessUnit GetBusinessUnit(Guid id)
        {
            // Gives the default value instead of throwing when nothing matches.
            return db.BusinessUnits.FirstOrDefault(bu => bu.BusinessUnitGuid == id);
        }
    }
}
