using System;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A stored asset and the run it belongs to.
    /// </summary>
    public class Asset
    {
        public Guid AssetID { get; set; }
        public Guid RunID { get; set; }
    }
}
