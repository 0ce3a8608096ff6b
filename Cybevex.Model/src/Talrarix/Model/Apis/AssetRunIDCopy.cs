using System;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// Moves the assets of one run to another run.
    /// </summary>
    public class AssetRunIDCopy
    {
        public Guid OldRunID { get; set; }
        public Guid NewRunID { get; set; }
    }
}
