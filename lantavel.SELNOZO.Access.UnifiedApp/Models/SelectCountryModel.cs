/*
 * Holds the selected country entry for a picker: an index text, a title, a flag image and a phone
 * text, each raising a change notification when set. The four-argument constructor fills the
 * backing fields directly, so no notifications fire while it builds the entry. ToString lists all
 * four values.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;

using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class SelectCountryModel : BindableBase
    {
        private string _selectedItemIndex;

        private ImageSource _selectedItemFlag;

        private string _selectedItemTitle;

        private string _selectedItemPhone;

        public string SelectedItemIndex
        {
            get { return _selectedItemIndex; }
            set
            {
                _selectedItemIndex = value;
                OnPropertyChanged(nameof(SelectedItemIndex));
            }
        }

        public ImageSource SelectedItemFlag
        {
            get { return _selectedItemFlag; }
            set
            {
                _selectedItemFlag = value;
                OnPropertyChanged(nameof(SelectedItemFlag));
            }
        }

        public string SelectedItemTitle
        {
            get { return _selectedItemTitle; }
            set
            {
                _selectedItemTitle = value;
                OnPropertyChanged(nameof(SelectedItemTitle));
            }
        }

        public string SelectedItemPhone
        {
            get { return _selectedItemPhone; }
            set
            {
                _selectedItemPhone = value;
                OnPropertyChanged(nameof(SelectedItemPhone));
            }
        }

        public SelectCountryModel()
        {

        }

        /// <summary>
        /// A null or empty flag leaves SelectedItemFlag null. Any other value is treated as a file
        /// path and loaded with ImageSource.FromFile, so passing a flag file name yields an image.
        /// </summary>
        public SelectCountryModel(string index, string title, string flag, string phone)
        {
            this._selectedItemIndex = index;
            this._selectedItemTitle = title;
            if (string.IsNullOrEmpty(flag))
            {
                this._selectedItemFlag = null;
            }
            else
            {
                this._selectedItemFlag = ImageSource.FromFile(flag);
            }
            this._selectedItemPhone = phone;
        }


        public override string ToString()
        {
            // The flag is written through the image source's own ToString, and any null value
            // prints as empty quotes.
            return "SelectCountryModel \r\n" +
                   "\t{\r\n" +
                   $"\t\tSelectedItemIndex: '{_selectedItemIndex}'\r\n" +
                   $"\t\tSelectedItemTitle: '{_selectedItemTitle}'\r\n" +
                   $"\t\tSelectedItemFlag: '{_selectedItemFlag}'\r\n" +
                   $"\t\tSelectedItemPhone: '{_selectedItemPhone}'\r\n" +
                   "\t}";
        }
    }
}
