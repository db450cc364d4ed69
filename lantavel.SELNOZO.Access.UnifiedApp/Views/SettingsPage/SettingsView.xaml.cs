using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SettingsPage;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.SettingsPage
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SettingsView : ContentPage
    {
        /// <summary>
        /// Binding context is the SettingsViewModel created in XAML.
        /// </summary>
        public SettingsView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The view model loads its values on the first appearance only.
        /// </summary>
        protected override void OnAppearing()
        {
            base.OnAppearing();
            (BindingContext as SettingsViewModel).OnAppearing();
        }
    }
}
