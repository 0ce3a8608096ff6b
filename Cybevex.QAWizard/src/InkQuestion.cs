using System;
using System.Collections.Generic;
using System.Xml.Linq;
using Microsoft.Practices.ServiceLocation;
using Cybevex.Common.Extensions;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using Cybevex.QAWizard.Resources;
using Question = Cybevex.QAWizard.Design.Question;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Sketch question; the background comes either from another question's answer or from a user
    /// or admin image, held inline or as a stored asset.
    /// </summary>
    [Serializable]
    public sealed class InkQuestion : Question
    {

        #region Private Variables

        private string m_Background;

        #endregion
        #region Constructor

        public InkQuestion() { }

        public InkQuestion(Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
            : base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        {
        }

        #endregion

        #region Public Properties

        public double ScaledWidth { get; set; }
        public double ScaledHeight { get; set; }

        public Design.InkQuestion InkQuestionModel
        {
            get { return (Design.InkQuestion)QuestionModel; }
        }

        /// <summary>
        /// Id of the asset on the wizard, which is used only when the admin has decided not to store the sketch background against
        /// the admin provided asset.
        /// </summary>
        public string BackgroundAssetId { get; set; }

        public bool HasBackground()
        {
            // Either an asset id or an in-memory background counts, so an id whose asset is gone
            // still reports a background.
            return !string.IsNullOrEmpty(BackgroundAssetId) || m_Background != null;
        }

        /// <summary>
        /// Gets/sets background configured by the wizard user
        /// </summary>
        public string Background
        {
            get
            {
                // An in-memory background takes priority over the stored asset.
                if (m_Background != null)
                    return m_Background;

                if (BackgroundAssetId == null)
                {
                    return null;
                }

                int assetSize;
                // A missing asset throws rather than returning null, so callers of Background must
                // expect AssetNotFoundException when an id is set.
                using (System.IO.Stream file = ServiceLocator.Current.GetInstance<IDataService>().GetAsset(BackgroundAssetId, out assetSize))
                {
                    if (file == null)
                    {
                        throw new Common.Extensions.AssetNotFoundException();
                    }

                    byte[] buffer = new byte[assetSize];
                    // Read is repeated until the buffer is full or the stream ends.
                    int offset = 0, read;
                    while (offset < assetSize && (read = file.Read(buffer, offset, assetSize - offset)) > 0)
                        offset += read;

                    return Convert.ToBase64String(buffer);
                }
            }
            set
            {
                // Every set, including null, deletes the previous local asset for this run before
                // storing the new one.
                var dataService = ServiceLocator.Current.GetInstance<IDataService>();
                //Only store against local assets. Any admin inputted assets must remain static else we will be
                //disabling the ink question every run and deleting the admin provided asset.
                if (!string.IsNullOrEmpty(BackgroundAssetId))
                {
                    //get rid of any older background assets stored against this session if previously set
                    dataService.DeleteLocalAsset(new System.Guid(BackgroundAssetId), WizardFragment.WizardSession.Variables.RunId);
                }

                // Null or empty clears both sources; otherwise the base64 value is decoded and
                // stored as a new asset, so a non-base64 string throws FormatException.
                if (string.IsNullOrEmpty(value))
                {
                    BackgroundAssetId = null;
                    m_Background = null;
                }
                else
                {
                    BackgroundAssetId = dataService.StoreAsset(WizardFragment.WizardSession.BusinessUnitGuid, Convert.FromBase64String(value), WizardFragment.WizardSession.Variables.RunId);
                    // The inline copy is dropped once stored, so later reads always go through the
                    // asset.
                    m_Background = null;
                }

            }
        }

        /// <summary>
        /// Gets background image from all valid sources
        /// </summary>
        public string BackgroundImage
        {
            get
            {
                //Gets blank background in base64 format from the source specified
                if (InkQuestionModel.BackgroundSource == BackgroundSource.QuestionReference)
                {
                    //get control providing the answer
                    Question question = WizardFragment.FindQuestion(InkQuestionModel.BackgroundQRQuestionGuid, LayoutRepeatParent);
                    if (question != null)
                    {
                        byte[] rawBackground = null;
                        // Only content library and QR interface sources produce a background; any
                        // other question type falls through to an empty string.
                        switch ((QuestionType.QuestionTypeEnum)question.QuestionModel.QuestionTypeID)
                        {
                            case QuestionType.QuestionTypeEnum.ContentLibrary:
                                ContentLibraryQuestion clQuestion = (ContentLibraryQuestion)question;
                                // A linked library item is preferred over an uploaded file on the
                                // same question.
                                if (clQuestion.ContentItemGuid != Guid.Empty)
                                {
                                    // refer to the id of the underlying content library item
                                    rawBackground = ServiceLocator.Current.GetInstance<IDataService>().GetContentItemBinary(
                                        clQuestion.ContentItemGuid,
                                        WizardFragment.WizardSession.WizardModel.BusinessUnitGuid,
                                        WizardFragment.WizardSession.WizardModel.PublishedBy);
                                }
                                else if (!string.IsNullOrEmpty(clQuestion.UploadedFileName) && clQuestion.HasContentData())
                                {
                                    //Get in-memory upload file
                                    rawBackground = (byte[])clQuestion.ContentData;
                                }
                                break;
                            case QuestionType.QuestionTypeEnum.Barcode:
                                object imageData = null;

                                // Clears a previous bad-image message so a corrected answer is
                                // re-checked instead of keeping the stale error.
                                if (LastValidationMessage == Strings.InvalidBackgroundImage)
                                {
                                    //clear the last invalid background from the display and re-check
                                    LastValidationMessage = "";
                                }

                                //get answer for QR
                                Answer answer = question.FindAnswer(InkQuestionModel.BackgroundQRAnswerGuid);
                                if (answer != null)
                                {
                                    imageData = answer.OutputValue(true);

                                    //check image validity
                                    if (imageData != null)
                                    {
                                        //Ensure image is in correct format 
                                        try
                                        {
                                            // Byte arrays are used directly and strings are
                                            // decoded as base64; a bad string sets the invalid
                                            // image message instead of throwing.
                                            if (imageData is byte[])
                                            {
                                                rawBackground = (byte[])imageData;
                                            }
                                            else if (imageData is string)
                                            {
                                                rawBackground = Convert.FromBase64String(imageData.ToString());
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            //Show error message
                                            LastValidationMessage = Strings.InvalidBackgroundImage;
                                        }
                                    }
                                }
                                break;
                        }
                        //return converted format from the above sources
                        if (rawBackground != null)
                            return Convert.ToBase64String(rawBackground);
                    }
                }//Using WizardUser/AdminProvided specified format
                else
                {
                    // Without an answer source, the user's background wins over the admin image
                    // from the model.
                    if (Background != null)
                        return Background;

                    return InkQuestionModel.BackgroundImage;
                }
                return string.Empty;
            }
        }

        #endregion

        #region Overrides

        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            InkQuestion newQuestion = new InkQuestion();
            Clone(newQuestion, wizardFragment, layoutParent, layoutRepeatParent, addFunction);
            // Setting Background on the copy stores a fresh asset for it, so the copy never shares
            // the original's asset id.
            newQuestion.Background = Background;

            return newQuestion;
        }

        internal override bool CheckValidityQuestion()
        {
            var retValue = true;

            if (IsMandatory)
            {
                if (Value == null || (Value is string && string.IsNullOrEmpty((string)Value)))
                {
                    LastValidationMessage = Strings.RequiredField;
                    retValue = false;
                }
            }

            return retValue;
        }

        protected override void SerializeDataInternal(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode, Dictionary<Guid, string> providedData, XElement questionNode, ref bool forceQuestion)
        {
            base.SerializeDataInternal(format, inProgress, includeDefaults, xmlDom, labelsNode, providedData, questionNode, ref forceQuestion);

            //Store asset reference if answers are stored either in local assets for reuse between sessions or Centralisation Server use
            if (!string.IsNullOrEmpty(BackgroundAssetId) && (format & AnswerFileFormat.Export) != AnswerFileFormat.Export)
            {
                questionNode.Add(new XAttribute("BackgroundAssetId", BackgroundAssetId));
            }
            else
            {
                var customBackground = Background;
                if (!string.IsNullOrEmpty(customBackground))
                {
                    questionNode.Add(new XAttribute("CustomBackground", customBackground));
                }
            }
        }

        protected override void DeserializeDataInternal(XElement questionNode, DefaultInfo defaultInfo)
        {
            //see if background data saved against asset or on the node
            if (questionNode != null)
            {
                for (XAttribute attribute = questionNode.FirstAttribute; attribute != null; attribute = attribute.NextAttribute)
                {
                    // If both attributes are present, whichever comes last wins; CustomBackground
                    // goes through the setter and is stored as an asset.
                    switch (attribute.Name.LocalName)
                    {
                        case "CustomBackground":
                            Background = attribute.Value;
                            break;
                        case "BackgroundAssetId":
                            BackgroundAssetId = attribute.Value;
                            break;
                    }
                }
            }
        }

        public override void SetDefaults(Page currentPage, DefaultInfo defaultInfo)
        {
            // The background link is wired before the base defaults so value changes raised by
            // them are already observed.
            WireBackgroundReference(currentPage);
            base.SetDefaults(currentPage, defaultInfo);
        }

        /// <summary>
        /// Gets the sketch, its background and whether the background is included
        /// </summary>
        public string[] ImageList
        {
            get
            {
                // The third entry is the include-background flag as text, "True" or "False".
                return new string[] { Value as string, Background, InkQuestionModel.IncludeBackground.ToString() };
            }
        }

        /// <summary>
        /// Gets flattened image that is a combination of the vector sketch and a background image (if specified)
        /// </summary>
        public byte[] FlattenedImage
        {
            get
            {
                if (InkQuestionModel.IncludeBackground)
                {
                    return ServiceLocator.Current.GetInstance<IDataService>().CombineImages(Value as string, Background);
                }

                // Without a background the sketch value is decoded from base64 directly, so a null
                // or empty value gives null or an empty array; a malformed value throws.
                return (Value as string) == null ? null : Convert.FromBase64String(Value as string);
            }
        }

        #endregion

        #region Private Functions


        /// <summary>
        /// Wires up events (realtime) to the parent control providing the answer to the ink questions background
        /// </summary>
        /// <param name="currentPage"></param>
        private void WireBackgroundReference(Page currentPage)
        {
            // Live updates are wired only when the source question is on the same page; on other
            // pages the background is read when the property is next asked for.
            if (InkQuestionModel.BackgroundQRQuestionGuid != Guid.Empty)
            {
                Question backgroundQuestion = WizardFragment.FindQuestion(InkQuestionModel.BackgroundQRQuestionGuid, LayoutRepeatParent);
                if (backgroundQuestion != null)
                {
                    Page questionPage = backgroundQuestion.FindPage();
                    if (currentPage == questionPage)
                    {
                        backgroundQuestion.IsRealtimeParentQuestion = true;
                        backgroundQuestion.ValueChanged += new ValueChangedEventHandler(ParentQuestion_ValueChanged);
                    }
                }
            }
        }

        /// <summary>
        /// Clearing Background deletes this run's stored copy so the next read of BackgroundImage
        /// uses the new source answer.
        /// </summary>
        private void ParentQuestion_ValueChanged(object sender, ValueChangedEventArgs e)
        {
            //Clear cached background data if the QR control used to provide it is changed
            Background = null;
            OnPropertyChanged("BackgroundImage");
        }

        #endregion

    }

}
