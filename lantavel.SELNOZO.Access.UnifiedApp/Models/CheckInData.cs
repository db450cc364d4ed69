/*
 * Holds a check-in form for binding: a label for each field and button, the entered person and
 * address values, a window title and an error state. Unlike the translated label getters in the
 * other models, these labels are plain settable values that a caller fills in. Every setter except
 * WindowTitle raises a change notification through the inherited OnPropertyChanged. HasErrors and
 * Errors are separate properties with no link between them, so whoever validates the form must set
 * both. ToString flattens everything into one bracketed line for logging.
 */
using System.Collections.Generic;
using System.Linq;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class CheckInData : BindableBase
    {
        #region Backing fields

        /// <summary>
        /// Label texts for the form fields and buttons; all stay null until a caller sets them.
        /// </summary>
        private string _firstNameLabel;
        private string _lastNameLabel;
        private string _eMailLabel;
        private string _phoneNumberLabel;
        private string _postalCodeLabel;
        private string _cityLabel;
        private string _streetAddressLabel;
        private string _countryLabel;
        private string _okButtonLabel;
        private string _cancelButtonLabel;
        /// <summary>
        /// Values entered for the person and address; null until set.
        /// </summary>
        private string _firstName;
        private string _lastName;
        private string _eMail;
        private string _phoneNumber;
        private string _postalCode;
        private string _city;
        private string _streetAddress;
        private string _country;
        private string _windowTitle;
        private bool _hasErrors;
        /// <summary>
        /// Error messages; null by default, which ToString treats as an empty list.
        /// </summary>
        private List<string> _errors;

        #endregion

        #region Labels

        public string FirstNameLabel
        {
            get { return _firstNameLabel; }
            set
            {
                _firstNameLabel = value;
                OnPropertyChanged();
            }
        }

        public string LastNameLabel
        {
            get { return _lastNameLabel; }
            set
            {
                _lastNameLabel = value;
                OnPropertyChanged();
            }
        }

        public string EMailLabel
        {
            get { return _eMailLabel; }
            set
            {
                _eMailLabel = value;
                OnPropertyChanged();
            }
        }

        public string PhoneNumberLabel
        {
            get { return _phoneNumberLabel; }
            set
            {
                _phoneNumberLabel = value;
                OnPropertyChanged();
            }
        }

        public string PostalCodeLabel
        {
            get { return _postalCodeLabel; }
            set
            {
                _postalCodeLabel = value;
                OnPropertyChanged();
            }
        }

        public string CityLabel
        {
            get { return _cityLabel; }
            set
            {
                _cityLabel = value;
                OnPropertyChanged();
            }
        }

        public string StreetAddressLabel
        {
            get { return _streetAddressLabel; }
            set
            {
                _streetAddressLabel = value;
                OnPropertyChanged();
            }
        }

        public string CountryLabel
        {
            get { return _countryLabel; }
            set
            {
                _countryLabel = value;
                OnPropertyChanged();
            }
        }

        public string OkButtonLabel
        {
            get { return _okButtonLabel; }
            set
            {
                _okButtonLabel = value;
                OnPropertyChanged();
            }
        }

        public string CancelButtonLabel
        {
            get { return _cancelButtonLabel; }
            set
            {
                _cancelButtonLabel = value;
                OnPropertyChanged();
            }
        }

        #endregion

        #region Values

        public string FirstName
        {
            get { return _firstName; }
            set
            {
                _firstName = value;
                OnPropertyChanged();
            }
        }

        public string LastName
        {
            get { return _lastName; }
            set
            {
                _lastName = value;
                OnPropertyChanged();
            }
        }

        public string EMail
        {
            get { return _eMail; }
            set
            {
                _eMail = value;
                OnPropertyChanged();
            }
        }

        public string PhoneNumber
        {
            get { return _phoneNumber; }
            set
            {
                _phoneNumber = value;
                OnPropertyChanged();
            }
        }

        public string PostalCode
        {
            get { return _postalCode; }
            set
            {
                _postalCode = value;
                OnPropertyChanged();
            }
        }

        public string City
        {
            get { return _city; }
            set
            {
                _city = value;
                OnPropertyChanged();
            }
        }

        public string StreetAddress
        {
            get { return _streetAddress; }
            set
            {
                _streetAddress = value;
                OnPropertyChanged();
            }
        }

        public string Country
        {
            get { return _country; }
            set
            {
                _country = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// The setter raises no change notification, so a view shows whatever value was set before
        /// it bound.
        /// </summary>
        public string WindowTitle
        {
            get { return _windowTitle; }
            set { _windowTitle = value; }
        }

        public bool HasErrors
        {
            get { return _hasErrors; }
            set
            {
                _hasErrors = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Replacing the list raises a notification; adding to or removing from the current list
        /// does not, because List&lt;string&gt; does not report changes.
        /// </summary>
        public List<string> Errors
        {
            get { return _errors; }
            set
            {
                _errors = value;
                OnPropertyChanged();
            }
        }

        #endregion

        public override string ToString()
        {
            // Pairs each label with its value, so a null label leaves just ": value". Errors are
            // joined by a StringBuilder that adds ", " only when it already has content: ["a","b"]
            // gives "a, b", null gives nothing, and ["", "b"] gives "b" because the empty first
            // entry leaves the builder empty.
            return "CheckInData: " +
                   $"[Window Title: {WindowTitle}]" +
                   $"[{FirstNameLabel}: {FirstName}]" +
                   $"[{LastNameLabel}: {LastName}]" +
                   $"[{EMailLabel}: {EMail}]" +
                   $"[{PhoneNumberLabel}: {PhoneNumber}]" +
                   $"[{PostalCodeLabel}: {PostalCode}]" +
                   $"[{CityLabel}: {City}]" +
                   $"[{StreetAddressLabel}: {StreetAddress}]" +
                   $"[{CountryLabel}: {Country}]" +
                   $"[HasErrors: {HasErrors}]" +
                   $"[Errors: {(Errors ?? new List<string>()).Aggregate(new System.Text.StringBuilder(),(current, next) => current.Append(current.Length == 0 ? "" : ", ").Append(next)) }]";
        }
    }
}
