/*
 * Holds bindable state for the torch control and the source and target area buttons: visibility,
 * on state, torch image, enabled flags and button colors, each raising a change notification when
 * set. The constructor loads a grey torch image. Both area buttons start enabled, with the theme
 * color read when the model is created.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;

using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class TorchModel : BindableBase
    {
        public TorchModel()
        {
            // The model starts with this image whatever IsTorchOn holds, and the image changes
            // only when a caller assigns TorchImage.
            TorchImage = ImageSource.FromFile("Light_128_Grey.png");
        }

        private bool _isTorchVisible;

        private bool _isTorchOn;

        private bool _isManualCountingVisible;

        private ImageSource _torchImage;

        private bool _isTargetAreaEnabled = true;

        private bool _isSourceAreaEnabled = true;

        /// <summary>
        /// Both colors are read from the style helper once per instance, so a theme change does not
        /// recolor an existing model until the properties are set.
        /// </summary>
        private Color _sourceAreaButtonColor = StylesHelper.GetThemeColor();

        private Color _targetAreaButtonColor = StylesHelper.GetThemeColor();

        public bool IsTorchVisible
        {
            get { return _isTorchVisible; }
            set
            {
                _isTorchVisible = value;
                // Raises the name as a literal string, unlike the nameof calls elsewhere, so
                // renaming the property means changing this text too.
                OnPropertyChanged("IsTorchVisible");
            }
        }

        public bool IsTorchOn
        {
            get { return _isTorchOn; }
            set
            {
                _isTorchOn = value;
                OnPropertyChanged(nameof(IsTorchOn));
            }
        }

        public bool IsManualCountingVisible
        {
            get { return _isManualCountingVisible; }
            set
            {
                _isManualCountingVisible = value;
                OnPropertyChanged(nameof(IsManualCountingVisible));
            }
        }

        public bool IsSourceAreaEnabled
        {
            get => _isSourceAreaEnabled;
            set
            {
                _isSourceAreaEnabled = value;
                OnPropertyChanged(nameof(IsSourceAreaEnabled));
            }
        }

        public bool IsTargetAreaEnabled
        {
            get => _isTargetAreaEnabled;
            set
            {
                _isTargetAreaEnabled = value;
                OnPropertyChanged(nameof(IsTargetAreaEnabled));
            }
        }

        public Color SourceAreaButtonColor
        {
            get => _sourceAreaButtonColor;
            set
            {
                _sourceAreaButtonColor = value;
                OnPropertyChanged(nameof(SourceAreaButtonColor));
            }
        }

        public Color TargetAreaButtonColor
        {
            get => _targetAreaButtonColor;
            set
            {
                _targetAreaButtonColor = value;
                OnPropertyChanged(nameof(TargetAreaButtonColor));
            }
        }

        public ImageSource TorchImage
        {
            get { return _torchImage; }
            set
            {
                _torchImage = value;
                OnPropertyChanged(nameof(TorchImage));
            }
        }
    }
}
