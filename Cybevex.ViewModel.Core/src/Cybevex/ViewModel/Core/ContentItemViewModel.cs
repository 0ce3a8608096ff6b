/*
 * A plain data holder for one content library item, used as the element type of
 * ContentLibraryQuestionViewModel search results.
 */
using System;

using Cybevex.Model;

namespace Cybevex.ViewModel.Core
{
    public class ContentItemViewModel
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public ContentType TypeId { get; set; }
        public bool IsNative { get; set; }
    }
}
