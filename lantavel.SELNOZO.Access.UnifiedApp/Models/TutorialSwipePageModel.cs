/*
 * One page of a swipeable tutorial, with bindable title, subtitle, logo, image, intro-page flag
 * and description. The description can be plain text, a Xamarin view or HTML for a WebView, and
 * IsHtmlWebView defaults to false.
 */
using Xamarin.Forms;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class TutorialSwipePageModel : Base.BindableBase
    {
        private string _title;
        public string Title { get { return _title; } set { _title = value; OnPropertyChanged("Title"); } }

        private string _subtitle;
        public string Subtitle { get { return _subtitle; } set { _subtitle = value; OnPropertyChanged("Subtitle"); } }

        private ImageSource _logo;
        public ImageSource Logo { get { return _logo; } set { _logo = value; OnPropertyChanged("Logo"); } }

        private ImageSource _image;
        public ImageSource Image { get { return _image; } set { _image = value; OnPropertyChanged("Image"); } }
        private bool _isIntroPage;
        public bool IsIntroPage { get { return _isIntroPage; } set { _isIntroPage = value; OnPropertyChanged("IsIntroPage"); } }

        private string _description;
        public string Description { get { return _description; } set { _description = value; OnPropertyChanged("Description"); } }

        private View _descriptionContent;
        public View DescriptionContent { get { return _descriptionContent; } set { _descriptionContent = value; OnPropertyChanged("DescriptionContent"); } }

        private HtmlWebViewSource _descriptionWebView;
        public HtmlWebViewSource DescriptionWebView { get { return _descriptionWebView; } set { _descriptionWebView = value; OnPropertyChanged("DescriptionWebView"); } }

        private bool _isHtmlWebView = false;
        public bool IsHtmlWebView { get { return _isHtmlWebView; } set { _isHtmlWebView = value; OnPropertyChanged("IsHtmlWebView"); } }

        /// <summary>
        /// Renders a brace-wrapped, tab-indented block ending in '},'. For example, Title "Start"
        /// and IsIntroPage true give Title:'Start', and IsIntroPage:'True',. Logo and Image print
        /// through their ToString, and a null one prints as ''. DescriptionContent,
        /// DescriptionWebView and IsHtmlWebView are left out, and values are inserted without
        /// escaping quotes.
        /// </summary>
        public override string ToString()
        {
            return $@"
		{{
		Title:'{Title}',
		Subtitle:'{Subtitle}',
{string.Format("		Logo:'{0}',", Logo)}
{string.Format("		Image:'{0}',", Image)}
{string.Format("		IsIntroPage:'{0}',", IsIntroPage)}
		Description:'{Description}'
		}},";
        }
    }
}
