/*
 * Code-behind for a Xamarin.Forms view whose content is declared in XAML.
 */
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage.Base
{
	public partial class ScannerOverlayView : ContentView
	{
		public ScannerOverlayView ()
		{
			// Loads the paired XAML so its elements exist after construction.
			InitializeComponent ();
		}
	}
}
