using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    /// <summary>
    /// Support popup model that builds on country selection from SelectCountryModel.
    /// </summary>
    public class CallSupportModel : SelectCountryModel
    {
        #region Backing fields

        private WebViewSource _htmlSource;
        private bool _isCallSupportEnabled;

        #endregion

        #region Properties

        /// <summary>
        /// The Source (either Uri or HTML) of a WebViewSource that containes the Call Support Instructions (Call Support Number/E-Mail Support Number
        /// </summary>
        public WebViewSource HtmlSource
        {
            get { return _htmlSource; }
            set
            {
                _htmlSource = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Flag for button state of the Call Support Button
        /// </summary>
        public bool IsCallSupportEnabled
        {
            get { return _isCallSupportEnabled; }
            set
            {
                _isCallSupportEnabled = value;
                OnPropertyChanged();
            }
        }

        #endregion

        #region Labels

        /// <summary>
        /// Title of the Popup
        /// </summary>
        public string Title
        {
            get { return "CallSupport".Translate(); }
        }

        /// <summary>
        /// Header of the Popup
        /// </summary>
        public string Header
        {
            get { return "ContactSupportHeader".Translate(); }
        }

        /// <summary>
        /// Label of the FAQ Link
        /// </summary>
        public string ReadFaqText
        {
            get { return "ReadFAQ".Translate(); }
        }

        /// <summary>
        /// Text of the button to call support
        /// </summary>
        public string CallSupportText
        {
            // Button text reuses the popup title translation.
            get { return Title; }
        }

        #endregion

        /// <summary>
        /// The base text is reused with its type name and closing "\t}" removed, so these lines sit
        /// inside one block. Renaming the base class or changing its closing format breaks this
        /// splice.
        /// </summary>
        public override string ToString()
        {
            var s_tc = "SelectCountryModel";
            var s_etc = "\t}";
            var s_ref = base.ToString().Replace(s_tc, "").Replace(s_etc, "");
            return $"CallSupportModel" +
                   s_ref +
                   $"\t\tCallSupportModel.Title: '{this.Title}'\r\n" +
                   $"\t\tHeader: '{this.Header}'\r\n" +
                   $"\t\tIsCallSupportEnabled: '{this._isCallSupportEnabled}'\r\n" +
                   $"\t\tReadFaqText: '{this.ReadFaqText}'\r\n" +
                   $"\t\tCallSupportText: '{this.CallSupportText}'\r\n" +
                   $"\t\tHtmlSource: '{this._htmlSource}'\r\n" +
                   s_etc;
         }
    }
}
