/*
 * Code-behind for a XAML resource dictionary, compiled at build time, whose constructor loads its
 * resources.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Styles
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class GlobalStyle : ResourceDictionary
    {
        public GlobalStyle()
        {
            // Loads the resources declared in the XAML; without this call the dictionary stays
            // empty.
            InitializeComponent();
        }
    }
}
