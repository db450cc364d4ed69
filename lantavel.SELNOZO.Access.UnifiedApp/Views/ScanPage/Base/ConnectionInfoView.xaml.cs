/*
 * Code-behind for a Xamarin.Forms view whose layout comes from its XAML, compiled at build time.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage.Base
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ConnectionInfoView : ContentView
    {
        public ConnectionInfoView()
        {
            // Builds the child elements declared in the XAML; without this call the view stays
            // empty.
            InitializeComponent();
        }
    }
}
