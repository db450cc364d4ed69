/*
 * Code-behind for a StackLayout-based header view whose content is declared in XAML compiled at
 * build time; the constructor just loads that markup.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.LoginConfigPage.Base {
    /// <summary>
    /// Represents the header of the <see cref="ConnectPage"/>.
    /// </summary>
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class AppConnectHeader : StackLayout {
        public AppConnectHeader() {
#pragma warning disable CA1416 // This call site is reachable on all platforms. 'StackLayout.StackLayout()' is unsupported on: 'ios' 10.0 and later, 'android'
            // Builds the child views declared in the companion XAML; the analyzer warning is
            // silenced only around this call.
            InitializeComponent();
#pragma warning restore CA1416 // This call site is reachable on all platforms. 'StackLayout.StackLayout()' is unsupported on: 'ios' 10.0 and later, 'android'
        }
    }
}
