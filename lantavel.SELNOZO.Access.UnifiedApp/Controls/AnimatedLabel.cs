/*
 * Makes a Label that spins with a 0 to 360 degree animation while IsRotating is true. Each
 * IsRotating change runs SetRotation on a pool thread, which reads the current value of
 * IsRotating. If it is true, a repeating "rotate" animation is committed, but only when none is
 * running. If it is false, the animation is aborted, at once or after one RotateMilisecond delay
 * when LetAnimationFinish is set. FadeIn and FadeOut use fixed 1000 ms fades.
 */
using System;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Controls
{
    class AnimatedLabel : Label
    {
        public static readonly BindableProperty IsRotatingProperty = BindableProperty.Create("IsRotatingProperty", typeof(bool), typeof(AnimatedLabel), false, BindingMode.OneWay, propertyChanged: IsRotatingPropertyChanged);
        public static readonly BindableProperty LetAnimationFinishProperty = BindableProperty.Create("LetAnimationFinishProperty", typeof(bool), typeof(AnimatedLabel), false);
        /// <summary>
        /// Has no change callback; the value is read only when the animation is committed, so a
        /// change takes effect on the next start.
        /// </summary>
        public static readonly BindableProperty RotateMilisecondProperty = BindableProperty.Create("RotateMilisecondProperty", typeof(uint), typeof(AnimatedLabel), 0u, BindingMode.OneWay);

        private static void IsRotatingPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var label = (AnimatedLabel)bindable;
            label.SetRotation();
        }

        public bool IsRotating
        {
            get { return (bool)GetValue(IsRotatingProperty); }
            set { SetValue(IsRotatingProperty, value); }
        }

        public bool LetAnimationFinish
        {
            get { return (bool)GetValue(LetAnimationFinishProperty); }
            set { SetValue(LetAnimationFinishProperty, value); }
        }

        public uint RotateMilisecond
        {
            get { return (uint)GetValue(RotateMilisecondProperty); }
            set { SetValue(RotateMilisecondProperty, value); }
        }

        Animation rotation;

        private void FadeIn()
        {
            Task.Run(async () =>
            {
                // Snaps to transparent first, so the 1000 ms fade-in always starts from 0.
                await this.FadeTo(0, 0);
                await this.FadeTo(1, 1000);
            });
        }

        private void FadeOut()
        {
            Task.Run(async () =>
            {
                await this.FadeTo(0, 1000);
            });
        }

        private void SetRotation()
        {
            Task.Run(async () =>
            {
                // Built once and reused for every later start.
                if (rotation == null)
                    rotation = new Animation(v => Rotation = v, 0, 360);

                // Reads the current value, not the one that fired the callback, so quick toggles
                // act on whatever holds when the task runs.
                if (IsRotating)
                    await OnStartAnimation();
                else
                    await OnStopAnimation();
            });
        }

        private Task OnStopAnimation()
        {
            return Task.Run(async () =>
            {
                // With LetAnimationFinish set, waits one RotateMilisecond period before aborting
                // "rotate", and keeps it running if IsRotating is true again by then.
                if (LetAnimationFinish)
                {
                    await Task.Delay((int)RotateMilisecond);
                    if (IsRotating)
                        return;
                }

                this.AbortAnimation("rotate");
            });
        }

        private Task OnStartAnimation()
        {
            return Task.Run(() =>
            {
                // The check keeps a second "rotate" animation from being committed while one is
                // already looping.
                if (!this.AnimationIsRunning("rotate"))
                    rotation.Commit(this, "rotate", 16, RotateMilisecond, Easing.Linear, (v, c) => Rotation = 0, () => IsRotating);
            });
        }
    }
}
