/*
 * Code-behind for a Xamarin.Forms view whose layout comes from its compiled XAML.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage.Base
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BottomMenuView : ContentView
    {
        public BottomMenuView()
        {
            // Builds the children declared in XAML, so use them only after this call.
            InitializeComponent();
        }
    }
}
