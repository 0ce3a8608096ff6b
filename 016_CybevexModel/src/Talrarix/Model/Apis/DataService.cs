using System;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A data source as listed to clients.
    /// </summary>
    public class DataService
    {
        public Guid DataServiceGuid { get; set; }
        public string Name { get; set; }
        public string ProviderName { get; set; }
    }
}
