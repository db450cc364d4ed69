/*
 * Bindable model for a swiping tutorial. It holds the translated texts, the list of pages, a page
 * count, the selected index and the visibility of the navigation buttons. The view or view model
 * is expected to keep these in step with each other. ToString writes every value into
 * brace-delimited text, including each page's own ToString output.
 */
using System.Collections.Generic;
using System.Linq;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class PageTutorialModel : BindableBase
    {
        public PageTutorialModel()
        {
            // The list starts empty rather than null, so bindings and ToString get a list unless
            // ListPages is later set to null.
            _pages = new List<TutorialSwipePageModel>();
        }

        #region Properties

        #region general
        /// <summary>
        /// These are public fields, not properties. Their translations run once when the model is
        /// built and never raise change notifications.
        /// </summary>
        public string DescriptionHardware = TranslateExtension.Translate("Description1Hardware", "Intro");

        /// <summary>
        /// Joins two translated strings with a "|" separator, which the consumer has to split
        /// again.
        /// </summary>
        public string DescriptionSowtware = TranslateExtension.Translate("Description1Software", "Intro") + "|" + TranslateExtension.Translate("Description2Software", "Intro");

        public string Subtitle = TranslateExtension.Translate("Subtitle1Software", "Intro");

        private List<TutorialSwipePageModel> _pages;
        public List<TutorialSwipePageModel> ListPages
        {
            get => _pages;
            set
            {
                _pages = value;
                OnPropertyChanged(nameof(ListPages));
            }
        }

        private int _pagesCount;
        /// <summary>
        /// PagesCount is not derived from ListPages. Assigning a new list leaves the count
        /// unchanged until it is set separately.
        /// </summary>
        public int PagesCount
        {
            get => _pagesCount;
            set
            {
                _pagesCount = value;
                OnPropertyChanged(nameof(PagesCount));
            }
        }

        private int _pageSelectedIndex;
        public int PageSelectedIndex
        {
            get => _pageSelectedIndex;
            set
            {
                _pageSelectedIndex = value;
                OnPropertyChanged(nameof(PageSelectedIndex));
            }
        }

        /// <summary>
        /// The page button starts visible and the last-page button starts hidden.
        /// </summary>
        private bool _pageButtonVisible = true;

        public bool PageButtonVisible
        {
            get => _pageButtonVisible;
            set
            {
                _pageButtonVisible = value;
                OnPropertyChanged(nameof(PageButtonVisible));
            }
        }

        private bool _lastPageButtonVisible;
        public bool LastPageButtonVisible
        {
            get => _lastPageButtonVisible;
            set
            {
                _lastPageButtonVisible = value;
                OnPropertyChanged(nameof(LastPageButtonVisible));
            }
        }


        private string _ExitText = TranslateExtension.Translate("Skip");
        public string ExitText
        {
            get => _ExitText;
            set
            {
                _ExitText = value;
                OnPropertyChanged(nameof(ExitText));
            }
        }
        /// <summary>
        /// Translated again on every read. It has no backing field and raises no notification.
        /// </summary>
        public string NextText => TranslateExtension.Translate("Next");

        private string _LastButtonText = TranslateExtension.Translate("Start");

        public string LastButtonText
        {
            get => _LastButtonText;
            set
            {
                _LastButtonText = value;
                OnPropertyChanged(nameof(LastButtonText));
            }
        }

        private string _title = TranslateExtension.Translate("ScanApp");

        public string Title
        {
            get => _title;
            set
            {
                _title = value;
                OnPropertyChanged(nameof(Title));
            }
        }
        #endregion  
        #endregion

        #region tool

        public override string ToString()
        {
            // The doubled braces produce literal braces. string.Concat calls ToString on each page
            // and joins the results with no separator, turning null items into empty text. If
            // ListPages is null, Concat throws ArgumentNullException.
            return $@"
{{
	Title:'{Title}',
	Subtitle:'{Subtitle}',
	DescriptionSowtware:'{DescriptionSowtware}',
	DescriptionHardware:'{DescriptionHardware}',
	LastButtonText:'{LastButtonText}',
	NextText:'{NextText}',
	ExitText:'{ExitText}',
	LastPageButtonVisible:'{LastPageButtonVisible}',
	PageButtonVisible:'{PageButtonVisible}',
	PageSelectedIndex:'{PageSelectedIndex}',
	PagesCount:'{PagesCount}',
	[{string.Concat(ListPages)}
	]
}}"; }

        #endregion
    }
}
