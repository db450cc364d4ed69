/*
 * Xamarin.Forms page whose code-behind only builds the layout declared in its XAML.
 */
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SettingsPage;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.SettingsPage.Subpages
{
	public partial class ChooseCountryView : ContentPage
	{
		#region Constructor

		public ChooseCountryView()
		{
			// Without this call, the controls declared in the XAML are never created.
			this.InitializeComponent();
		}

		#endregion
	}
}
