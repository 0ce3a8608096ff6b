/*
 * Names a data provider and records whether it supports provided data.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public class DataProvider
    {
        public string ProviderName { get; set; }
        public bool SupportsProvidedData { get; set; }
    }
}
