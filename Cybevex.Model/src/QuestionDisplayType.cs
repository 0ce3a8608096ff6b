/*
 * Question display styles, numbered by position with MultiChoice as the zero default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum QuestionDisplayType
    {
        MultiChoice,
        MultiSelect,
        Dropdown,
        List,
        Search,
        Popup,
        Upload,
        UploadOrSearch,
        ExistingContentItem,
        AutoComplete,
        LikertScale,
        MultiChoiceToggleButton,
        MultiSelectToggleButton,
        MultiSelectDropdown,
        DataGrid,
        TileButton,
        DatePicker,
        DateFields,
        TextBox,
        /// <summary>
        /// TextArea is 19; inserting a member earlier would shift every later number.
        /// </summary>
        TextArea,
    }
}
