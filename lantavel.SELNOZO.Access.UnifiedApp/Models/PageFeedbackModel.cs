/*
 * Holds the user's feedback text with change notification. It also supplies the translated
 * placeholder, title, description and send-button texts for a feedback page.
 */
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class PageFeedbackModel : BindableBase
    {
        private string _feedbackText;

        public string FeedbackText
        {
            get => _feedbackText;
            set
            {
                _feedbackText = value;
                OnPropertyChanged(nameof(FeedbackText));
            }
        }

        public string FeedbackPlaceholder
        {
            get
            {
                return "FeedbackTooltip".Translate();
            }
        }

        public string Title
        {
            get
            {
                return "ProvideFeedback".Translate();
            }
        }

        public string FeedbackDescription
        {
            get
            {
                // The translated template is formatted with Environment.NewLine as its only
                // argument, and it is recomputed on every read.
                return string.Format("FeedbackDescription".Translate(), Environment.NewLine);
            }
        }

        public string SendButtonText => "SendEmail".Translate();
    }
}
