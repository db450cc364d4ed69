/*
 * Xamarin.Forms page code-behind that loads its XAML layout and passes each appearance of the page
 * on to its bound PermissionViewModel.
 */
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.PermissionsPage;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.PermissionsPage
{
    public partial class PermissionsView : ContentPage
    {
        public PermissionsView()
        {
            InitializeComponent();
        }

        protected override void OnAppearing()
        {
            // BindingContext must already be a PermissionViewModel when the page appears; if it is
            // null or another type, the cast yields null and the next line throws.
            base.OnAppearing();
            (BindingContext as PermissionViewModel).OnAppearing();
        }
    }
}
