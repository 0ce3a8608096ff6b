/*
 * Exposes a geolocation question's coordinates as text in the current culture, together with its
 * high-accuracy setting.
 */
using System.Globalization;
using Cybevex.QAWizard;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.ViewModel.Core
{
    public class GeolocationQuestionViewModel : QuestionViewModel<Cybevex.QAWizard.GeolocationQuestion>
    {
        public string LatitudeString {
            // The format keeps at least one decimal place and up to fifteen, so 51 becomes "51.0".
            // The current culture picks the decimal separator.
            get { return Question.LatitudeValue.ToString("0.0##############", CultureInfo.CurrentCulture);
            }
        }

        public string LongitudeString {
            get { return Question.LongitudeValue.ToString("0.0##############", CultureInfo.CurrentCulture); }
        }

        public bool HighAccuracy
        {
            // This cast throws if the question's model is not the design-time geolocation type.
            get { return ((Cybevex.QAWizard.Design.GeolocationQuestion)Question.QuestionModel).HighAccuracy; } 
        }

        public bool IsNativeApp { get; set; }

        public GeolocationQuestionViewModel(Cybevex.QAWizard.GeolocationQuestion model)
            : base(model)
        {
            // False unless the host sets it after construction.
            IsNativeApp = false;
        }
    }
}
