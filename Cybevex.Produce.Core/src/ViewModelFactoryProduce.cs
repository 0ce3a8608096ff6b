/*
 * Create<T> compares the requested view-model type with three question view-model types and, on a
 * match, builds a Produce-specific view model from the model cast to the matching QAWizard
 * question type. Any other requested type goes to the base factory.
 */
using Cybevex.Model;
using Cybevex.ViewModel.Core;
using Cybevex.ViewModel.Core.ServiceModule;
using System.Security.Cryptography;
using Cybevex.QAWizard;
using Cybevex.Common;
using Cybevex.ExtensionService;
using System.IO;
using System.Xml.XPath;
using Cybevex.QAWizard.Design;
using InkQuestion = Cybevex.QAWizard.InkQuestion;
using ContentLibraryQuestion = Cybevex.QAWizard.ContentLibraryQuestion;
using RichTextQuestion = Cybevex.QAWizard.RichTextQuestion;

namespace Cybevex.Produce
{
    /// <summary>
    /// Factory for creating specialised ViewModels for Produce.
    /// </summary>
    public class ViewModelFactoryProduce : ViewModelFactoryCore
    {
        /// <summary>
        /// Creates the specified view model.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="model">The model.</param>
        /// <returns></returns>
        public override T Create<T>(object model)
        {
            // Matching uses exact type equality, so a T that derives from one of these view-model
            // types does not match here and is handled by the base factory.
            if (typeof(T) == typeof(InkQuestionViewModel))
            {
                // Casting through object lets the concrete view model be returned as the generic
                // T. If model is not an InkQuestion, this throws an InvalidCastException.
                return (T)(object)new InkViewModel((InkQuestion)model);
            }
            else if (typeof(T) == typeof(ContentLibraryQuestionViewModel))
            {
                return (T)(object)new ContentLibraryViewModel((ContentLibraryQuestion)model);
            }
            else if (typeof(T) == typeof(RichTextQuestionViewModel))
            {
                return (T)(object)new RichTextViewModel((RichTextQuestion)model);
            }

            return base.Create<T>(model);
        }
    }
}
