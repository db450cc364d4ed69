/*
 * Android renderer for SoftScanButton that lets the user drag the button around the screen and
 * reports taps and drags back to the control. Every touch inside the view is captured by
 * OnInterceptTouchEvent and handled in OnTouchEvent. Down records the offset between finger and
 * view, Move shifts the view along the allowed axes, and Up or Cancel ends the drag. When a drag
 * ends, the position is saved into the control as a SoftButtonStatus. When the view becomes
 * visible again, that status is read back and applied, so the button reappears where it was last
 * dropped.
 */
using System;
using System.ComponentModel;
using Android.Content;
using Android.Runtime;
using Android.Views;
using lantavel.SELNOZO.Access.UnifiedApp.Controls;
using lantavel.SELNOZO.Access.UnifiedApp.Droid.Renderers;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;
using View = Xamarin.Forms.View;

[assembly: Xamarin.Forms.ExportRenderer(typeof(lantavel.SELNOZO.Access.UnifiedApp.Controls.SoftScanButton), typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.Renderers.SoftScanButtonRenderer))]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Renderers
{
    public class SoftScanButtonRenderer : VisualElementRenderer<View>
    {
        /// <summary>
        /// Position saved the first time the button is long-pressed or touched in Touch mode;
        /// RestorePositionCommand moves the view back to it.
        /// </summary>
        float originalX;
        float originalY;
        /// <summary>
        /// Offset from the view origin to the finger in raw screen coordinates, kept so the view
        /// does not jump under the finger while dragging.
        /// </summary>
        float dX;
        float dY;
        int formerX;
        int formerY;
        /// <summary>
        /// True until originalX/Y have first been recorded.
        /// </summary>
        bool firstTime = true;
        /// <summary>
        /// Arms dragging: set by a long click, or by a Down in Touch drag mode; Move ignores motion
        /// while it is false.
        /// </summary>
        bool touchedDown;
        bool dragStarted;

        public SoftScanButtonRenderer(Context context) : base(context)
        {
        }

        protected override void OnElementChanged(ElementChangedEventArgs<View> e)
        {
            base.OnElementChanged(e);

            if (e.OldElement != null)
            {
                // Unhooks the handler from the old element so a reused renderer does not fire
                // twice.
                LongClick -= HandleLongClick;
            }
            if (e.NewElement != null)
            {
                LongClick += HandleLongClick;
                var button = Element as SoftScanButton;
                button.RestorePositionCommand = new Command(() =>
                {
                    // Before any position has been recorded, originalX/Y hold no saved position,
                    // so the command does nothing.
                    if (!firstTime)
                    {
                        this.SetX(originalX);
                        this.SetY(originalY);
                    }
                });
            }
        }

        void HandleLongClick(object sender, LongClickEventArgs e)
        {
            if (firstTime)
            {
                originalX = this.GetX();
                originalY = this.GetY();
                firstTime = false;
            }

            // In long-press drag mode this is the only thing that arms Move.
            touchedDown = true;
        }

        protected override void OnElementPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var button = Element as SoftScanButton;
            base.OnElementPropertyChanged(sender, e);
        }

        protected override void OnVisibilityChanged(Android.Views.View changedView, [GeneratedEnum] ViewStates visibility)
        {
            base.OnVisibilityChanged(changedView, visibility);
            var button = Element as SoftScanButton;

            if (visibility == ViewStates.Visible)
            {
                if (button == null)
                    return;

                // Brings back the status last stored with SetCoordinates, so the button reappears
                // where it was left.
                SetInitialCoordinates(button.GetInitialCoordinates());
            }
            else
            {
                // Hiding the view in the middle of a drag still tells the control that the drag is
                // over.
                if (button != null && button.CanMove)
                    button.DragFinished();
            }
        }

        public override bool OnTouchEvent(MotionEvent e)
        {
            var ax = e.RawX;
            var ay = e.RawY;
            var button = Element as SoftScanButton;

            switch (e.Action)
            {
                case MotionEventActions.Down:
                    float x = this.GetX();
                    if (button.DragMode == DragMode.Touch)
                    {
                        if (!touchedDown && firstTime)
                        {
                            originalX = x;
                            originalY = this.GetY();
                            firstTime = false;
                        }
                        touchedDown = true;
                    }

                    // Example: view at X 100 touched at raw X 250 gives dX 150; a later move to
                    // raw 300 places the view at 300 - 150 = 150.
                    dX = ax - x;
                    dY = ay - this.GetY();

                    button.TapDown();
                    break;
                case MotionEventActions.Move:
                    if (touchedDown && button.CanMove)
                    {
                        formerX = formerX == 0 ? (int) ax : formerX;
                        formerY = formerY == 0 ? (int) ay : formerY;

                        button.DragStarted();
                        dragStarted = true;

                        float newX = ax - dX;
                        float newY = ay - dY;

                        // DragDirection limits movement to one axis or allows both; the other
                        // coordinate is left as it is.
                        if (button.DragDirection == DragDirectionType.Both ||
                            button.DragDirection == DragDirectionType.Horizontal)
                            this.SetX(newX);
                        if (button.DragDirection == DragDirectionType.Both ||
                            button.DragDirection == DragDirectionType.Vertical)
                            this.SetY(newY);
                        formerX = (int) ax;
                        formerY = (int) ay;
                    }

                    break;
                case MotionEventActions.Up:
                    touchedDown = false;
                    if (dragStarted)
                    {
                        button.DragFinished();
                        dragStarted = false;
                        // Saves the drop position into the control so it can be restored later.
                        SetButtonStatus();
                    }

                    // A release counts as a tap only when the button cannot be dragged.
                    if (!button.CanMove)
                        button.TapUp();
                    break;
                // Cancel ends a drag like Up does, but never reports a tap.
                case MotionEventActions.Cancel:
                    touchedDown = false;
                    if (dragStarted)
                    {
                        button.DragFinished();
                        dragStarted = false;
                        SetButtonStatus();
                    }
                    break;
            }

            return base.OnTouchEvent(e);
        }

        public override bool OnInterceptTouchEvent(MotionEvent e)
        {
            this.BringToFront();
            // Returning true keeps all touches from reaching child views, so this renderer's
            // OnTouchEvent always handles them.
            return true;
        }

        /// <summary>
        /// async void with an empty catch: failures here are silently dropped. The values are
        /// applied only after a 100 ms delay.
        /// </summary>
        private async void SetInitialCoordinates(SoftButtonStatus status)
        {
            try
            {
                await System.Threading.Tasks.Task.Delay(100);
                formerX = status.FormerX;
                formerY = status.FormerY;
                dX = status.DX;
                dY = status.DY;
                originalX = status.OriginalX;
                originalY = status.OriginalY;
                this.SetX(originalX);
                this.SetY(originalY);
                this.BringToFront();
            }
            catch
            {
            }
        }

        private void SetButtonStatus()
        {
            System.Console.WriteLine("X: " + this.GetX() + "  Y: " + this.GetY());
            var status = new SoftButtonStatus()
            {
                X = this.GetX(),
                Y = this.GetY(),
                FormerX = formerX,
                FormerY = formerY,
                DX = dX,
                DY = dY,
                OriginalX = this.GetX(),
                OriginalY = this.GetY(),
                Visibility = true
            };

            var button = Element as SoftScanButton;
            button.SetCoordinates(status);
        }
    }
}
