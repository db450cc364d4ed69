/*
 * Shows a page that fades in over one second the first time it appears, then calls Navigate on a
 * new ScanView.
 */
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.LoadingScanPage
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class LoadingScanView : ContentPage
    {
        private bool _onApearringTriggered;

        public LoadingScanView()
        {
            InitializeComponent();
        }

        protected override async void OnAppearing()
        {
            base.OnAppearing();

            // Later appearances skip the fade and navigation, so they run once.
            if (_onApearringTriggered) return;

            _onApearringTriggered = true;

            // A zero-length fade hides the page before fading it in.
            await this.FadeTo(0, 0);
            await this.FadeTo(1, 1000);

            new ScanView().Navigate();
        }
    }
}
