/*
 * Wraps a comment for display. It holds edit text and context such as the fragment, question Guid
 * and query string, and formats the comment's age as a short localized label.
 */
using System;
using Talrarix.ViewModel;
using Cybevex.QAWizard;

namespace Cybevex.ViewModel.Core
{
    public class CommentViewModel : ViewModelBase
    {
        public Comment Model { get; set; }
        public string NewText { get; set; }

        public bool UseArchive { get; set; }
        public bool ShowEdit { get; set; }

        public WizardFragment Wizard { get; set; }
        public Guid QuestionGuid { get; set; }
        public string QueryString { get; set; }

        public string GenerateTimeSince(bool truncate = false)
        {
            // nowMS holds the seconds since Model.TimeStamp, which is subtracted from UtcNow and
            // so must be in UTC. Under 60 seconds, including a future stamp, gives the just-now
            // label. After that come minutes, hours up to a full day, and days up to a week, each
            // rounded half-to-even by Math.Round. For example, 150 s gives 2.5, which rounds to 2
            // minutes. Anything older than a week returns an empty string. The resource strings
            // act as format strings for the rounded number.
            double nowMS = (DateTime.UtcNow - Model.TimeStamp).TotalSeconds;

            if (nowMS < 60)
            {
                if (!truncate)
                {
                    return "(" + Resources.Strings.JustNow + ")";
                }
                return "(" + Resources.Strings.Now + ")";
            }
            if (nowMS < 3600)
                return string.Format("(" + Resources.Strings.Minutes + ")",
                           Math.Round(nowMS / 60));
            if (nowMS <= 3600*24)
                return string.Format("(" + Resources.Strings.Hours + ")",
                           Math.Round(nowMS / 3600));
            if (nowMS <= 3600*24*7)
                return string.Format("(" + Resources.Strings.Days + ")",
                           Math.Round(nowMS / (3600*24)));

            return string.Empty;
        }

        public string TimeSince
        {
            get
            {
                return GenerateTimeSince();
            }
        }

        public CommentViewModel(Comment model, WizardFragment wizard)
        {
            Model = model;
            Wizard = wizard;
        }

        public CommentViewModel(Comment model, WizardFragment wizard, bool enableCommentsPurge, Guid questionGuid, string queryString)
        {
            Model = model;
            Wizard = wizard;
            UseArchive = enableCommentsPurge;
            QuestionGuid = questionGuid;
            QueryString = queryString;
        }
    }
}
