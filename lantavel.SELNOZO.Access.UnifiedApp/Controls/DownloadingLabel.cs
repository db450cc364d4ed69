/*
 * Makes a FontAwesomeLabel that slides down while IsDownloading is true. Setting it true calls
 * SetDownloading, which lazily builds a TranslationY animation from 0 to 50. That animation is
 * committed as "scrollD", repeating while IsDownloading is true. Setting it false aborts "scrollD"
 * straight from the property callback. OnDownloadInvoked commits a one-shot "fadeInD" opacity
 * animation and a composite "scrollD", and does neither while "scrollD" is running.
 */
using System;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Controls
{
    class DownloadingLabel : FontAwesomeLabel
    {
        public static readonly BindableProperty IsDownloadingProperty = BindableProperty.Create("IsDownloadingProperty", typeof(bool), typeof(DownloadingLabel), false, BindingMode.OneWay, propertyChanged: IsDownloadingPropertyChanged);

        private static void IsDownloadingPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var downloading = (DownloadingLabel)bindable;
            // True starts the slide. False stops "scrollD" here rather than through
            // OnStopAnimation.
            if ((bool)newValue)
                downloading.SetDownloading();
            else
                downloading.AbortAnimation("scrollD");
        }

        public bool IsDownloading
        {
            get { return (bool)GetValue(IsDownloadingProperty); }
            set { SetValue(IsDownloadingProperty, value); }
        }

        protected void OnDownloadInvoked()
        {
            // Skips both animations while a "scrollD" is running, so two animations never share
            // that name.
            if (this.AnimationIsRunning("scrollD")) return;

            new Animation(v => Opacity = v, 0, 100, Easing.Linear).Commit(this, "fadeInD", 16, 500);

            var theAnim = new Animation();
            theAnim.Add(0, 50, new Animation(v => TranslationY = v, 0, 50, Easing.Linear));
            theAnim.Add(100, 0, new Animation(v => Opacity = v, 100, 0, Easing.Linear));
            // Repeats forever in 500 ms laps until "scrollD" is aborted. Opacity is set back to
            // 100 after each lap.
            theAnim.Commit(this, "scrollD", 16, 500, Easing.Linear, (v, c) => Opacity = 100, () => true);
        }

        private Animation downloading;

        private void SetDownloading()
        {
            Task.Run(async () =>
            {
                if (downloading == null)
                    downloading = new Animation(v => TranslationY = v, 0, 50);

                // Re-reads IsDownloading on the pool thread, so if it turned false in the
                // meantime, the stop path runs instead.
                if (IsDownloading)
                    await OnStartAnimation();
                else
                    await OnStopAnimation();
            });
        }

        private Task OnStopAnimation()
        {
            return Task.Run(() =>
            {
                // Aborts the animation named "rotate". "scrollD" is ended by the property callback
                // and by its repeat predicate.
                this.AbortAnimation("rotate");
            });
        }

        private Task OnStartAnimation()
        {
            return Task.Run(() =>
            {
                if (this.AnimationIsRunning("scrollD")) return;

                // One 1000 ms lap from 0 to 50, repeated while IsDownloading is true. Opacity is
                // set to 100 after each lap.
                downloading.Commit(this, "scrollD", 16, 1000, Easing.Linear, (v, c) => Opacity = 100, () => IsDownloading);
            });
        }
    }
}
