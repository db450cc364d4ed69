/*
 * Code-behind for a reusable Xamarin.Forms view whose layout is defined in compiled XAML.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage.Base
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class MultiTicketView : ContentView
    {
        public MultiTicketView ()
        {
            // Loads the XAML-defined content; without this call the view renders empty.
            InitializeComponent ();
        }
    }
}
