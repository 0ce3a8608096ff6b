/*
 * Project features as bit flags, combined with bitwise OR; None is zero.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    [Flags]
    public enum ProjectFeatureFlag
    {
        None = 0,
        WorkflowGeneral = 1,
        DataSource = 2,
        ContentLibraryExistingItem = 4,
        ContentLibrarySearch = 8,
        Address = 16,
        RichText = 64,
        Custom = 128,
        WorkflowSpecifiedStart = 256,
        Fragments = 512,
        Summary = 1024,
        RunActionButton = 2048,
        /// <summary>
        /// Declared last, but 32 fills the gap between Address and RichText.
        /// </summary>
        Styles = 32
    }
}
