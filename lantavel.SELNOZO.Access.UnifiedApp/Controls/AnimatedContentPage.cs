using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Controls
{
	/// <summary>
	/// Animated content page
	/// </summary>
	public class AnimatedContentPage : ContentPage
    {
		/// <summary>
		/// Fade in the UI Components
		/// </summary>
		protected override async void OnAppearing()
        {
            // The page is made invisible at once so the fade starts from 0.
            await this.FadeTo(0, 0);
            await this.FadeTo(1, 1000);
            // The base OnAppearing runs only after the 1-second fade, so anything hooked to
            // appearing is delayed by that much.
            base.OnAppearing();
        }
    }
}
