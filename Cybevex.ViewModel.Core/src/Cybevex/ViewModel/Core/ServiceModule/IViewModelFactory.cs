using Talrarix.ViewModel;

namespace Cybevex.ViewModel.Core.ServiceModule
{
    /// <summary>
    /// View Model Factory
    /// </summary>
    public interface IViewModelFactory
    {
        /// <summary>
        /// Creates a new instance of the specified
        /// model type
        /// </summary>
        /// <typeparam name="T">Type to create</typeparam>
        /// <param name="model">Model to pass to the object</param>
        /// <returns></returns>
        T Create<T>(object model) where T : ViewModelBase;
    }
}
