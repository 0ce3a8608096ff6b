// Stand-in for MvvmCross's MvxCommand: an ICommand that runs an action, guarded by an optional
// can-execute function.
using System;
using System.Windows.Input;

namespace MvvmCross.Core.ViewModels
{
    public class MvxCommand : ICommand
    {
        private readonly Action m_Execute;
        private readonly Func<bool> m_CanExecute;

        public MvxCommand(Action execute) : this(execute, null) { }

        public MvxCommand(Action execute, Func<bool> canExecute)
        {
            m_Execute = execute ?? throw new ArgumentNullException(nameof(execute));
            m_CanExecute = canExecute;
        }

        /// <summary>
        /// Never raised here; MvvmCross raises it through RaiseCanExecuteChanged, which this stub
        /// lacks.
        /// </summary>
        public event EventHandler CanExecuteChanged;

        public bool CanExecute(object parameter)
        {
            return m_CanExecute == null || m_CanExecute();
        }

        public void Execute(object parameter)
        {
            if (CanExecute(parameter))
                m_Execute();
        }
    }
}
