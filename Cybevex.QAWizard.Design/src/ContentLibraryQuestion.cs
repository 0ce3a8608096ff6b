/*
 * Describes a question that uploads into a content library. It carries folder, content-type and
 * file restrictions, and starts hidden with the Upload display type. It counts as a display
 * question only while Visibility is true. Cloning creates a new Guid, lets the base helper copy
 * the shared data, and then copies each of its own settings. Only a fixed set of prompt-like
 * parent types may hold it.
 */
using System;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Allows upload to a content library
    /// </summary>
    [Serializable]
    public sealed class ContentLibraryQuestion : Question
    {
        public bool AllowAddToContentLibrary { get; set; }

        public Guid ContentFolder { get; set; }

        public string ContentFolderName { get; set; }

        public ContentType ContentTypeRestriction { get; set; }

        public bool AllowEdit { get; set; }

        public Guid ExistingContentItemGuid { get; set; }

        public Guid ContentFolderRestriction { get; set; }

        public string ContentFolderRestrictionName { get; set; }

        public Guid RepeatParentAnswer { get; set; }

        public string RepeatParentField { get; set; }

        public string AttachmentFileName { get; set; }

        public string ValidExtensions { get; set; }

        public bool KeepSourceFormatting { get; set; }

        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get
            {
                return QuestionType.QuestionTypeEnum.ContentLibrary;
            }
        }

        public ContentLibraryQuestion(Guid questionGuid)
            : base(questionGuid)
        {
            Init();
        }

        private void Init()
        {
            // Because it starts hidden, IsDisplayQuestionType is false for a new instance until
            // Visibility is set to true.
            Visibility = false;
            DisplayType = Model.QuestionDisplayType.Upload;
        }

        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            ContentLibraryQuestion result = new ContentLibraryQuestion(Guid.NewGuid());
            CloneWithoutAnswers(ref nextQuestionId, result);
            // All thirteen settings declared by this class are copied after the base helper runs,
            // so a new setting must also be added here or clones will lose it.
            result.ContentTypeRestriction = ContentTypeRestriction;
            result.AllowAddToContentLibrary = AllowAddToContentLibrary;
            result.ContentFolder = ContentFolder;
            result.AllowEdit = AllowEdit;
            result.ExistingContentItemGuid = ExistingContentItemGuid;
            result.ContentFolderRestriction = ContentFolderRestriction;
            result.RepeatParentAnswer = RepeatParentAnswer;
            result.RepeatParentField = RepeatParentField;
            result.AttachmentFileName = AttachmentFileName;
            result.ValidExtensions = ValidExtensions;
            result.ContentFolderName = ContentFolderName;
            result.ContentFolderRestrictionName = ContentFolderRestrictionName;
            result.KeepSourceFormatting = KeepSourceFormatting;

            return result;
        }

        public override bool IsValidParent(Question parent)
        {
            // UserPrompt, Variable, Datasource, Label and Numeric parents are allowed; any other
            // type, including another content library question, returns false.
            switch (parent.QuestionTypeID)
            {
                case QuestionType.QuestionTypeEnum.UserPrompt:
                case QuestionType.QuestionTypeEnum.Variable:
                case QuestionType.QuestionTypeEnum.Datasource:
                case QuestionType.QuestionTypeEnum.Label:
                case QuestionType.QuestionTypeEnum.Numeric:
                    return true;
            }

            return false;
        }

        public override bool IsDisplayQuestionType
        {
            get
            {
                // Tied directly to Visibility, so hiding the question turns this to false.
                return Visibility;
            }
        }
    }
}
