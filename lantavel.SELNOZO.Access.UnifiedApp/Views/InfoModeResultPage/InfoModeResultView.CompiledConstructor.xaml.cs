/*
 * Code-behind for an XAML-compiled Xamarin.Forms page; its constructor only builds the markup's
 * controls.
 */
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.InfoModeResultPage;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.InfoModeResultPage
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class InfoModeResultsView : ContentPage
	{
		public InfoModeResultsView ()
		{
			// Named elements stay null until this runs.
			InitializeComponent ();
		}
	}
}
