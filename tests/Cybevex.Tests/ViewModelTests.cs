/*
 * Checks two QA wizard view models: how a comment's age becomes a short label, and when the
 * answer-file prompt flags a blank description. TimeSince stamps a Comment the given number of
 * seconds before now and asks its view model for the label. The prompt test records the last
 * PropertyChanged name to see which property was raised.
 */
using System;
using Cybevex.QAWizard;
using Cybevex.ViewModel.Core;
using Xunit;

namespace Cybevex.Tests
{
    public class ViewModelTests
    {
        private static string TimeSince(double secondsAgo, bool truncate = false)
        {
            var comment = new Comment { TimeStamp = DateTime.UtcNow.AddSeconds(-secondsAgo) };
            return new CommentViewModel(comment, null).GenerateTimeSince(truncate);
        }

        [Fact]
        public void CommentAgeIsShownInTheLargestFittingUnit()
        {
            Assert.Equal("(Just now)", TimeSince(10));
            Assert.Equal("(Now)", TimeSince(10, true));
            // Ninety seconds gives "2 Minutes", so the minute count is not cut down to one.
            Assert.Equal("(2 Minutes)", TimeSince(90));
            Assert.Equal("(3 Hours)", TimeSince(3 * 3600));
            Assert.Equal("(2 Days)", TimeSince(2 * 86400));
            // An eight-day-old comment gives an empty label, so the day unit ends somewhere below
            // eight days.
            Assert.Equal("", TimeSince(8 * 86400));
        }

        [Fact]
        public void BlankAnswerFileNameIsFlaggedOnlyWhenSaving()
        {
            var prompt = new AnswerFilePromptViewModel { Wizard = new WizardSession { IsSavingAnswerFile = true } };
            string changed = null;
            prompt.PropertyChanged += (s, e) => changed = e.PropertyName;

            prompt.AnswerFileDescription = "  ";
            Assert.True(prompt.ShowAnswerFileValidation);
            Assert.Equal("ShowAnswerFileValidation", changed);

            prompt.AnswerFileDescription = "Run 1";
            Assert.False(prompt.ShowAnswerFileValidation);

            // Once the wizard is not saving an answer file, even an empty description raises no
            // flag.
            prompt.Wizard.IsSavingAnswerFile = false;
            prompt.AnswerFileDescription = "";
            Assert.False(prompt.ShowAnswerFileValidation);
        }
    }
}
