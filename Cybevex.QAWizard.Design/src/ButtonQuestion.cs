/*
 * Defines a serializable button question that holds its look (title, badge, light and dark
 * colours, focus ring, size, icon) and where it leads (a URL with a new-tab flag, a page guid and
 * a project-group guid). It always reports the Button question type and starts with the TileButton
 * display type. Cloning copies the base fields onto a fresh instance and then copies every button
 * setting across.
 */
using System;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public sealed class ButtonQuestion : Question
    {
        public ButtonType ButtonType { get; set; }

        public string Title { get; set; }

        public string Badge { get; set; }

        /// <summary>
        /// The colour strings start empty rather than null, so a button with no colour set still
        /// gives an empty string to readers and to clones.
        /// </summary>
        public string BackColour { get; set; } = string.Empty;

        public string BackColourDark { get; set; } = string.Empty;

        public string BackToggleColour { get; set; } = string.Empty;
        
        public string BackToggleColourDark { get; set; } = string.Empty; 
        
        public string FocusRingColour { get; set; } = string.Empty;

        public ButtonSize Size { get; set; }

        public string Icon { get; set; }

        public string LaunchUrl { get; set; }

        public bool NewTab { get; set; } = true;

        /// <summary>
        /// Both guids stay Guid.Empty until assigned.
        /// </summary>
        public Guid GoToPageGuid { get; set; }
        public Guid GoToProjectGroupGuid { get; set; }

        /// <summary>
        /// The type comes from the class and has no setter, so cloning never copies it.
        /// </summary>
        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get { return QuestionType.QuestionTypeEnum.Button; }
        }

        public ButtonQuestion(Guid questionGuid)
            : base(questionGuid)
        {
            // This runs after the base constructor, so TileButton replaces any display type the
            // base left.
            DisplayType = QuestionDisplayType.TileButton;
        }

        /// <summary>
        /// The base fields are copied first and the button settings afterwards, so the button's
        /// DisplayType overrides any value the base sets.
        /// </summary>
        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            // The copy gets a new guid; the page and project guids it navigates to stay the same.
            ButtonQuestion result = new ButtonQuestion(Guid.NewGuid());
            // nextQuestionId is passed by ref, so whatever the base copy does to it reaches the
            // caller.
            CloneWithoutAnswers(ref nextQuestionId, result);
            result.ButtonType = this.ButtonType;
            result.Title = this.Title;
            result.Badge = this.Badge;
            result.BackColour = this.BackColour;
            result.BackToggleColour = this.BackToggleColour;
            result.FocusRingColour = this.FocusRingColour;
            result.BackColourDark = this.BackColourDark;
            result.BackToggleColourDark = this.BackToggleColourDark;
            result.Size = this.Size;
            result.Icon = this.Icon;
            result.LaunchUrl = this.LaunchUrl;
            result.NewTab = this.NewTab;
            result.GoToPageGuid = this.GoToPageGuid;
            result.GoToProjectGroupGuid = this.GoToProjectGroupGuid;
            // This copies the source's current display type, so a button changed from TileButton
            // keeps its own choice rather than the constructor default.
            result.DisplayType = this.DisplayType;
            return result;
        }
    }
}
