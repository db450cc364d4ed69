/*
 * Code-behind for a settings subpage that loads its compiled XAML and passes each appearance on to
 * its TourViewModel.
 */
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SettingsPage;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.SettingsPage.Subpages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class TourView : ContentPage
    {
        public TourView()
        {
            InitializeComponent();
        }

        protected override void OnAppearing()
        {
            // The base handler runs first, then the view model is notified, and BindingContext
            // must already hold a TourViewModel.
            base.OnAppearing();

            (BindingContext as TourViewModel).OnAppearing();
        }
    }
}
