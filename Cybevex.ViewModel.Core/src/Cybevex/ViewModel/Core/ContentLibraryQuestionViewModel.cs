/*
 * Drives what a content library question shows. Init reads the question's answer and its design
 * model, clears most display flags, then turns on the Show* flags for the right controls (upload,
 * take photo, audio, search, preview, download, library image) and fills ContentName. Each flag
 * setter raises PropertyChanged only on a real change, and also raises the computed flags that
 * read it (ShowWinAppOpen, ShowAppDownload, ShowSearchAndUpload). SelectContentItem writes a
 * chosen library item into the question and reruns Init, so Init has to rebuild the whole state
 * from the question each time. Subclasses supply the image data URI and the search results.
 */
using System;
using System.Collections.Generic;
using Talrarix.ViewModel;
using Cybevex.Model;
using Cybevex.ViewModel.Core.Resources;
using Cybevex.QAWizard;
using Microsoft.Practices.ServiceLocation;
using Cybevex.QAWizard.Design;
using ContentLibraryQuestion = Cybevex.QAWizard.ContentLibraryQuestion;
using Question = Cybevex.QAWizard.Question;

namespace Cybevex.ViewModel.Core
{
    public abstract class ContentLibraryQuestionViewModel : QuestionViewModel<ContentLibraryQuestion>
    {
        public bool AllowAddToContentLibrary { get; set; }
        public bool ShowImage { get; set; }
        public bool ShowContentText { get; set; }
        public bool IsAudio { get; set; }

        public List<ContentItemViewModel> SearchResults { get; set; }

        /// <summary>
        /// Casts the question's model to the design-time ContentLibraryQuestion to read its content
        /// type restriction, edit and add-to-library permissions and fixed item; the cast throws
        /// InvalidCastException if the model is of another type.
        /// </summary>
        private Cybevex.QAWizard.Design.ContentLibraryQuestion ContentLibraryQuestionModel
        {
            get { return (Cybevex.QAWizard.Design.ContentLibraryQuestion)Question.QuestionModel; }
        }

        #region UI Display Properties
        /// <summary>
        /// Backing fields for the bindable display state; Init resets them through the setters so
        /// that bound views are notified.
        /// </summary>
        private bool m_HasSearchResults;
        private bool m_ShowAddToContentLibrary;
        private bool m_ShowContentName;
        private bool m_ShowResults;
        private bool m_ShowClear;
        private bool m_ShowPreview;
        private bool m_ShowLibraryImage;
        private bool m_ShowAttachment;
        private bool m_ShowUpload;
        private bool m_ShowTakePhoto;
        private bool m_ShowSearch;
        private bool m_ShowDownload;
        private bool m_ShowTakenPicture;
        private bool m_ShowAudioRecord;
        private bool m_ShowAudioPlay;
        private bool m_ShowAudioStop;
        private string m_ContentName;
        private string m_ContentText;
        private string m_SearchTerm;
        private double m_ImageWidth;
        private double m_ImageHeight;

        public abstract string ImageDataUri { get; }
        /// <summary>
        /// Init compares this against a per-question search key; only on a match are search results
        /// fetched and shown.
        /// </summary>
        public string CustAction { get; set; }

        public bool UseImageDataUri { get; set; }

        /// <summary>
        /// Stored on the question rather than in a field, so the choice survives Init; changing it
        /// also shows or hides the content name input to match.
        /// </summary>
        public bool AddToContentLibrary
        {
            get { return Question.AddToContentLibrary; }
            set
            {
                if (Question.AddToContentLibrary != value)
                {
                    Question.AddToContentLibrary = value;
                    RaisePropertyChanged("AddToContentLibrary");
                    ShowContentName = Question.AddToContentLibrary;
                }
            }
        }

        public bool HasSearchResults
        {
            get { return m_HasSearchResults; }
            set
            {
                if (m_HasSearchResults != value)
                {
                    m_HasSearchResults = value;
                    RaisePropertyChanged("HasSearchResults");
                }
            }
        }

        /// <summary>
        /// True only when no library item is chosen (ContentItemGuid is Guid.Empty) and an upload
        /// file name exists, so a chosen library item takes precedence over an upload.
        /// </summary>
        public bool HasUploadedFile()
        {
            return Question.ContentItemGuid == new Guid() && !string.IsNullOrEmpty(this.Question.UploadedFileName);
        }

        public string SearchTerm
        {
            get { return m_SearchTerm; }
            set
            {
                if (m_SearchTerm != value)
                {
                    m_SearchTerm = value;
                    this.RaisePropertyChanged("SearchTerm");
                }
            }
        }

        public bool ShowAddToContentLibrary
        {
            get { return m_ShowAddToContentLibrary; }
            set
            {
                if (m_ShowAddToContentLibrary != value)
                {
                    m_ShowAddToContentLibrary = value;
                    RaisePropertyChanged("ShowAddToContentLibrary");
                }
            }
        }

        public bool ShowContentName
        {
            get { return m_ShowContentName; }
            set
            {
                if (m_ShowContentName != value)
                {
                    m_ShowContentName = value;
                    RaisePropertyChanged("ShowContentName");
                }
            }
        }

        public bool ShowResults
        {
            get { return m_ShowResults; }
            set
            {
                if (m_ShowResults != value)
                {
                    m_ShowResults = value;
                    RaisePropertyChanged("ShowResults");
                }
            }
        }

        public bool ShowClear
        {
            get { return m_ShowClear; }
            set
            {
                if (m_ShowClear != value)
                {
                    m_ShowClear = value;
                    RaisePropertyChanged("ShowClear");
                }
            }
        }

        public bool ShowPreview
        {
            get { return m_ShowPreview; }
            set
            {
                if (m_ShowPreview != value)
                {
                    m_ShowPreview = value;
                    RaisePropertyChanged("ShowPreview");
                }
            }
        }

        public bool ShowLibraryImage
        {
            get { return m_ShowLibraryImage; }
            set
            {
                if (m_ShowLibraryImage != value)
                {
                    m_ShowLibraryImage = value;
                    RaisePropertyChanged("ShowLibraryImage");
                    // ShowWinAppOpen is computed from this flag, so its change is raised too.
                    RaisePropertyChanged("ShowWinAppOpen");
                }
            }
        }

        /// <summary>
        /// Has no setter; bound views learn of changes only through the notifications raised by the
        /// ShowTakenPicture, ShowLibraryImage and ShowDownload setters.
        /// </summary>
        public bool ShowWinAppOpen
        {
            get { return ShowTakenPicture || ShowLibraryImage; }
        }

        public bool ShowAppDownload
        {
            // && binds tighter than ||, so this reads (ShowDownload && !ShowTakenPicture) ||
            // ShowAttachment: download on with a taken picture gives false, while ShowAttachment
            // on gives true whatever the other two are.
            get { return ShowDownload && !ShowTakenPicture || ShowAttachment; }
        }

        public bool ShowAttachment
        {
            get { return m_ShowAttachment; }
            set
            {
                if (m_ShowAttachment != value)
                {
                    m_ShowAttachment = value;
                    RaisePropertyChanged("ShowAttachment");
                    RaisePropertyChanged("ShowAppDownload");
                }
            }
        }

        public bool ShowUpload
        {
            get { return m_ShowUpload; }
            set
            {
                if (m_ShowUpload != value)
                {
                    m_ShowUpload = value;
                    RaisePropertyChanged("ShowUpload");
                    RaisePropertyChanged("ShowSearchAndUpload");
                    RaisePropertyChanged("SupportsUpload");
                }
            }
        }

        public bool ShowTakePhoto
        {
            get { return m_ShowTakePhoto; }
            set
            {
                if (m_ShowTakePhoto != value)
                {
                    m_ShowTakePhoto = value;
                    RaisePropertyChanged("ShowTakePhoto");
                }
            }
        }

        public bool ShowSearch
        {
            get { return m_ShowSearch; }
            set
            {
                if (m_ShowSearch != value)
                {
                    m_ShowSearch = value;
                    RaisePropertyChanged("ShowSearch");
                    RaisePropertyChanged("ShowSearchAndUpload");
                }
            }
        }

        public bool ShowDownload
        {
            get { return m_ShowDownload; }
            set
            {
                if (m_ShowDownload != value)
                {
                    m_ShowDownload = value;
                    RaisePropertyChanged("ShowDownload");
                    RaisePropertyChanged("ShowAppDownload");
                    RaisePropertyChanged("ShowWinAppOpen");
                }
            }
        }

        public bool ShowTakenPicture
        {
            get { return m_ShowTakenPicture; }
            set
            {
                if (m_ShowTakenPicture != value)
                {
                    m_ShowTakenPicture = value;
                    RaisePropertyChanged("ShowTakenPicture");
                    RaisePropertyChanged("ShowAppDownload");
                    RaisePropertyChanged("ShowWinAppOpen");
                }
            }
        }

        public bool ShowAudioRecord
        {
            get { return m_ShowAudioRecord; }
            set
            {
                if (m_ShowAudioRecord != value)
                {
                    m_ShowAudioRecord = value;
                    RaisePropertyChanged("ShowAudioRecord");
                }
            }
        }

        public bool ShowAudioPlay
        {
            get { return m_ShowAudioPlay; }
            set
            {
                if (m_ShowAudioPlay != value)
                {
                    m_ShowAudioPlay = value;
                    RaisePropertyChanged("ShowAudioPlay");
                }
            }
        }

        public bool ShowAudioStop
        {
            get { return m_ShowAudioStop; }
            set
            {
                if (m_ShowAudioStop != value)
                {
                    m_ShowAudioStop = value;
                    RaisePropertyChanged("ShowAudioStop");
                }
            }
        }

        public bool ShowSearchAndUpload
        {
            // True only when both controls are on, which Init produces for the UploadOrSearch
            // display type when nothing is selected yet.
            get { return ShowSearch && ShowUpload; }
        }

        public string ContentName
        {
            get { return m_ContentName; }
            set
            {
                if (m_ContentName != value)
                {
                    m_ContentName = value;
                    RaisePropertyChanged("ContentName");
                }
            }
        }

        public string ContentText
        {
            get
            {
                // The question's value wins over the cached text: any non-null value other than an
                // empty string refreshes the cache, otherwise the last cached text is returned.
                var val = Question.Value;

                if (val != null && (val as string) != "")
                {
                    m_ContentText = val.ToString();
                }

                return m_ContentText;
            }
            set
            {
                if (m_ContentText != value)
                {
                    m_ContentText = value;
                    // Entering exactly the default text stores null as the answer, so an untouched
                    // default does not count as a selection in IsSelectionMade.
                    Question.Value = (value == Question.DefaultContentText ? null : m_ContentText);
                    RaisePropertyChanged("ContentText");
                }
            }
        }

        /// <summary>
        /// Writes through to the question and mirrors the name into ContentName for display.
        /// </summary>
        public string NewContentName
        {
            get { return Question.NewContentName; }
            set
            {
                if (Question.NewContentName != value)
                {
                    Question.NewContentName = value;
                    RaisePropertyChanged("NewContentName");
                    ContentName = value;
                }
            }
        }

        /// <summary>
        /// Unlike the flags, the size setters raise PropertyChanged on every assignment, even when
        /// the value is unchanged.
        /// </summary>
        public double ImageWidth
        {
            get { return m_ImageWidth; }
            set
            {
                m_ImageWidth = value;
                RaisePropertyChanged("ImageWidth");
            }
        }

        public double ImageHeight
        {
            get { return m_ImageHeight; }
            set
            {
                m_ImageHeight = value;
                RaisePropertyChanged("ImageHeight");
            }
        }

        #endregion

        public ContentLibraryQuestionViewModel(ContentLibraryQuestion model) : base(model)
        { }

        /// <summary>
        /// Rebuilds the display state from scratch: clear the flags, read the design settings, take
        /// the selected or not-selected branch from IsSelectionMade, then reload search results if
        /// CustAction names this question.
        /// </summary>
        public virtual void Init()
        {
            var q = this.Question;

            HasSearchResults = false;
            ShowAddToContentLibrary = false;
            ShowContentName = false;
            ShowResults = false;
            ShowClear = false;
            ShowPreview = false;
            ShowLibraryImage = false;
            ShowAttachment = false;
            ShowUpload = false;
            ShowTakePhoto = false;
            ShowSearch = false;
            ShowDownload = false;
            ShowTakenPicture = false;
            ShowAudioRecord = false;
            ShowAudioPlay = false;
            ContentName = null;
            // Assigned to the field directly because the ContentText setter would also write
            // Question.Value and erase the answer.
            m_ContentText = null;
            AllowAddToContentLibrary = ContentLibraryQuestionModel.AllowAddToContentLibrary;
            ShowImage = false;
            ShowContentText = false;
            IsAudio = ContentLibraryQuestionModel.ContentTypeRestriction == ContentType.Audio;
            SearchResults = new List<ContentItemViewModel>();

            if (IsSelectionMade(q))
            {
                // A selection the user made (anything but a fixed existing item) can be cleared;
                // audio gets a play control only when data is present and the file name ends in
                // .wav, compared ignoring case.
                if (q.QuestionModel.DisplayType != QuestionDisplayType.ExistingContentItem)
                {
                    ShowClear = true;

                    if (ContentLibraryQuestionModel.ContentTypeRestriction == ContentType.Audio && q.ContentData != null && q.UploadedFileName != null
                        && q.UploadedFileName.EndsWith(".wav", StringComparison.OrdinalIgnoreCase))
                    {
                        ShowAudioPlay = true;
                    }
                }
                else
                {
                    // A fixed existing item is previewed; for unformatted text the question is
                    // asked for its content text when no default is known yet, and the default is
                    // shown when nothing has been entered.
                    ShowPreview = true;
                    if (ContentLibraryQuestionModel.ContentTypeRestriction == ContentType.UnformattedText)
                    {
                        if (Question.DefaultContentText == null)
                        {
                            q.GetContentText();
                        }
                        if (ContentText == null)
                        {
                            ContentText = Question.DefaultContentText;
                        }
                    }
                }

                // Every exception in this block is swallowed, so Init still reaches the
                // add-to-library and search steps, keeping whatever flags were set before the
                // failure.
                try
                {
                    if (HasUploadedFile())
                    {
                        // The name is shown in parentheses after a leading space, e.g. a file
                        // named photo.jpg gives " (photo.jpg)".
                        ContentName = " (" + q.UploadedFileName + ")";
                        ShowDownload = true;
                        if (ContentLibraryQuestionModel.ContentTypeRestriction == ContentType.Image)
                        {
                            // For images, the taken picture is shown when the stored asset is
                            // reachable through the data service or when raw content data is held
                            // on the question.
                            var dataService = ServiceLocator.Current.GetInstance<IDataService>();
                            if (Question.ContentAssetId != null && dataService.IsAssetAccessible(Question.ContentAssetId))
                            {
                                ShowTakenPicture = true;
                            }

                            if (Question.ContentData != null)
                            {
                                ShowTakenPicture = true;
                            }
                        }
                    }
                    else if (q.ContentItemGuid != new Guid())
                    {
                        // A fixed existing item shows no name; otherwise the chosen item is looked
                        // up, and its type decides between the library image and the attachment
                        // controls.
                        if (((Question)q).QuestionModel.DisplayType == QuestionDisplayType.ExistingContentItem)
                        {
                            ContentName = "";
                        }
                        else
                        {
                            var contentItem = ServiceLocator.Current.GetInstance<IDataService>().GetContentItem(q.ContentItemGuid);
                            if (contentItem == null)
                            {
                                ContentName = " (" + Strings.ContentItemNotFound + ")";
                            }
                            else
                            {
                                ContentName = " (" + contentItem.Name + ")";
                                if (contentItem.ContentTypeId == ContentType.Image)
                                {
                                    ShowLibraryImage = true;
                                }
                                if (contentItem.ContentTypeId == ContentType.Attachment)
                                {
                                    ShowAttachment = true;
                                }
                            }
                        }
                    }

                    // Editable unformatted text always shows the text box and preview, loaded from
                    // the current answer.
                    if (ContentLibraryQuestionModel.ContentTypeRestriction == ContentType.UnformattedText && ContentLibraryQuestionModel.AllowEdit)
                    {
                        ShowPreview = true;
                        ShowContentText = true;
                        ContentText = ((Question)q).Value as string;
                    }
                }
                catch
                { }

                // Offered only when the design allows it and an upload exists. If the user already
                // opted in, the saved new name is shown; otherwise the new name is seeded from the
                // display name worked out above, which may still carry the surrounding
                // parentheses.
                if (ContentLibraryQuestionModel.AllowAddToContentLibrary && q.UploadedFileName != null)
                {
                    ShowAddToContentLibrary = true;
                    if (q.AddToContentLibrary)
                    {
                        ShowContentName = true;
                        ContentName = q.NewContentName;
                    }
                    else
                    {
                        NewContentName = ContentName;
                    }
                }
            }
            else
            {
                // UploadOrSearch falls into both this branch and the search branch below,
                // turning on both sets of controls.
                if (q.QuestionModel.DisplayType == QuestionDisplayType.Upload ||
                    q.QuestionModel.DisplayType == QuestionDisplayType.UploadOrSearch)
                {
                    // Upload and UploadOrSearch both show upload; attachments and images also
                    // offer taking a photo, audio offers recording.
                    ShowUpload = true;
                    if (ContentLibraryQuestionModel.ContentTypeRestriction == ContentType.Attachment || ContentLibraryQuestionModel.ContentTypeRestriction == ContentType.Image)
                    {
                        ShowTakePhoto = true;
                    }
                    if (ContentLibraryQuestionModel.ContentTypeRestriction == ContentType.Audio)
                    {
                        ShowAudioRecord = true;
                    }
                }

                if (q.QuestionModel.DisplayType == QuestionDisplayType.Search ||
                     q.QuestionModel.DisplayType == QuestionDisplayType.UploadOrSearch)
                {
                    ShowSearch = true;
                }

                if (q.QuestionModel.DisplayType == QuestionDisplayType.ExistingContentItem)
                {
                    // A fixed existing item is copied into ContentItemGuid from the design model
                    // so later steps treat it as selected.
                    ShowPreview = true;

                    if (ContentLibraryQuestionModel.ContentTypeRestriction == ContentType.Image)
                    {
                        Question.ContentItemGuid = ContentLibraryQuestionModel.ExistingContentItemGuid;

                        ShowImage = true;
                    }
                    else if (ContentLibraryQuestionModel.ContentTypeRestriction == ContentType.Attachment)
                    {
                        Question.ContentItemGuid = ContentLibraryQuestionModel.ExistingContentItemGuid;
                        ShowAttachment = true;
                        // An attachment that can't be found turns the preview and attachment
                        // controls back off and shows the not-found text instead of a name.
                        var contentItem = ServiceLocator.Current.GetInstance<IDataService>().GetContentItem(Question.ContentItemGuid);

                        if (contentItem == null)
                        {
                            ShowPreview = false;
                            ShowAttachment = false;
                            ContentName = Strings.ContentItemNotFound;
                        }
                        else
                        {
                            ContentName = contentItem.Name;
                        }
                    }
                }
            }

            // List of search results should have been fetched previously, but the search context may
            // have been lost.
            if (CustAction == "search" + Question.WizardFragment.InstanceId.ToString()
                + Question.QuestionGuid.ToString() + RepeatPath)
            {
                // The key is "search" followed by the fragment instance id, the question guid and
                // RepeatPath joined with no separator; on a match the list is refetched and
                // HasSearchResults follows its count, e.g. three results give true.
                ShowResults = true;
                SearchResults = GetSearchResults();
                HasSearchResults = SearchResults.Count > 0;
            }
        }

        /// <summary>
        /// Replaces any held content data with the chosen library item and clears the search term
        /// before rebuilding; with a non-empty guid HasUploadedFile is false, so Init takes the
        /// library-item path.
        /// </summary>
        public void SelectContentItem(Guid contentItemGuid)
        {
            Question.ContentItemGuid = contentItemGuid;
            Question.ContentData = null;
            SearchTerm = null;
            Init();
        }

        /// <summary>
        /// Decides per display type whether an answer exists: ExistingContentItem checks the value
        /// (any non-null value for editable text, else a non-empty string), Search a chosen item,
        /// Upload a file name, UploadOrSearch a chosen item or content data; every other type
        /// counts as no selection.
        /// </summary>
        private bool IsSelectionMade(ContentLibraryQuestion q)
        {
            switch (q.QuestionModel.DisplayType)
            {
                case QuestionDisplayType.ExistingContentItem:
                    if (ContentLibraryQuestionModel.ContentTypeRestriction == ContentType.UnformattedText && ContentLibraryQuestionModel.AllowEdit)
                    {
                        return q.Value != null;
                    }
                    return !string.IsNullOrEmpty((q as Question).Value as string);
                case QuestionDisplayType.Search:
                    return q.ContentItemGuid != new Guid();
                case QuestionDisplayType.Upload:
                    return !string.IsNullOrEmpty(q.UploadedFileName);
                case QuestionDisplayType.UploadOrSearch:
                    return q.ContentItemGuid != new Guid() || q.HasContentData();
            }

            return false;
        }

        /// <summary>
        /// Init reads Count on the returned list, so the list is required to be non-null.
        /// </summary>
        protected abstract List<ContentItemViewModel> GetSearchResults();
    }
}
