/*
 * Gives MvxCommand a local name, passing the action and optional can-execute check straight
 * through.
 */
using MvvmCross.Core.ViewModels;
using System;

namespace Cybevex.ViewModel.Core
{
    public class RelayCommand : MvxCommand
    {
        public RelayCommand(Action execute) : base(execute) { }

        public RelayCommand(Action execute, Func<bool> canExecute) :base (execute, canExecute) { }
    }
}
