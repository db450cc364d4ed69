/*
 * Code-behind for a XAML page that passes each appearance of the page on to its bound
 * CallSupportViewModel.
 */
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SettingsPage;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.SettingsPage.Subpages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class CallSupportView : ContentPage
    {
        public CallSupportView()
        {
            InitializeComponent();
        }

        protected override void OnAppearing()
        {
            // Base handling runs first, and by this point the binding context must already be a
            // CallSupportViewModel.
            base.OnAppearing();

            (this.BindingContext as CallSupportViewModel).OnAppearing();
        }
    }
}
