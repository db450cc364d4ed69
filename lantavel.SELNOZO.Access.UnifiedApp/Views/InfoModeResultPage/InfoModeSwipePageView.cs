using lantavel.SELNOZO.Access.UnifiedApp.Services;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.InfoModeResultPage
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class InfoModeSwipePageView : ContentView
    {
        /// <summary>
        /// One ticket's page of the info mode carousel; its BindingContext is an InfoModeSwipePage.
        /// </summary>
        public InfoModeSwipePageView()
        {
            InitializeComponent();
        }
    }
}
