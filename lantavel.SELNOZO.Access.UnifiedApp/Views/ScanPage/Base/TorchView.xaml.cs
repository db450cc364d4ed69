/*
 * A Grid whose content is declared in its XAML markup, which is compiled at build time.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage.Base
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class TorchView : Grid
    {
        
        public TorchView()
        {
            // Builds the children declared in XAML; without this call the grid stays empty.
            this.InitializeComponent();
        }
    }
}
