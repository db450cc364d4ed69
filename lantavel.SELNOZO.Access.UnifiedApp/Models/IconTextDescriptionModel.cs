/*
 * Holds the icon, texts, state flags and Permission value for one permission entry. Each setter
 * passes its own property name to BindableBase.OnPropertyChanged, and ToString writes all the
 * values into one string.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using Plugin.Permissions.Abstractions;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    /// <summary>
    /// Every setter calls OnPropertyChanged on each assignment, even when the value is unchanged.
    /// No property is derived from another, so IsGranted and IsGrantedShown must be set separately.
    /// </summary>
    public class IconTextDescriptionModel : BindableBase
    {
        public string Icon
        {
            get
            {
                return _icon;
            }
            set
            {
                _icon = value;
                OnPropertyChanged(nameof(Icon));
            }
        }
        public string TitleText
        {
            get
            {
                return _titleText;
            }
            set
            {
                _titleText = value;
                OnPropertyChanged(nameof(TitleText));
            }
        }
        public string DescriptionText
        {
            get
            {
                return _descriptionText;
            }
            set
            {
                _descriptionText = value;
                OnPropertyChanged(nameof(DescriptionText));
            }
        }
        public bool IsShown
        {
            get
            {
                return _isShown;
            }
            set
            {
                _isShown = value;
                OnPropertyChanged(nameof(IsShown));
            }
        }
        public bool IsGranted
        {
            get
            {
                return _isGranted;
            }
            set
            {
                _isGranted = value;
                OnPropertyChanged(nameof(IsGranted));
            }
        }
        public bool IsGrantedShown
        {
            get
            {
                return _isGrantedShown;
            }
            set
            {
                _isGrantedShown = value;
                OnPropertyChanged(nameof(IsGrantedShown));
            }
        }
        /// <summary>
        /// The Permission enum from Plugin.Permissions.Abstractions that this entry stands for.
        /// </summary>
        public Permission Permission
        {
            get
            {
                return _permission;
            }
            set
            {
                _permission = value;
                OnPropertyChanged(nameof(Permission));
            }
        }
        private string _icon;
        private string _titleText;
        private string _descriptionText;
        private bool _isShown;
        private bool _isGranted;
        private bool _isGrantedShown;
        private Permission _permission;

        /// <summary>
        /// For example, with Permission Camera, Icon "cam", TitleText "Camera", a null
        /// DescriptionText and all flags false, this gives "IconTextDescriptionModel:
        /// [Permission:Camera][Icon:cam][TitleText:Camera][DescriptionText:''][IsShown:'False'][IsGranted:'False'][IsGrantedShown:'False']".
        /// A null prints as empty.
        /// </summary>
        public override string ToString()
        {
            return "IconTextDescriptionModel: " +
                   string.Format("[{0}:{1}]", nameof(Permission), Permission) +
                   $"[Icon:{Icon}][TitleText:{TitleText}][DescriptionText:'{DescriptionText}']" +
                   string.Format("[{0}:'{1}']", nameof(IsShown), IsShown) +
                   string.Format("[{0}:'{1}']", nameof(IsGranted), IsGranted) +
                   string.Format("[{0}:'{1}']", nameof(IsGrantedShown), IsGrantedShown);
        }
    }
}
