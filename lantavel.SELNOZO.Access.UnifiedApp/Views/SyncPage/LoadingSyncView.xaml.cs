/*
 * Page that forwards its appearing event to the SyncViewModel bound as its context, and blocks the
 * hardware back button so the user stays on it.
 */
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SyncPage;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.SyncPage
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SyncView : ContentPage
    {
        public SyncView()
        {
            this.InitializeComponent();
        }

        /// <inheritdoc cref="Xamarin.Forms.ContentPage.OnAppearing" />
        protected override void OnAppearing()
        {
            // The BindingContext must already be a SyncViewModel here, because the `as` cast
            // yields null otherwise and the next call then throws.
            base.OnAppearing();
            (this.BindingContext as SyncViewModel).OnAppearing();
        }

        /// <inheritdoc cref="Xamarin.Forms.ContentPage.OnBackButtonPressed" />
        protected override bool OnBackButtonPressed()
        {
            // Disabling BackButton for this view
            return true;
        }
    }
}
