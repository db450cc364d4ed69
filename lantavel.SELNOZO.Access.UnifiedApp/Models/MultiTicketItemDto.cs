/*
 * Holds one ticket row for a multi-ticket selection list: the ticket's permission, its ticket data
 * string, check and enable state, two display colors and an icon, each raising a change
 * notification through BindableBase when set. The parameterless constructor builds an item with a
 * preset look and an empty permission. The three-argument constructor wraps an existing permission
 * and derives both flags from the scan outcome.
 */
using static lantavel.selnozo.access.TransObjects.ClientSession;
using Xamarin.Forms;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class MultiTicketItemDto : BindableBase
    {
        private string _ticketData;
        private bool _isEnabled;
        private bool _isChecked;
        private int _index;
        private Color _selectedFontColor;
        private Color _ticketBgColor = Color.White;
        private string _selectedIcon;

        public MultiTicketItemDto()
        {
            // The icon and a light text color are set here, and the background is StylesHelper's
            // disabled result color with its alpha scaled by 0.2, so an alpha of 1.0 becomes 0.2.
            // TicketPermission gets a fresh object, so it is not null on this path.
            SelectedIcon = "f111";
            SelectedFontColor = StylesHelper.GetTextLightColor();
            TicketBgColor = StylesHelper.GetResutDisabledColor().MultiplyAlpha(0.2);

            TicketPermission = new SharedMediumPermission();
        }

        public MultiTicketItemDto(SharedMediumPermission originalSmp, string ticketData, bool isScanOk)
        {
            // Only the data members are set here: the icon stays null, the font color keeps its
            // default value and the background keeps the White from the field initializer.
            // IsChecked and IsEnabled both copy isScanOk, so a failed scan gives an item that
            // starts unchecked and disabled.
            TicketPermission = originalSmp;
            TicketData = ticketData;
            IsChecked = isScanOk;
            IsEnabled = isScanOk;
        }

        /// <summary>
        /// Plain auto-property: replacing it raises no change notification, unlike the other
        /// properties.
        /// </summary>
        public SharedMediumPermission TicketPermission { get; set; }

        public string TicketData
        {
            get => _ticketData;
            set
            {
                _ticketData = value;
                OnPropertyChanged(nameof(TicketData));
            }
        }

        public bool IsEnabled
        {
            get => _isEnabled;
            set
            {
                _isEnabled = value;
                OnPropertyChanged(nameof(IsEnabled));
            }
        }

        public bool IsChecked
        {
            get => _isChecked;
            set
            {
                _isChecked = value;
                OnPropertyChanged(nameof(IsChecked));
            }
        }

        public int Index
        {
            get => _index;
            set
            {
                _index = value;
                OnPropertyChanged(nameof(Index));
            }
        }

        public Color SelectedFontColor
        {
            get => _selectedFontColor;
            set
            {
                _selectedFontColor = value;
                OnPropertyChanged(nameof(SelectedFontColor));
            }
        }

        public Color TicketBgColor
        {
            get => _ticketBgColor;
            set
            {
                _ticketBgColor = value;
                OnPropertyChanged(nameof(TicketBgColor));
            }
        }

        public string SelectedIcon
        {
            get => _selectedIcon;
            set
            {
                _selectedIcon = value;
                OnPropertyChanged(nameof(SelectedIcon));
            }
        }
    }
}
