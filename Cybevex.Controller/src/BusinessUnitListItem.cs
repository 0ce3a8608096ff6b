/*
 * Pairs a business unit's Guid with its tenant key bytes.
 */
using System;

namespace Cybevex.Controller
{
    public struct BusinessUnitListItem
    {
        public Guid BusinessUnitGuid;
        public byte[] TenantKey;
    }
}
