/*
 * A Xamarin.Forms page that passes its appearing and disappearing events to the ScanViewModel set
 * as its BindingContext, and turns the back button into a translated quit prompt.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Controls;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ScanView : ContentPage
    {
        public ScanView()
        {
            InitializeComponent();
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            (BindingContext as ViewModels.ScanPage.ScanViewModel).OnAppearing();
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            var appViewModel = BindingContext as ViewModels.ScanPage.ScanViewModel;
            // A set RelogonTriggered flag is cleared and skips the view model's OnDisappearing for
            // just this one disappearance.
            if (appViewModel.RelogonTriggered)
            {
                appViewModel.RelogonTriggered = false;
            }
            else
            {
                (BindingContext as ViewModels.ScanPage.ScanViewModel).OnDisappearing();
            }

        }

        protected override bool OnBackButtonPressed()
        {
            Services.SessionService.CloseAppService?.CloseApplication(TranslateExtension.Translate("Quit"), TranslateExtension.Translate("ReallyQuit", "Question"), TranslateExtension.Translate("Yes"), TranslateExtension.Translate("No"));
            // Returning true marks the back press as handled, so the page stays even when no
            // CloseAppService is set.
            return true;
        }
    }
}
