/*
 * Code-behind for a Xamarin.Forms view whose layout comes from XAML compiled ahead of time.
 */
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage.Base
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class HeaderView : ContentView
    {
        public HeaderView()
        {
            // Loads the XAML-defined children; named elements are null until this runs.
            InitializeComponent();
        }
    }
}
