/*
 * Xamarin.Forms page whose constructor builds its controls from the page's XAML markup.
 */
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.InfoModeResultPage
{
    public partial class InfoModeResultsView : ContentPage
    {
        public InfoModeResultsView()
        {
            InitializeComponent();
        }        
    }
}
