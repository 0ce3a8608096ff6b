using System;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// An asset sent by a client to store for a run: its bytes in base64, the run and, when the client
    /// names it, the asset's id.
    /// </summary>
    public class AssetUpload
    {
        public string Base64Data { get; set; }
        public Guid RunID { get; set; }
        public Guid? AssetID { get; set; }
    }
}
