/*
 * Backs a rich-text question editor. The constructor picks the editor's language code from the
 * current UI culture; the other members supply the row count, copy-and-paste visibility, a colour
 * conversion and a generated script that adds a protected-fields menu. Values come from the
 * wrapped question's model, passed to the base constructor, and from the wizard's protected field
 * list.
 */
using Cybevex.Common;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using System.Collections.Generic;
using System.Globalization;
using System;
using Cybevex.QAWizard.Design.Extensions;
using RichTextQuestion = Cybevex.QAWizard.RichTextQuestion;
using AnswerExpressionBuilder = Cybevex.QAWizard.AnswerExpressionBuilder;

namespace Cybevex.ViewModel.Core
{
    public class RichTextQuestionViewModel : QuestionViewModel<RichTextQuestion>
    {
        /// <summary>
        /// Fixed at construction from the UI culture current at that moment.
        /// </summary>
        public string Language { get; set; }
        public bool ServerSpellCheck { get; set; }
        /// <summary>
        /// Starts as an empty array rather than null.
        /// </summary>
        public StyleDetail[] Styles { get; set; }

        /// <summary>
        /// Values of 1 or less fall back to 10 rows.
        /// </summary>
        public virtual int TextRows 
        {
            get
            {
                // E.g. 0 or 1 gives 10 rows, 4 gives 4.
                if (Question.RichTextQuestionModel.TextRows > 1)
                {
                    return Question.RichTextQuestionModel.TextRows;
                }
                return 10;
            }
        }

        public RichTextQuestionViewModel(RichTextQuestion model)
            : base(model)
        {
            Styles = new List<StyleDetail>().ToArray();
            // The editor language comes from the UI culture's two-letter prefix, with some mapped
            // to regional codes; e.g. "pt-BR" gives pt_BR, other "pt" cultures give pt_PT, and
            // unlisted languages give "en".
            string currentUICulture = CultureInfo.CurrentUICulture.Name;
            string languageCode = "";

            // A culture name shorter than two characters leaves the code empty, which matches no
            // case and gives "en".
            if (currentUICulture != null && currentUICulture.Length >= 2)
            {
                languageCode = currentUICulture.Substring(0, 2).ToLowerInvariant();
            }

            switch (languageCode)
            {
                // These five languages pass through as their two-letter codes.
                case "ar":
                case "de":
                case "es":
                case "ja":
                case "nl":
                    Language = languageCode;
                    break;
                case "th":
                    Language = "th_TH";
                    break;
                case "fr":
                    Language = "fr_FR";
                    break;
                case "ko":
                    Language = "ko_KR";
                    break;
                case "pt":
                    // Only a culture named exactly pt-BR, in any case, gives pt_BR; pt-PT or pt-AO
                    // give pt_PT.
                    if (String.Equals("pt-br", currentUICulture, StringComparison.OrdinalIgnoreCase))
                    {
                        Language = "pt_BR";
                    }
                    else
                    {
                        Language = "pt_PT";
                    }
                    break;
                case "zh":
                    // Only exactly zh-TW gives zh_TW; names such as zh-HK or zh-Hant-TW give
                    // zh_CN.
                    if (String.Equals("zh-tw", currentUICulture, StringComparison.OrdinalIgnoreCase))
                    {
                        Language = "zh_TW";
                    }
                    else
                    {
                        Language = "zh_CN";
                    }
                    break;
                default:
                    Language = "en";
                    break;
            }
        }

        /// <summary>
        /// Builds editor JavaScript for a Fields menu that inserts each protected field's evaluated
        /// reference; names and values are JavaScript-encoded because they are placed inside quoted
        /// literals.
        /// </summary>
        public virtual string ProtectedFieldsButton()
        {
            if (Question.RichTextQuestionModel.ShowProtectedFields)
            {
                // Each menu entry is appended with a trailing comma, which is trimmed after the
                // loop.
                string button = "editor.addButton('protectedFields', {type: 'menubutton', text: 'Fields', icon: false, menu: [";
                foreach (ProtectedField field in Question.WizardFragment.WizardModel.ProtectedFields)
                {
                    // The reference is evaluated with the question's fragment and repeat parent
                    // and an empty fallback, so the inserted content is the evaluated text.
                    button += "{ text: '" + Functions.JavaScriptStringEncode(field.Name) + "', onclick: function(){editor.insertContent('" + 
                        Functions.JavaScriptStringEncode(AnswerExpressionBuilder.EvaluateValidReferences(field.Reference, Question.WizardFragment, Question.LayoutRepeatParent, "", true)) + "');}},";
                }
                // With no fields nothing is trimmed and the menu is empty.
                if (Question.WizardFragment.WizardModel.ProtectedFields.Count > 0)
                {
                    // Drops the trailing comma after the last menu entry.
                    button = button.Remove(button.Length - 1);
                }
                button += "]});";
                return button;
            }

            // An empty string adds nothing to the editor script when protected fields are off.
            return "";
        }

        public string ConvertColour(int val)
        {
            // Converts an ARGB integer colour to hex text through the shared helper.
            return Functions.ArgbToHex(val);
        }

        public virtual bool ShowCopyAndPaste
        {
            get
            {
                return Question.RichTextQuestionModel.ShowCopyAndPaste;
            }
        }

    }
}
