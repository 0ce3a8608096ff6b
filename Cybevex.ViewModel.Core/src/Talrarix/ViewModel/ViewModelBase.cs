/*
 * Abstract base for MvvmCross view models that adds logging helpers and a cleanup hook. Each
 * logging helper forwards to an ILogging service and passes the runtime type, so entries name the
 * concrete subclass.
 */
using System;
using MvvmCross.Core.ViewModels;
using Microsoft.Practices.ServiceLocation;
using Cybevex.Model;
using System.ComponentModel;

namespace Talrarix.ViewModel
{
    public abstract class ViewModelBase : MvxViewModel
    {
        private ILogging m_Log;
        /// <summary>
        /// Resolved from the service locator on first use and then cached, so the locator must be
        /// configured before any log call is made.
        /// </summary>
        private ILogging Log
        {
            get
            {
                if (m_Log == null)
                    m_Log = ServiceLocator.Current.GetInstance<ILogging>();
                return m_Log;
            }
        }

        public void LogError(string message)
        {
            Log.Error(GetType(), message);
        }
        public void LogErrorException(string message, Exception ex)
        {
            Log.ErrorException(GetType(), message, ex);
        }
        public void LogFatalException(string message, Exception ex)
        {
            Log.FatalException(GetType(), message, ex);
        }
        public void LogInfo(string message)
        {
            Log.Info(GetType(), message);
        }

        public delegate void CleanUpEventHandler(object sender);

        /// <summary>
        /// Returns null by default; subclasses may override it.
        /// </summary>
        public virtual INotifyPropertyChanged VisibilityChangedSource()
        {
            return null;
        }

        public virtual void Cleanup()
        {
        }
    }
}
