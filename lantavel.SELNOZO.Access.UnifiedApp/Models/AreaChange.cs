/*
 * Wraps a session area change for a selectable list entry. Each change to the selection flag
 * recalculates the icon, font and colour shown for the entry, while the parameterless constructor
 * sets only a default icon and font. The data constructor copies the session area change,
 * restricting reversion to one flag, and styles the entry from its default flag.
 */
using Xamarin.Forms;

using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;

using ClientSession = lantavel.selnozo.access.TransObjects.ClientSession;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class AreaChange : BindableBase
    {
        private ClientSession.AreaChange _sessionAreaChange;

        private bool _isSelected;
        private Xamarin.Forms.Color _selectedFontColor;
        private string _selectedFont;
        private string _selectedIcon;

        public ClientSession.AreaChange SessionAreaChange
        {
            get { return _sessionAreaChange; }
            set { _sessionAreaChange = value; OnPropertyChanged(nameof(SessionAreaChange)); }
        }

        public bool IsSelected
        {
            get { return _isSelected; }
            set
            {
                _isSelected = value;
                OnPropertyChanged(nameof(IsSelected));
                ChangeLabel(value);
            }
        }
        public Color SelectedFontColor
        {
            get { return _selectedFontColor; }
            set { _selectedFontColor = value; OnPropertyChanged(nameof(SelectedFontColor)); }
        }
        public string SelectedFont
        {
            get { return _selectedFont; }
            set { _selectedFont = value; OnPropertyChanged(nameof(SelectedFont)); }
        }

        public string SelectedIcon
        {
            get { return _selectedIcon; }
            set { _selectedIcon = value; OnPropertyChanged(nameof(SelectedIcon)); }
        }

        /// <summary>
        /// Leaves SessionAreaChange null and sets no font colour, so AreachangeIDProperty cannot be
        /// read on an instance built this way.
        /// </summary>
        public AreaChange()
        {
            SelectedIcon = "f058";
            SelectedFont = StylesHelper.GetFontAwesomeDefault();
        }

        /// <summary>
        /// Copies the fields into a new object so later edits do not reach the caller's instance.
        /// MayBeReverted keeps its source value only when isReverted is true and is false
        /// otherwise.
        /// </summary>
        public AreaChange(ClientSession.AreaChange areaChange, bool isReverted)
        {
            SessionAreaChange = new ClientSession.AreaChange()
            {
                AreachangeID = areaChange.AreachangeID,
                DirectedEntryAreaID = areaChange.DirectedEntryAreaID,
                IsDefault = areaChange.IsDefault,
                MayBeReverted = isReverted ? areaChange.MayBeReverted : false,
                SourceAreaID = areaChange.SourceAreaID,
                SourceAreaName = areaChange.SourceAreaName,
                TargetAreaID = areaChange.TargetAreaID,
                TargetAreaName = areaChange.TargetAreaName
            };

            // Styles the entry as selected when it is the default, but leaves IsSelected false, so
            // the appearance and the flag can differ until IsSelected is first assigned.
            ChangeLabel(areaChange.IsDefault);
        }

        /// <summary>
        /// Reads through SessionAreaChange and throws when that property is null.
        /// </summary>
        public int AreachangeIDProperty
        {
            get { return SessionAreaChange.AreachangeID; }
        }

        /// <summary>
        /// Every call switches to the duotone font, even for the unselected style. The selected
        /// state gets the first icon code and the theme colour, and the unselected state gets the
        /// second icon code and a medium-light text colour.
        /// </summary>
        private void ChangeLabel(bool value)
        {
            SelectedIcon = value ? "f058" : "f111";
            SelectedFont = StylesHelper.GetFontAwesomeDuotone();
            SelectedFontColor = value ? StylesHelper.GetThemeColor() : StylesHelper.GetTextMediumLightColor();

        }
    }
}
