/*
 * Makes an Image that spins with a looping 0 to 360 degree rotation and fades when its Source is
 * set. Every IsRotating change calls SetRotation, which picks start or stop from the private
 * _isRunning flag, not from the new value. Start commits a repeating "rotate" animation. Stop can
 * wait one RotateMilisecond period, then aborts unless IsRotating is true again. The Source setter
 * stores a fade-out task in _fadeOutTask before changing the value, and the fade-in waits on that
 * task, so the shared field orders the two fades.
 */
using System;
using System.Threading.Tasks;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Controls
{
    class AnimatedImage : Image
    {
        /// <summary>
        /// The change callback calls SetRotation on every change, whether the value becomes true or
        /// false.
        /// </summary>
        public static readonly BindableProperty IsRotatingProperty = BindableProperty.Create("IsRotatingProperty", typeof(bool), typeof(AnimatedImage), false, BindingMode.TwoWay, propertyChanged: IsRotatingPropertyChanged);
        /// <summary>
        /// The change callback assigns the new value back to the same property, which already holds
        /// it.
        /// </summary>
        public static readonly BindableProperty RotateMilisecondProperty = BindableProperty.Create("RotateMilisecondProperty", typeof(uint), typeof(AnimatedImage), 0u, BindingMode.TwoWay, propertyChanged: RotateMilisecondsChanged);
        public static readonly BindableProperty LetAnimationFinishProperty = BindableProperty.Create("LetAnimationFinishProperty", typeof(bool), typeof(AnimatedImage), false);
        public static readonly BindableProperty FadeMilisecondProperty = BindableProperty.Create("FadeMilisecondProperty", typeof(uint), typeof(AnimatedImage), 0u, BindingMode.TwoWay, propertyChanged: FadeMilisecondsChanged);

        /// <summary>
        /// Set true after a start and false only when OnStopAnimation actually aborts. SetRotation
        /// uses it to choose between start and stop.
        /// </summary>
        bool _isRunning;
        /// <summary>
        /// Starts out completed so the first FadeIn has nothing to wait for.
        /// </summary>
        Task _fadeOutTask = Task.CompletedTask;

        private static void RotateMilisecondsChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var image = (AnimatedImage)bindable;
            image.RotateMilisecond = (uint)newValue;
        }

        private static void FadeMilisecondsChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var image = (AnimatedImage)bindable;
            image.FadeMilisecond = (uint)newValue;
        }

        private static void IsRotatingPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var image = (AnimatedImage)bindable;
            image.SetRotation();
        }

        public bool IsRotating
        {
            get { return (bool)GetValue(IsRotatingProperty); }
            set { SetValue(IsRotatingProperty, value); }
        }

        public uint RotateMilisecond
        {
            get { return (uint)GetValue(RotateMilisecondProperty); }
            set { SetValue(RotateMilisecondProperty, value); }
        }

        public uint FadeMilisecond
        {
            get { return (uint)GetValue(FadeMilisecondProperty); }
            set { SetValue(FadeMilisecondProperty, value); }
        }

        /// <summary>
        /// Hides Image.Source, so the fades run only when the value is assigned through an
        /// AnimatedImage reference. Bindings that call SetValue on SourceProperty skip them.
        /// </summary>
        public new ImageSource Source
        {
            get { return (ImageSource)GetValue(SourceProperty); }
            set
            {
                FadeOut();
                SetValue(SourceProperty, value);
                FadeIn();
            }
        }

        public bool LetAnimationFinish
        {
            get { return (bool)GetValue(LetAnimationFinishProperty); }
            set { SetValue(LetAnimationFinishProperty, value); }
        }

        Animation rotation;

        private void FadeIn()
        {
            // The task is captured before Task.Run, so a later Source assignment that replaces
            // _fadeOutTask does not change what this fade-in waits on.
            var fadeOut = _fadeOutTask;
            Task.Run(async () =>
            {
                try
                {
                    // Waits for the pending fade-out, then snaps to transparent so the fade-in
                    // always starts from 0.
                    await fadeOut;
                    await this.FadeTo(0, 0);
                    await this.FadeTo(1, FadeMilisecond);
                }
                catch
                {
                    // ignored
                }
            });
        }
        private void FadeOut()
        {
            _fadeOutTask = Task.Run(async () =>
            {
                try
                {
                    await this.FadeTo(0, FadeMilisecond);
                }
                catch 
                {
                    // ignored
                }
            });
        }

        /// <summary>
        /// For example, if IsRotating goes false to true while _isRunning is false, the animation
        /// starts and the flag turns true. The next change, in either direction, takes the stop
        /// path.
        /// </summary>
        private async void SetRotation()
        {
            if (rotation == null)
                rotation = new Animation(v => Rotation = v, 0, 360);

            if (!_isRunning)
            {
                await OnStartAnimation().ConfigureAwait(false);
                _isRunning = true;
            }
            else
                await OnStopAnimation().ConfigureAwait(false);
        }

        private async Task OnStopAnimation()
        {
            Singleton<Logger>.Instance.Info($"AnimatedImage.OnStopAnimation : IsRotating: {IsRotating}");
            // With LetAnimationFinish set, waits one full turn, then aborts unless IsRotating was
            // turned back on. For example, with RotateMilisecond = 1000 the stop lands about
            // 1000 ms later.
            if (LetAnimationFinish)
                await Task.Delay((int)RotateMilisecond);

            if (IsRotating)
                return;

            // Ends the self-repeating "rotate" animation. Without this call it would loop forever.
            this.AbortAnimation("rotate");
            _isRunning = false;
        }

        private Task OnStartAnimation()
        {
            // Runs one lap per RotateMilisecond in 16 ms steps and repeats until aborted. After
            // each lap, Rotation is reset to 0.
            rotation?.Commit(this, "rotate", 16, RotateMilisecond, Easing.Linear, (v, c) => Rotation = 0, () => true);
            return Task.CompletedTask;
        }
    }
}
