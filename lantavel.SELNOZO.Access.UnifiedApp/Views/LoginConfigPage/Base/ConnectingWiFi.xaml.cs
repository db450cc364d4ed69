/*
 * Code-behind for a XAML content view that only loads its markup and adds no behaviour.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.LoginConfigPage.Base
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ConnectingWiFi : ContentView
    {
        public ConnectingWiFi()
        {
            InitializeComponent();
        }
    }
}
