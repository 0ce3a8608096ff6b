/*
 * Models a question answered by drawing in ink over a background. The constructor sets a static
 * image background and black ink, and ImageSettings is created on first read. CloneWithoutAnswers
 * builds a new instance under a fresh guid and copies the ink and image fields onto it. It then
 * hands the copy to the base overload, which copies the shared fields and gives out the question
 * ID.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public sealed class InkQuestion : Question
    {
        /// <summary>
        /// Stays null until the ImageSettings getter first runs, so read it only through that
        /// property.
        /// </summary>
        private ImageSettings m_ImageSettings = null;

        /// <summary>
        /// The base constructor sets the guid and the common defaults first, then Init sets the
        /// defaults for ink questions.
        /// </summary>
        public InkQuestion(Guid questionGuid)
            : base(questionGuid)
        {
            Init();
        }

        private void Init()
        {
            this.BackgroundSource = Cybevex.Model.BackgroundSource.StaticImage;
            // The unchecked cast stores ARGB 0xFF000000 as a negative int, which is opaque black.
            this.InkColour = unchecked((int)0xFF000000);
        }

        public ImageSettings ImageSettings
        {
            get
            {
                // Created on first access, so the clone's ImageSettings always exists before its
                // fields are written.
                if (this.m_ImageSettings == null)
                {
                    this.m_ImageSettings = new ImageSettings();
                }
                return this.m_ImageSettings;
            }
        }

        public Cybevex.Model.BackgroundSource BackgroundSource { get; set; }
        public string BackgroundImage { get; set; }
        public bool IncludeBackground { get; set; }
        public bool AllowBackgroundUpload { get; set; }
        public bool ResizeBackgroundImage { get; set; }
        public bool AllowInkColourChoice { get; set; }
        public Int32 InkColour { get; set; }
        public Guid BackgroundQRQuestionGuid { get; set; }
        public Guid BackgroundQRAnswerGuid { get; set; }
        public bool AllowZoom { get; set; }

        /// <summary>
        /// These are never set here, so new questions start with both limits at 0.
        /// </summary>
        public int ThumbnailMaxWidth { get; set; }
        public int ThumbnailMaxHeight { get; set; }

        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get { return QuestionType.QuestionTypeEnum.Ink; }
        }

        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            // A new guid keeps the copy apart from its source. The ID is assigned later by the
            // base overload.
            InkQuestion question = new InkQuestion(System.Guid.NewGuid());
            question.BackgroundSource = this.BackgroundSource;
            question.BackgroundImage = this.BackgroundImage;
            question.IncludeBackground = this.IncludeBackground;
            question.AllowBackgroundUpload = this.AllowBackgroundUpload;
            question.ResizeBackgroundImage = this.ResizeBackgroundImage;
            question.InkColour = this.InkColour;
            question.AllowInkColourChoice = this.AllowInkColourChoice;
            question.BackgroundQRQuestionGuid = this.BackgroundQRQuestionGuid;
            question.BackgroundQRAnswerGuid = this.BackgroundQRAnswerGuid;
            question.AllowZoom = this.AllowZoom;
            question.ThumbnailMaxWidth = this.ThumbnailMaxWidth;
            question.ThumbnailMaxHeight = this.ThumbnailMaxHeight;
            // Each field is copied one by one onto the clone's own instance, so the two questions
            // never share one ImageSettings.
            question.ImageSettings.MaxHeight = this.ImageSettings.MaxHeight;
            question.ImageSettings.MaxWidth = this.ImageSettings.MaxWidth;
            question.ImageSettings.StretchToFit = this.ImageSettings.StretchToFit;
            question.ImageSettings.UnitOfMeasure = this.ImageSettings.UnitOfMeasure;
            question.ImageSettings.SizeScale = this.ImageSettings.SizeScale;
            question.ImageSettings.AlternativeText = this.ImageSettings.AlternativeText;
            // This copies the shared fields, clones the conditions and validations, and takes the
            // ID. For example, with nextQuestionId at 7 the clone gets ID 7 and the counter
            // becomes 8.
            CloneWithoutAnswers(ref nextQuestionId, question);
            return question;
        }
    }
}
