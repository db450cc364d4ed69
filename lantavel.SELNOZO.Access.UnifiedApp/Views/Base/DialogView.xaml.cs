/*
 * Code-behind for a Grid view whose content comes from its XAML, compiled at build time.
 */
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.Base
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class DialogView : Grid
    {
        public DialogView()
        {
            // Creates the children declared in the XAML; without this call the grid stays empty.
            InitializeComponent();
        }
    }
}
