using System;
using System.ComponentModel;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Comment data for a A+ question
    /// </summary>
    [Serializable()]
    public class Comment : INotifyPropertyChanged
    {
        private DateTime m_TimeStamp;
        private string m_CommentText;
        private Guid m_UserId;
        private bool m_Deleted;
        private bool m_Keep;

        /// <summary>
        /// Unique id of the comment
        /// </summary>
        public Guid Id { get; set; }

        /// <summary>
        /// Friendly name of the commenter
        /// </summary>
        public string CommenterName { get; set; }
        /// <summary>
        /// Timestamp of the comment
        /// </summary>
        public DateTime TimeStamp
        {
            get { return m_TimeStamp; }
            // This setter notifies even when the value is unchanged, unlike CommentText.
            set { m_TimeStamp = value; NotifyPropertyChanged("TimeStamp"); }
        }

        /// <summary>
        /// The actual comment
        /// </summary>
        public string CommentText
        {
            get { return m_CommentText; }
            // Notifies only on an actual change. A null value compares normally.
            set { if (m_CommentText != value) { m_CommentText = value; NotifyPropertyChanged("CommentText"); } }
        }

        /// <summary>
        /// Whether this comment should be kept
        /// </summary>
        public bool Keep
        {
            get { return m_Keep; }
            // Setting Keep does not touch KeepFlagDate, which must be set separately.
            set { m_Keep = value; NotifyPropertyChanged("Keep"); }
        }

        /// <summary>
        /// Datestamp where the keep flag was enabled
        /// </summary>
        public DateTime KeepFlagDate { get; set; }

        /// <summary>
        /// Whether this comment has been deleted
        /// </summary>
        public bool Deleted
        {
            get { return m_Deleted; }
            // Deleting restamps TimeStamp with UTC now, so its notification fires before
            // Deleted's. Undeleting leaves TimeStamp as it was.
            set { if (value) TimeStamp = DateTime.UtcNow; m_Deleted = value; NotifyPropertyChanged("Deleted"); }
        }

        /// <summary>
        /// User/Id of the commenter
        /// </summary>
        public Guid UserId
        {
            get { return m_UserId; }
            set { m_UserId = value; NotifyPropertyChanged("UserId"); }
        }

        /// <summary>
        /// Event to allow consumers to know data has changed
        /// </summary>
        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        private void NotifyPropertyChanged(string p)
        {
            // With no subscribers this does nothing.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(p));
        }
    }
}
