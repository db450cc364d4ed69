/*
 * Compiled XAML page that, each time it appears, passes the appearing event on to its FaqViewModel
 * binding context.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SettingsPage;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.SettingsPage.Subpages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class FaqView : ContentPage
    {
        public FaqView()
        {
            InitializeComponent();
        }
        protected override void OnAppearing()
        {
            // BindingContext must already be a FaqViewModel here, because the result of the
            // as-cast is called without a null check.
            base.OnAppearing();
            (BindingContext as FaqViewModel).OnAppearing();
        }
    }
}
