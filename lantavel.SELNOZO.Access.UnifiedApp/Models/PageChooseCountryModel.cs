/*
 * Supplies a fixed list of country choices with translated names, together with the title and
 * cancel texts for a country picker page.
 */
using System.Collections.ObjectModel;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class PageChooseCountryModel : BindableBase
    {
        private ObservableCollection<SelectCountryModel> _items;

        public ObservableCollection<SelectCountryModel> Items
        {
            get {return _items;}
            set
            {
                _items = value;
                OnPropertyChanged(nameof(Items));
            }
        }

        /// <summary>
        /// Translated and upper-cased on every read.
        /// </summary>
        public string CancelText => "Cancel".Translate().ToUpper();

        public string Title => "ChooseCountry".Translate();

        public PageChooseCountryModel()
        {
            // Builds the seven entries once and translates each country name at construction time,
            // so a later language change does not update these names unless Items is rebuilt. The
            // last entry, keyed "xx", passes null as its third argument and "-" as its fourth,
            // unlike the others.
            Items = new ObservableCollection<SelectCountryModel>
                {
                    new SelectCountryModel("at", "Austria".Translate(), "ic_flag_at", "+43 1 555 00 100"),
                    new SelectCountryModel("dk", "Denmark".Translate(), "ic_flag_dk", "+45 55 50 01 00"),
                    new SelectCountryModel("fi", "Finland".Translate(), "ic_flag_fi", "+358 55 500 0100"),
                    new SelectCountryModel("de", "Germany".Translate(), "ic_flag_de", "+49 (555) 0100 - 100"),
                    new SelectCountryModel("no", "Norway".Translate(), "ic_flag_no", "+47 55 50 01 00"),
                    new SelectCountryModel("se", "Sweden".Translate(), "ic_flag_se", "+46 (0) 555 010 100"),
                    new SelectCountryModel("xx", "Other".Translate(), null, "-"),
                };
        }
    }
}
