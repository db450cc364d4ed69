/*
 * Android effect, resolved from shared code as "lantavel.UnderlineEffect", that makes the attached
 * native control's background transparent.
 */
using Android.Content;
using Android.Graphics.Drawables;
using Xamarin.Forms.Platform.Android;

[assembly: Xamarin.Forms.ResolutionGroupName("lantavel")]
[assembly: Xamarin.Forms.ExportEffect(typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.Effects.UnderlineEffect), "UnderlineEffect")]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Effects
{
    public class UnderlineEffect : PlatformEffect
    {
        protected override void OnAttached()
        {
            try
            {
                // When the element has no native control, the background is left unchanged.
                if (Control != null)
                {
                    GradientDrawable gradientDrawable = new GradientDrawable();
                    gradientDrawable.SetColor(Android.Graphics.Color.Transparent);
                    Control.Background = gradientDrawable;
                }
            }
            catch (System.Exception ex)
            {
                // Errors are only logged, so attaching the effect never throws.
                System.Console.WriteLine("Cannot set property on attached control. Error: {0}", ex.Message);
            }
        }

        /// <summary>
        /// Detaching does not restore the replaced background.
        /// </summary>
        protected override void OnDetached() { }
    }
}
