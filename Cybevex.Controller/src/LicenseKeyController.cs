/*
 * Forwards both HasModule overloads unchanged to LicenseController, so either class gives the same
 * answer; the Obsolete attribute makes the compiler warn at each use.
 */
using System;
using Cybevex.Model;
using Cybevex.Dal;
using System.Data.Common;

namespace Cybevex.Controller
{
    [Obsolete("Use LicenseController instead")]
    public class LicenseKeyController
    {
        public static bool HasModule(Guid businessUnitGuid, CybevexModule moduleId)
        {
            return LicenseController.HasModule(businessUnitGuid, moduleId);
        }
        
        public static bool HasModule(Guid businessUnitGuid, string moduleId)
        {
            return LicenseController.HasModule(businessUnitGuid, moduleId);
        }
    }
}
