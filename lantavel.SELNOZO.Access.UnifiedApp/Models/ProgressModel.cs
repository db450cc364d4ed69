/*
 * Plain holder for a progress percentage and its status text. It raises no change notifications
 * and does not check the range.
 */
namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class ProgressModel
    {
        public ProgressModel() { }

        /// <summary>
        /// Stores both values as given, so new ProgressModel(150, null) keeps 150 and a null text.
        /// </summary>
        public ProgressModel(int percentage, string text)
        {
            _percentage = percentage;
            _statusText = text;
        }

        private int _percentage;

        public int Percentage
        {
            get { return _percentage; }
            set { _percentage = value; }
        }

        private string _statusText;

        public string StatusText
        {
            get { return _statusText; }
            set { _statusText = value; }
        }
    }
}
