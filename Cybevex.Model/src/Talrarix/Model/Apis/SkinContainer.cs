using Cybevex.Model;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A form's skin sent to a client.
    /// </summary>
    public class SkinContainer
    {
        public Skin Skin { get; set; }
    }
}
