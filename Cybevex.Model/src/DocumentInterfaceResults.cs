using System;
using System.Collections.Generic;

namespace Cybevex.Model
{
    /// <summary>
    /// What a project's templates hold for the document interface: the placeholders of each
    /// template (by document guid) and the custom styles of its Word templates.
    /// </summary>
    public class DocumentInterfaceResults
    {
        public Dictionary<Guid, List<PlaceholderReference>> Placeholders { get; set; }
        public StyleDetail[] Styles { get; set; }
    }
}
