/*
 * Xamarin.Forms page that forwards its appearing and disappearing events to its bound
 * LoginConfigViewModel, then runs the base handlers.
 */
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.LoginConfigPage;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.LoginConfigPage
{
    public partial class CameraLoginConfigView : ContentPage
    {
        public CameraLoginConfigView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// BindingContext must already be a LoginConfigViewModel when the page appears and
        /// disappears.
        /// </summary>
        protected override void OnAppearing()
        {
            (BindingContext as LoginConfigViewModel).OnAppearing();
            base.OnAppearing();
        }

        protected override void OnDisappearing()
        {
            (BindingContext as LoginConfigViewModel).OnDisappearing();
            base.OnDisappearing();
        }
    }
}
