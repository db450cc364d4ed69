/*
 * Xamarin.Forms content view that builds its layout from its XAML markup when constructed.
 */
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage.Base
{
    public partial class ScanResultView : ContentView
    {
        public ScanResultView()
        {
            // Without this call, none of the elements declared in the XAML are created.
            this.InitializeComponent();
        }
    }
}
