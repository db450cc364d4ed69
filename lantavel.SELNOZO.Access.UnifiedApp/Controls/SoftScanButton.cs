/*
 * Draws a scan button as a single image whose picture follows its state: the normal image at rest,
 * a move image while it can be dragged, and a pressed image between TapDown and TapUp. Callers
 * drive it through the public tap and drag methods, which swap the image and, for taps, run the
 * bound commands. Dimming lowers only the image's opacity. The button's position is read from and
 * written to the shared settings service singleton rather than kept on the control.
 */
using System.Windows.Input;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Controls
{
    public class SoftScanButton : ContentView
    {
        #region Constants

        /// <summary>
        /// TapDown runs this with a null parameter, and only when CanExecute(null) allows it.
        /// </summary>
        public static readonly BindableProperty CommandTapDownProperty =
            BindableProperty.Create("CommandTapDown", typeof(ICommand), typeof(SoftScanButton), null,
                BindingMode.OneWay);

        public static readonly BindableProperty CommandTapUpProperty =
            BindableProperty.Create("CommandTapUp", typeof(ICommand), typeof(SoftScanButton), null,
                BindingMode.OneWay);

        public static readonly BindableProperty CanMoveProperty =
            BindableProperty.Create("CanMove", typeof(bool), typeof(SoftScanButton), false, BindingMode.OneWay,
                propertyChanged: CanMovePropertyChanged);

        public static readonly BindableProperty DragDirectionProperty = BindableProperty.Create(
            "DragDirection",
            typeof(DragDirectionType),
            typeof(SoftScanButton), DragDirectionType.All,
            BindingMode.OneWay);

        public static readonly BindableProperty IsDraggingProperty =
            BindableProperty.Create("IsDragging", typeof(bool), typeof(SoftScanButton), false, BindingMode.OneWay);

        /// <summary>
        /// This class never executes the command; a change only raises an extra property-changed
        /// notification under its name.
        /// </summary>
        public static readonly BindableProperty RestorePositionCommandProperty = BindableProperty.Create(
            "RestorePositionCommand",
            typeof(ICommand),
            typeof(SoftScanButton), null, BindingMode.OneWay, propertyChanged: OnRestorePositionCommandPropertyChanged);

        public static readonly BindableProperty IsDimmedProperty =
            BindableProperty.Create(
                propertyName: "IsDimmed",
                returnType: typeof(bool),
                declaringType: typeof(SoftScanButton),
                defaultValue: false,
                defaultBindingMode: BindingMode.OneWay,
                propertyChanged: OnIsDimmedPropertyChanged);

        #endregion Constants

        public SoftScanButton()
        {
            // A fixed identifier that UI automation can use to find the control.
            AutomationId = "SOFT_SCAN_BUTTON";
            // Image is built before any callback can run. The CanMove and IsDimmed callbacks
            // dereference it, and default values do not fire them.
            AddImage();
        }

        #region Instance

        public ICommand CommandTapDown
        {
            get => (ICommand)GetValue(CommandTapDownProperty);
            set => SetValue(CommandTapDownProperty, value);
        }

        public ICommand CommandTapUp
        {
            get => (ICommand)GetValue(CommandTapUpProperty);
            set => SetValue(CommandTapUpProperty, value);
        }

        public ICommand RestorePositionCommand
        {
            get => (ICommand)GetValue(RestorePositionCommandProperty);
            set => SetValue(RestorePositionCommandProperty, value);
        }

        public DragDirectionType DragDirection
        {
            get => (DragDirectionType)GetValue(DragDirectionProperty);
            set => SetValue(DragDirectionProperty, value);
        }

        /// <summary>
        /// A plain property, not a bindable one, so it can be set directly but not bound.
        /// </summary>
        public DragMode DragMode { get; set; }

        public bool CanMove
        {
            get => (bool)GetValue(CanMoveProperty);
            set
            {
                SetValue(CanMoveProperty, value);
                // Bindings go through SetValue and skip this setter, which is why
                // CanMovePropertyChanged calls back into it; both paths then swap the image.
                Image.Source = value ? _relocateImage : _defaultImage;
            }
        }

        public bool IsDimmed
        {
            get => (bool)GetValue(IsDimmedProperty);
            set => SetValue(IsDimmedProperty, value);
        }

        public Image Image { get; set; }

        /// <summary>
        /// Each read builds a new ImageSource from the bundled file; nothing is cached.
        /// </summary>
        private ImageSource _defaultImage => ImageSource.FromFile("softscan_blue.png");
        private ImageSource _relocateImage => ImageSource.FromFile("softscan_blue_move.png");
        private ImageSource _tappedImage => ImageSource.FromFile("softscan_blue_pressed.png");

        #endregion Instance

        #region Functional Methos

        private void AddImage()
        {
            Image = new Image
            {
                Margin = new Thickness(10, 0),
                HeightRequest = 100,
                HorizontalOptions = LayoutOptions.Center,
                VerticalOptions = LayoutOptions.Center,
                WidthRequest = 100,
                Source = _defaultImage
            };
            Content = Image;
        }

        /// <summary>
        /// The position comes from the settings singleton, so every instance sees the same saved
        /// position.
        /// </summary>
        public SoftButtonStatus GetInitialCoordinates()
        {
            return Singleton<SettingsService>.Instance.SoftButtonStatus;
        }

        public void SetCoordinates(SoftButtonStatus status)
        {
            Singleton<SettingsService>.Instance.SoftButtonStatus = status;
        }

        public void DragStarted()
        {
            CanMove = true;
            Image.Source = _relocateImage;
        }

        public void DragFinished()
        {
            CanMove = false;
            Image.Source = _defaultImage;
        }

        /// <summary>
        /// The pressed image is shown before the null check, so the feedback appears even when no
        /// command is bound.
        /// </summary>
        public void TapDown()
        {
            Image.Source = _tappedImage;
            if (CommandTapDown == null)
            {
                return;
            }

            if (CommandTapDown.CanExecute(null))
            {
                CommandTapDown.Execute(null);
            }
        }

        public void TapUp()
        {
            // The normal image is restored unconditionally, even if CanMove is true and the move
            // image was showing.
            Image.Source = _defaultImage;
            if (CommandTapUp == null)
            {
                return;
            }

            if (CommandTapUp.CanExecute(null))
            {
                CommandTapUp.Execute(null);
            }
        }

        private static void OnRestorePositionCommandPropertyChanged(BindableObject bindable,
            object oldValue, object newValue)
        {
            if (!(bindable is SoftScanButton b))
            {
                return;
            }

            b.OnRestorePositionCommandChanged();
        }

        private static void CanMovePropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            if (bindable is SoftScanButton b)
            {
                // Re-entering the setter stores the same value, which raises no new change, so
                // this does not recurse; its real effect is the image swap.
                b.CanMove = (bool)newValue;
            }
        }

        private void OnRestorePositionCommandChanged()
        {
            OnPropertyChanged("RestorePositionCommand");
        }

        private static void OnIsDimmedPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            // Non-bool values leave the opacity untouched.
            if (newValue == null || !(newValue is bool))
            {
                return;
            }

            // Only the inner image fades, to 0.3 when dimmed and back to 1.0 otherwise, so the
            // view itself stays fully opaque.
            if (((bool)newValue))
            {
                (bindable as SoftScanButton).Image.Opacity = 0.3;
            }
            else
            {
                (bindable as SoftScanButton).Image.Opacity = 1.0;
            }
        }

        #endregion Functional Methos
    }
}
