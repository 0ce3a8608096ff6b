using System;
using Cybevex.Model;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A client's request for the data of a data object: the filter, data the client supplies for
    /// data sources that query it, and the workflow task the request is made for.
    /// </summary>
    public class DataRequest
    {
        public Guid DataObjectGuid { get; set; }
        public string CustomData { get; set; }
        public DataFilter Criteria { get; set; }
        public Guid? TaskListStateGuid { get; set; }
    }
}
