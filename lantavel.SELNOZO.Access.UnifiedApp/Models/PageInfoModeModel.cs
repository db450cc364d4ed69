/*
 * Holds the bindable state of the info mode page: each setter stores its value and raises a change
 * notification even when the value is unchanged, and the two text properties are looked up through
 * Translate on every read and never raise notifications themselves.
 */
using System.Collections.Generic;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    /// <summary>
    /// State of the info mode page: the scanned barcode as title, one swipe page per ticket, the
    /// loading indicator and the error strip.
    /// </summary>
    public class PageInfoModeModel : BindableBase
    {
        private string _title;
        /// <summary>
        /// Starts as true, so the page shows its loading indicator from the first binding until a
        /// caller sets this to false.
        /// </summary>
        private bool _isLoading = true;
        private bool _isErrorMessageVisible;
        private string _errorText;
        private List<InfoModeSwipePage> _pages;

        public string Title
        {
            get => _title;
            set
            {
                _title = value;
                OnPropertyChanged(nameof(Title));
            }
        }

        public bool IsLoading
        {
            get => _isLoading;
            set
            {
                _isLoading = value;
                OnPropertyChanged(nameof(IsLoading));
            }
        }

        public bool IsErrorMessageVisible
        {
            get => _isErrorMessageVisible;
            set
            {
                _isErrorMessageVisible = value;
                OnPropertyChanged(nameof(IsErrorMessageVisible));
            }
        }

        public string ErrorText
        {
            get => _errorText;
            set
            {
                _errorText = value;
                OnPropertyChanged(nameof(ErrorText));
            }
        }

        /// <summary>
        /// Only assigning a new list raises a notification; adding to or removing from the current
        /// List raises none, so the page sees those changes only once the list is assigned again.
        /// </summary>
        public List<InfoModeSwipePage> Pages
        {
            get => _pages;
            set
            {
                _pages = value;
                OnPropertyChanged(nameof(Pages));
            }
        }

        /// <summary>
        /// The key is passed to Translate on each read, so the text follows whatever translation is
        /// active at that moment.
        /// </summary>
        public string UnknownBarcodeText => "UnknownBarcode".Translate();

        public string NoOfflineInfo => "NoOfflineInfo".Translate();
    }
}
