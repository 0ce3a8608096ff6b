/*
 * Provides search for the content library question. GetSearchResults asks ContentItemController
 * for items in the session's business unit that match SearchTerm and the design question's content
 * type and folder restrictions, then maps each item to a ContentItemViewModel with id, name,
 * description and type.
 */
using System.Collections.Generic;
using System.Linq;
using Cybevex.Controller;
using Cybevex.QAWizard;
using Cybevex.ViewModel.Core;

namespace Cybevex.Produce
{

    public class ContentLibraryViewModel : ContentLibraryQuestionViewModel
    {
        #region Constructors

        public ContentLibraryViewModel(ContentLibraryQuestion questionModel)
            : base(questionModel)
        {
        }

        #endregion

        #region Methods
        protected override List<ContentItemViewModel> GetSearchResults()
        {
            // Both casts need Question.QuestionModel to be a
            // QAWizard.Design.ContentLibraryQuestion; any other type throws InvalidCastException
            // before the search runs.
            return ContentItemController.GetContentItemsSearch(Question.WizardFragment.WizardSession.BusinessUnitGuid, SearchTerm, 
                ((QAWizard.Design.ContentLibraryQuestion)Question.QuestionModel).ContentTypeRestriction, 
                ((QAWizard.Design.ContentLibraryQuestion)Question.QuestionModel).ContentFolderRestriction).
                Select(item => new ContentItemViewModel
                                   {
                                       Id = item.ContentItemGuid,
                                       Name = item.Name,
                                       Description = item.Description,
                                       TypeId = item.ContentTypeId
                                   }).ToList();
        }
        #endregion

        #region Properties
        public override string ImageDataUri
        {
            get
            {
                // Any read of ImageDataUri on this view model throws NotSupportedException.
                throw new System.NotSupportedException();
            }
        }

        #endregion
    }
}
