namespace Talrarix.Model.Apis
{
    /// <summary>
    /// Tenant settings handed to clients.
    /// </summary>
    public class Settings
    {
        public bool ShowOptional { get; set; }
        public bool EnableCommentsPurge { get; set; }
        public Cybevex.Model.Skin Skin { get; set; }
        public int MaximumContentLength { get; set; }
    }
}
