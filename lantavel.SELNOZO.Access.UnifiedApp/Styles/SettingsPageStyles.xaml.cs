/*
 * Code-behind for a XAML-compiled resource dictionary; constructing it loads its XAML-defined
 * resources through InitializeComponent.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Styles
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SettingsPageStyles : ResourceDictionary
    {
        public SettingsPageStyles()
        {
            InitializeComponent();
        }
    }
}
