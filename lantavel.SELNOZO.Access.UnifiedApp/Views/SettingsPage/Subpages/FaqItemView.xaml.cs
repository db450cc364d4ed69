/*
 * Shows one FAQ entry as a page, binding its title and body through a FaqItemViewModel built in
 * the constructor.
 */
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SettingsPage;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.SettingsPage.Subpages
{
	public partial class FaqItemView : ContentPage
	{
		public FaqItemView(string title, string body)
		{
			InitializeComponent();

			this.BindingContext = new FaqItemViewModel(title, body);
		}
	}
}
