/*
 * Base model holding an entered PIN and whether the PIN view is shown, both with change
 * notification, plus translated label and button texts. The loading error and loading sync models
 * derive from it.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class PagePINModel : BindableBase
    {
        /// <summary>
        /// The PIN is kept as a string exactly as set; nothing here checks its length or its
        /// characters.
        /// </summary>
        string _PIN;
        bool _IsPinViewVisible;

        public string PIN
        {
            get => _PIN;
            set
            {
                _PIN = value;
                OnPropertyChanged(nameof(PIN));
            }
        }

        public bool IsPinViewVisible
        {
            get => _IsPinViewVisible;
            set
            {
                _IsPinViewVisible = value;
                OnPropertyChanged(nameof(IsPinViewVisible));
            }
        }

        public string PINLabel => "EnterPIN".Translate();

        public string CancelButton => "Cancel".Translate();

        public string OKButton => "OK".Translate();
    }
}
