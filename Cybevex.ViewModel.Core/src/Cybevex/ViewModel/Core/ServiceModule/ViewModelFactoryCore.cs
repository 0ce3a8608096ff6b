/*
 * Maps a requested viewmodel type to a constructor call, casting the untyped model to the type
 * that viewmodel needs. The ink question viewmodel takes an InkQuestion. The six data-driven
 * viewmodels (field, grid, list, search, popup and auto-complete) all take a DatasourceQuestion.
 */
using System;

using Talrarix.ViewModel;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Cybevex.ViewModel.Core.ServiceModule;
using DatasourceQuestion = Cybevex.QAWizard.DatasourceQuestion;
using InkQuestion = Cybevex.QAWizard.InkQuestion;

namespace Cybevex.ViewModel.Core.ServiceModule
{
    public class ViewModelFactoryCore : IViewModelFactory
    {
        /// <summary>
        /// Dispatch is by exact type equality, so a subclass of a listed viewmodel does not match
        /// and reaches the exception. The casts are direct rather than 'as', so a model of the
        /// wrong type throws InvalidCastException. Create is virtual, so a derived factory can
        /// override it.
        /// </summary>
        public virtual T Create<T>(object model) where T : ViewModelBase
        {
            if (typeof(T) == typeof(InkQuestionViewModel))
            {
                return new InkQuestionViewModel((InkQuestion)model) as T;
            }
            else if (typeof(T) == typeof(DataFieldQuestionViewModel))
            {
                return new DataFieldQuestionViewModel((DatasourceQuestion)model) as T;
            }
            else if (typeof(T) == typeof(DataGridQuestionViewModel))
            {
                return new DataGridQuestionViewModel((DatasourceQuestion)model) as T;
            }
            else if (typeof(T) == typeof(DataListQuestionViewModel))
            {
                return new DataListQuestionViewModel((DatasourceQuestion)model) as T;
            }
            else if (typeof(T) == typeof(DataSearchQuestionViewModel))
            {
                return new DataSearchQuestionViewModel((DatasourceQuestion)model) as T;
            }
            else if (typeof(T) == typeof(DataPopupQuestionViewModel))
            {
                return new DataPopupQuestionViewModel((DatasourceQuestion)model) as T;
            }
            else if (typeof(T) == typeof(DataAutoCompleteQuestionViewModel))
            {
                return new DataAutoCompleteQuestionViewModel((DatasourceQuestion)model) as T;
            }
            else
            {
                // Thrown for any T not matched above, including subclasses of the listed
                // viewmodels.
                throw new NotSupportedException();
            }
        }
    }
}
