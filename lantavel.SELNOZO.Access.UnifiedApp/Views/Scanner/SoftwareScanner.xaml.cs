/*
 * Xamarin.Forms page whose controls come from compiled XAML; its only custom behaviour is taking
 * over the hardware back button to offer quitting the app instead of navigating back.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

#pragma warning disable SA1601
#pragma warning disable SA1602
#pragma warning disable SA1502

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.Scanner
{
    /// <summary>
    /// Software scanner page.
    /// </summary>
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SoftwareScanner : ContentPage
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="SoftwareScanner"/> class.
        /// </summary>
        public SoftwareScanner()
        {
            // Builds the controls declared in the page's XAML, so it must run before any of them
            // are used.
            this.InitializeComponent();
        }

        /// <inheritdoc/>
        protected override void OnAppearing()
        {
            base.OnAppearing();
        }

        /// <inheritdoc/>
        protected override void OnDisappearing()
        {
            base.OnDisappearing();
        }

        /// <inheritdoc/>
        protected override bool OnBackButtonPressed()
        {
            // If no close-app service is set, no prompt appears, yet the back press is still
            // swallowed.
            SessionService.CloseAppService?.CloseApplication(
                TranslateExtension.Translate("Quit"),
                TranslateExtension.Translate("ReallyQuit", "Question"),
                TranslateExtension.Translate("Yes"),
                TranslateExtension.Translate("No"));
            // True marks the press as handled, so this page is never popped by the back button.
            return true;
        }
    }
}
