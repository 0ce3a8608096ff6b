/*
 * Output settings for one group: the output type plus lock, full-font embedding and outline flags.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public class GroupOutput
    {
        public Guid GroupGuid { get; set; }
        public OutputType OutputType { get; set; }
        public Boolean Lock { get; set; }
        public Boolean EmbedFullFonts { get; set; }
        public Boolean CreateOutline { get; set; }
    }
}
