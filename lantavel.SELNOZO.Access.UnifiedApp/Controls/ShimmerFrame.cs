/*
 * Pulses a frame's opacity between full and half for as long as a bindable flag is true. Turning
 * IsAnimationRunning on starts a fade cycle that repeats itself and reads DurationMilisecond
 * afresh on each pulse. Turning it off cancels the frame's animations, so the current fades end
 * early and the cycle stops at its next check.
 */
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Controls
{
    public class ShimmerFrame : Frame
    {
        public bool IsAnimationRunning
        {
            get => (bool)GetValue(IsAnimationRunningProperty); 
            set => SetValue(IsAnimationRunningProperty, value);
        }

        public uint DurationMilisecond
        {
            get => (uint)GetValue(DurationMilisecondProperty); 
            set => SetValue(DurationMilisecondProperty, value);
        }

        public static readonly BindableProperty IsAnimationRunningProperty = BindableProperty.Create(
            propertyName: "IsAnimationRunningProperty",
            returnType: typeof(bool),
            declaringType: typeof(ShimmerFrame),
            defaultValue: false,
            defaultBindingMode: BindingMode.OneWay,
            propertyChanged: IsAnimationRunningPropertyChanged);

        public static readonly BindableProperty DurationMilisecondProperty = BindableProperty.Create(
            propertyName: "DurationMilisecondProperty",
            returnType: typeof(uint),
            declaringType: typeof(ShimmerFrame),
            defaultValue: (uint)0,
            defaultBindingMode: BindingMode.OneWay);

        private static void IsAnimationRunningPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            // Bindable callbacks run only when the value actually changes, so setting true again
            // does not start a second loop.
            if ((bool)newValue)
            {
                (bindable as ShimmerFrame).InvokeAnimation();
            }
            else
            {
                (bindable as ShimmerFrame).CancelAnimations();
            }
        }

        /// <summary>
        /// async void lets the property callback start the loop without awaiting it.
        /// </summary>
        private async void InvokeAnimation()
        {
            await StartAnimation().ConfigureAwait(false);
        }

        /// <summary>
        /// Loops by recursing after each pulse; the loop ends once IsAnimationRunning is false or
        /// a fade throws.
        /// </summary>
        private async System.Threading.Tasks.Task StartAnimation()
        {
            // Every pulse restarts from full opacity, even after a cancelled fade left the frame
            // part-way.
            Opacity = 1;
            // Each half gets an integer half of the duration: 1000 ms gives 500 out and 500 back,
            // and 1001 also gives 500 each.
            await this.FadeTo(0.5, DurationMilisecond / 2, Easing.Linear);
            await this.FadeTo(1, DurationMilisecond / 2, Easing.Linear);
            if (IsAnimationRunning)
            {
                await StartAnimation();
            }
        }
    }
}
