/*
 * Tracks one personalization barcode alongside a ticket scan: it parses the personal data, checks
 * it against the settings carried by the ticket's scan result, and turns the outcome into display
 * state and an EnrichmentResult for the scan flow. ParseBarcode is the entry point. It filters the
 * barcode type, parses personalization data, and then either handles the case with no ticket
 * result (instant validation or "scan ticket") or applies the ticket's settings. The private
 * fields hold the parsed data, settings, check result and status between calls, so a
 * personalization scan and a later ticket scan combine. Every change of EnrichmentState recomputes
 * the visibility flags on Model, and Reset clears all of it.
 */
using lantavel.selnozo.access.TransObjects;
using static lantavel.selnozo.access.TransObjects.TransDef;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Models.TicketEnrichments;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage;
using System;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.TicketEnrichments
{
	public class PersonalizationEnrichmentViewModel : BindableBase, Abstractions.ITicketEnrichment
	{
		#region Private Fields

		/// <summary>
		/// Parsed personal data; null until a personalization barcode parses successfully, and
		/// again after Reset.
		/// </summary>
		private PersonalData				_data;
		/// <summary>
		/// Flags taken from the ticket scan result in ApplyTicketSettings; zero (no flags) until a
		/// ticket is scanned or after Reset.
		/// </summary>
		private ePersonalizationSettings	_settings;
		/// <summary>
		/// Outcome recorded by AcceptScan and returned as an int by GetStatus; Reset sets it back
		/// to 0.
		/// </summary>
		private ePersonalizationStatus		_status;
		/// <summary>
		/// Result of the last CheckForErrors run; ParseResult reads it again when translations are
		/// refreshed.
		/// </summary>
		private PersonalizationHelper.PersonalCheckResult _checkResult;
		private TicketEnrichmentState		_enrichmentState;
		#endregion Private Fields

		#region Properties

		public string OriginalString { get; private set; }
		public BarcodeType EnrichmentType => BarcodeType.Personalization;
		public EnrichmentResult EnrichmentResult { get; private set; }
		public TicketEnrichmentState EnrichmentState
		{
			get => _enrichmentState;
			// Every assignment, even of the same value, recomputes the Model visibility flags and
			// raises a change notification for Model.
			protected set
			{
				_enrichmentState = value;
				EnrichmentStateChanged();
			}
		}
		public PersonalizationDto Model { get; set; }

		/// <summary>
		/// The constructor sets only the background colour; the visibility flags stay at their
		/// defaults until EnrichmentState is first assigned.
		/// </summary>
		public PersonalizationEnrichmentViewModel()
		{
			Model 					= new PersonalizationDto();
			Model.ResultBgColor 	= StylesHelper.GetInfoColor();
		}

		/// <summary>
		/// Returns false only for a ticket or a personalization barcode. Any other type returns
		/// true, so ParseBarcode stops there. The wrong-data warning is shown only when
		/// personalization is required and the scanned type is not itself required.
		/// </summary>
		private bool IsWrongBarcode(BarcodeType barcodeType)
		{
			if (barcodeType == BarcodeType.Ticket || barcodeType == EnrichmentType)
				return false;
			var isOwnTypeRequired = TicketEnrichmentViewModel.RequredEnrichments.Contains(EnrichmentType);
			var isScannedTypeRequired = TicketEnrichmentViewModel.RequredEnrichments.Contains(barcodeType);

			if (isOwnTypeRequired && !isScannedTypeRequired)
			{
				ShowEnrichmentWrong();
				return true;
			}

			return true;
		}

		/// <summary>
		/// Leaves the state untouched for non-personalization types, so a ticket scan keeps earlier
		/// parsed data. Rescanning the same string after a successful parse is also skipped.
		/// Exceptions are logged and rethrown wrapped with the method name.
		/// </summary>
		private void ParseData(string barcode, BarcodeType barcodeType)
		{
			try
			{
				if (OriginalString == barcode && _data != null)
					return;
				if (barcodeType != BarcodeType.Personalization)
					return;

				Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.ParseData");
				OriginalString		= barcode;
				_data				= PersonalizationHelper.ParsePersonalizationBarcode(OriginalString);

				// A failed parse leaves OriginalString set but _data null, so the same barcode
				// scanned again will be parsed again.
				if (_data == null)
					return;
				ApplyData();
			}
			catch (Exception ex)
			{
				Singleton<Logger>.Instance.Error("PersonalizationEnrichmentViewModel.ParseData - Error: " + ex.Message);
				throw new Exception("PersonalizationEnrichmentViewModel.ParseData: " + ex.Message, ex);
			}
		}

		/// <summary>
		/// Returns false when a ticket scan result is present, which lets ParseBarcode go on to
		/// ApplyTicketSettings. With no scan result it always returns true. It either applies
		/// instant validation or, failing that, shows the "data present, scan ticket" state.
		/// </summary>
		private bool DomainSettingsApplied(ClientSession.ScanResult scanResult)
		{
			try
			{
				if (scanResult != null)
					return false;
				Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.ApplyDomainSettings");

				if (InstantValidateSettingsApplied())
					return true;

				ShowTicketMissing();

				return true;
			}
			catch (Exception ex)
			{
				Singleton<Logger>.Instance.Error("PersonalizationEnrichmentViewModel.ApplyDomainSettings - Error: " + ex.Message);
				throw new Exception("PersonalizationEnrichmentViewModel.ApplyDomainSettings: " + ex.Message, ex);
			}
		}

		/// <summary>
		/// Both conditions must hold. When they do, the state becomes CountingBarcode with
		/// NoErrors, and no data check or confirmation is shown.
		/// </summary>
		private bool InstantValidateSettingsApplied()
		{
			try
			{
				// Instant validation applies only if this type is in the instant list and the
				// terminal does not have the DoNotRequireOnSitePersonalization flag.
				if (!SettingsService.ValidateInstantlyList.Contains(EnrichmentType))
					return false;
				if (SettingsService.TerminalConfigHasFlag(eTerminalConfigFlags.DoNotRequireOnSitePersonalization))
					return false;

				Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.InstantValidateSettingsApplied");
				EnrichmentState  = TicketEnrichmentState.CountingBarcode;
				EnrichmentResult = EnrichmentResult.NoErrors;
				return true;
			}
			catch (Exception ex)
			{
				Singleton<Logger>.Instance.Error("GreenPassEnrichmentViewModel.InstantValidateSettingsApplied - Error: " + ex.Message);
				throw new Exception("GreenPassEnrichmentViewModel.ApplyInstantValidateSettings: " + ex.Message, ex);
			}
		}

		/// <summary>
		/// Nothing happens without a scan result. When personalization is required, a missing parse
		/// shows "please scan data" and a present one is checked and confirmed. When
		/// personalization is not required, everything is reset.
		/// </summary>
		private void ApplyTicketSettings(ClientSession.ScanResult scanResult)
		{
			try
			{
				if (scanResult == null)
					return;
				Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.ApplyTicketSettings");

				_settings = scanResult.PersonalizationSettings;

				if (TicketEnrichmentViewModel.RequredEnrichments.Contains(EnrichmentType) && _data == null)
				{
					ShowEnrichmentMissing();
					return;
				}
				else if (TicketEnrichmentViewModel.RequredEnrichments.Contains(EnrichmentType) && _data != null)
				{
					// CheckForErrors must run first because SetResultState, called from
					// ShowEnrichmentConfirmation, reads Model.HasErrors to choose the
					// EnrichmentResult.
					CheckForErrors();
					ShowEnrichmentConfirmation();
					return;
				}

				Reset();
			}
			catch (Exception ex)
			{
				Singleton<Logger>.Instance.Error("PersonalizationEnrichmentViewModel.ApplyTicketSettings - Error: " + ex.Message);
				throw new Exception("PersonalizationEnrichmentViewModel.ApplyTicketSettings: " + ex.Message, ex);
			}
		}

		/// <summary>
		/// Does nothing when OriginalString is empty, as it is after Reset. In that case
		/// _checkResult and the error display keep their previous values.
		/// </summary>
		private void CheckForErrors()
		{
			try
			{
				if (string.IsNullOrEmpty(OriginalString))
					return;
				Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.CheckForErrors");

				var res = PersonalizationHelper.CheckPersonalData(_data, _settings);
				_checkResult = CheckPhoneSignature(res);
				ParseResult();
			}
			catch (Exception ex)
			{
				Singleton<Logger>.Instance.Error("PersonalizationEnrichmentViewModel.CheckForErrors - Error: " + ex.Message);
				throw new Exception("PersonalizationEnrichmentViewModel.CheckForErrors: " + ex.Message, ex);
			}
		}

		/// <summary>
		/// Downgrades the helper's result to InvalidPhoneSignature only when all of these hold: the
		/// signed phone is required, a signature is present, the session rejects it, and the result
		/// is not already MissingFields. An empty signature therefore leaves the result as the
		/// helper returned it.
		/// </summary>
		private PersonalizationHelper.PersonalCheckResult CheckPhoneSignature(PersonalizationHelper.PersonalCheckResult result)
		{
			try
			{
				Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.CheckPhoneSignature");

				if (!HasFlag(_settings, ePersonalizationSettings.SignedPhone_Necessary))
					return result;
				if (string.IsNullOrEmpty(_data.PhoneSignature))
					return result;
				if (Singleton<SessionService>.Instance.Session.CheckPhoneNumberSignature(_data))
					return result;
				if (result.BaseResult == PersonalizationHelper.ePersonalCheckResult.MissingFields)
					return result;

				result.BaseResult = PersonalizationHelper.ePersonalCheckResult.InvalidPhoneSignature;
				return result;
			}
			catch (Exception ex)
			{
				Singleton<Logger>.Instance.Error("PersonalizationEnrichmentViewModel.CheckPhoneSignature - Error: " + ex.Message);
				throw new Exception("PersonalizationEnrichmentViewModel.CheckPhoneSignature: " + ex.Message, ex);
			}
		}

		/// <summary>
		/// Maps the check result onto Model.HasErrors and the error texts. Unset counts as an
		/// error, while Valid and any unlisted value do not. RefreshTranslations calls this again,
		/// so it must stay free of side effects beyond Model.
		/// </summary>
		private void ParseResult()
		{
			if (_checkResult == null)
				return;
			Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.ParseResult");

			switch (_checkResult.BaseResult)
			{
				case PersonalizationHelper.ePersonalCheckResult.Unset:
					Model.HasErrors = true;
					break;
				case PersonalizationHelper.ePersonalCheckResult.Valid:
					Model.HasErrors = false;
					// For a valid result with a required signed phone, the signature info text is
					// cleared to null.
					if (HasFlag(_settings, ePersonalizationSettings.SignedPhone_Necessary))
						Model.PhoneSignatureInfo = null;
					break;
				case PersonalizationHelper.ePersonalCheckResult.MissingFields:
					Model.HasErrors = true;
					SetErrorMessages(_checkResult.MissingFields);
					break;
				case PersonalizationHelper.ePersonalCheckResult.InvalidPhoneSignature:
					Model.HasErrors = true;
					Model.PhoneSignatureError = Model.PhoneSignatureErrorLabel;
					break;
				default:
					Model.HasErrors = false;
					break;
			}
		}

		/// <summary>
		/// With delete set, every field is blanked instead of copied. The method does nothing when
		/// no data is parsed, even for a delete.
		/// </summary>
		private void ApplyData(bool delete = false)
		{
			if (_data == null)
				return;
			Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.ApplyData");

			Model.FirstName		= delete ? "" : _data.FirstName;
			Model.LastName		= delete ? "" : _data.LastName;
			Model.EMail			= delete ? "" : _data.EMail;
			Model.Street		= delete ? "" : _data.Street;
			Model.Phone			= delete ? "" : _data.Phone;
			Model.CountryCode	= delete ? "" : _data.CountryCode;
			Model.City			= delete ? "" : _data.City;
			Model.ZIP			= delete ? "" : _data.ZIP;
		}

		#endregion

		#region ITicketEnrichment implementation

		/// <summary>
		/// Order matters here: type filter, then parse, then either the no-ticket path or the
		/// ticket-settings path. A personalization scan without a ticket therefore stops in
		/// DomainSettingsApplied, and a later ticket scan reuses the stored _data.
		/// </summary>
		public void ParseBarcode(ClientSession.ScanResult scanResult, string barcode, BarcodeType barcodeType)
		{
			try
			{
				Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.ParseBarcode");

				if (IsWrongBarcode(barcodeType))
					return;

				if (barcodeType != BarcodeType.Ticket && barcodeType != EnrichmentType)
					return;

				ParseData(barcode, barcodeType);

				if (DomainSettingsApplied(scanResult))
					return;

				ApplyTicketSettings(scanResult);
			}
			catch (Exception ex)
			{
				Singleton<Logger>.Instance.Error("PersonalizationEnrichmentViewModel.ParseData - Error: " + ex.Message);
				throw new Exception("PersonalizationEnrichmentViewModel.ParseData: " + ex.Message, ex);
			}
		}

		public object GetData()
		{
			return _data;
		}

		public ImageSource GetImage()
		{
			return Model.Image;
		}

		public int GetStatus()
		{
			return (int)_status;
		}

		public void SetImage(ImageSource image)
		{
			Singleton<Logger>.Instance.Info($"PersonalizationEnrichmentViewModel.SetImage: {image}");
			Model.Image = image;
			Model.IsImageVisible = image != null;
		}

		public bool IsType(BarcodeType barcodeType)
		{
			return barcodeType == EnrichmentType;
		}

		/// <summary>
		/// Must run after the check so Model.HasErrors reflects the current data.
		/// </summary>
		public void AcceptScan()
		{
			Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.AcceptScan");

			if (_data == null)
			{
				// The status is OnSiteDataCaptureOverridden when no data was parsed,
				// OnSiteIncompleteDataOverridden when the last check found errors, and OnSitePersonalized otherwise.
				_status = ePersonalizationStatus.OnSiteDataCaptureOverridden;
				return;
			}

			_status = (Model.HasErrors)
				? ePersonalizationStatus.OnSiteIncompleteDataOverridden
				: ePersonalizationStatus.OnSitePersonalized;
		}

		/// <summary>
		/// Model is replaced before EnrichmentState is assigned. As a result, the setter writes the
		/// colour and NotSet visibility flags (all false) onto the new Model rather than the
		/// discarded one.
		/// </summary>
		public void Reset()
		{
			try
			{
				Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.Reset");

				Model 					= new PersonalizationDto();
				_data 					= null;
				_settings				= 0;
				_status					= 0;
				EnrichmentState 		= TicketEnrichmentState.NotSet;
				EnrichmentResult 		= EnrichmentResult.NoErrors;
				OriginalString			= "";
			}
			catch (Exception ex)
			{
				Singleton<Logger>.Instance.Error("PersonalizationEnrichmentViewModel.Reset - Error: " + ex.Message);
				throw new Exception("PersonalizationEnrichmentViewModel.Reset: " + ex.Message, ex);
			}
		}

		public void RefreshTranslations()
		{
			try
			{
				Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.RefreshTranslations");
				Model.RefreshTranslations();
				// Result is reassigned from Model's text properties after they are refreshed, but
				// only for the three states that display such a text. Other states keep their
				// current Result.
				switch (EnrichmentState)
				{
					case TicketEnrichmentState.EnrichmentMissing:
						Model.Result = Model.PleaseScanData;
						break;
					case TicketEnrichmentState.EnrichmentWrong:
						Model.Result = Model.WrongDataWarning;
						break;
					case TicketEnrichmentState.TicketMissing:
						Model.Result = Model.DataPresent + Environment.NewLine + Model.PleaseScanTicket;
						break;
				}

				ParseResult();
			}
			catch (Exception ex)
			{
				Singleton<Logger>.Instance.Error("PersonalizationEnrichmentViewModel.RefreshTranslations - Error: " + ex.Message);
				throw new Exception("PersonalizationEnrichmentViewModel.RefreshTranslations: " + ex.Message, ex);
			}
		}
		#endregion

		#region UI

		/// <summary>
		/// Each Show method sets Result text where needed, then the state (which updates
		/// visibility), then the EnrichmentResult through SetResultState.
		/// </summary>
		private void ShowEnrichmentMissing()
		{
			Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.SetEnrichmentMissing");
			Model.Result 	= Model.PleaseScanData;
			EnrichmentState	= TicketEnrichmentState.EnrichmentMissing;
			SetResultState();
		}

		private void ShowEnrichmentConfirmation(bool isInstantValidate = false)
		{
			Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.SetEnrichmentConfirmation");
			EnrichmentState = TicketEnrichmentState.ConfirmationVisible;
			SetResultState(isInstantValidate);
		}

		private void ShowEnrichmentWrong()
		{
			Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.IsEnrichmentWrong");
			Model.Result 	= Model.WrongDataWarning;
			EnrichmentState = TicketEnrichmentState.EnrichmentWrong;
			SetResultState();
		}

		private void ShowTicketMissing()
		{
			Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.SetTicketMissing");
			Model.Result	= Model.DataPresent + Environment.NewLine + Model.PleaseScanTicket;
			EnrichmentState = TicketEnrichmentState.TicketMissing;
			SetResultState();
		}

		/// <summary>
		/// Example: data parsed, no errors and state ConfirmationVisible gives Reset, or
		/// InstantValidateOk when isInstantValidate is set. If there are errors and
		/// isInstantValidate is not set, the SecuMayOverrideIncompleteData flag chooses between
		/// CanOverride and DisableContinue.
		/// </summary>
		private void SetResultState(bool isInstantValidate = false)
		{
			Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.SetResultState");

			// Without data, the SecuMayOverrideDataCapture setting alone decides whether the operator may override
			// or is blocked.
			if (_data == null)
			{
				if (HasFlag(_settings, ePersonalizationSettings.SecuMayOverrideDataCapture))
				{
					EnrichmentResult = EnrichmentResult.CanOverride;
					return;
				}
				EnrichmentResult = EnrichmentResult.DisableContinue;
				return;
			}

			// Required-field markers are applied only when data exists, so the no-data branch
			// above never marks fields.
			ApplyDisplayedFields();

			if (!Model.HasErrors && EnrichmentState == TicketEnrichmentState.ConfirmationVisible)
			{
				EnrichmentResult = isInstantValidate
					? EnrichmentResult.InstantValidateOk
					: EnrichmentResult.Reset;
				return;
			}

			if (isInstantValidate)
			{
				EnrichmentResult = EnrichmentResult.InstantValidate;
				return;
			}

			// The SecuMayOverrideIncompleteData setting lets the operator continue despite errors. Without it,
			// continuing is disabled.
			if (HasFlag(_settings, ePersonalizationSettings.SecuMayOverrideIncompleteData))
			{
				EnrichmentResult = EnrichmentResult.CanOverride;
				return;
			}
			EnrichmentResult = EnrichmentResult.DisableContinue;
		}

		/// <summary>
		/// Only ever sets markers to true. A marker set for one ticket stays set until Model is
		/// replaced, as Reset does.
		/// </summary>
		private void ApplyDisplayedFields()
		{
			if (HasFlag(_settings, ePersonalizationSettings.FirstName_Necessary))
				Model.IsFirstNameNecessary = true;

			if (HasFlag(_settings, ePersonalizationSettings.LastName_Necessary))
				Model.IsLastNameNecessary = true;

			if (HasFlag(_settings, ePersonalizationSettings.EMail_Necessary))
				Model.IsEMailNecessary = true;

			if (HasFlag(_settings, ePersonalizationSettings.Phone_Necessary))
				Model.IsPhoneNecessary = true;

			if (HasFlag(_settings, ePersonalizationSettings.SignedPhone_Necessary))
				Model.IsPhoneSignatureNecessary = true;

			if (HasFlag(_settings, ePersonalizationSettings.Street_Necessary))
				Model.IsStreetNecessary = true;

			if (HasFlag(_settings, ePersonalizationSettings.ZIP_Necessary))
				Model.IsZIPNecessary = true;

			if (HasFlag(_settings, ePersonalizationSettings.City_Necessary))
				Model.IsCityNecessary = true;

			if (HasFlag(_settings, ePersonalizationSettings.Country_Necessary))
				Model.IsCountryCodeNecessary = true;
		}

		private void ClearErrorMessages()
		{
			Model.FirstNameError        = "";
			Model.LastNameError         = "";
			Model.EMailError            = "";
			Model.StreetError           = "";
			Model.PhoneError            = "";
			Model.ZIPError              = "";
			Model.CityError             = "";
			Model.CountryCodeError      = "";
			Model.PhoneSignatureError   = "";
			Model.PhoneSignatureInfo    = "";
		}

		/// <summary>
		/// All texts are first cleared to empty strings. Each missing field then gets null instead,
		/// except the signed phone, which gets the PhoneSignatureMissing text.
		/// </summary>
		private void SetErrorMessages(ePersonalizationSettings missingFields)
		{
			Singleton<Logger>.Instance.Info("PersonalizationEnrichmentViewModel.SetErrorMessages");
			ClearErrorMessages();

			if (HasFlag(missingFields, ePersonalizationSettings.FirstName_Necessary))
				Model.FirstNameError = null;

			if (HasFlag(missingFields, ePersonalizationSettings.LastName_Necessary))
				Model.LastNameError = null;

			if (HasFlag(missingFields, ePersonalizationSettings.EMail_Necessary))
				Model.EMailError = null;

			if (HasFlag(missingFields, ePersonalizationSettings.Street_Necessary))
				Model.StreetError = null;

			if (HasFlag(missingFields, ePersonalizationSettings.Phone_Necessary))
				Model.PhoneError = null;

			if (HasFlag(missingFields, ePersonalizationSettings.ZIP_Necessary))
				Model.ZIPError = null;

			if (HasFlag(missingFields, ePersonalizationSettings.City_Necessary))
				Model.CityError = null;

			if (HasFlag(missingFields, ePersonalizationSettings.Country_Necessary))
				Model.CountryCodeError = null;

			if (HasFlag(missingFields, ePersonalizationSettings.SignedPhone_Necessary))
				Model.PhoneSignatureError = Model.PhoneSignatureMissing;
		}

		/// <summary>
		/// True when the two values share any set bit. For example, settings holding
		/// EMail_Necessary and Phone_Necessary tested against EMail_Necessary give a non-zero AND,
		/// so the result is true.
		/// </summary>
		private bool HasFlag(ePersonalizationSettings missings, ePersonalizationSettings flag)
		{
			return (missings & flag) > 0;
		}

		/// <summary>
		/// Example: TicketMissing gives info colour with the ticket-missing panel, the result, the
		/// result icon and the enrichment all visible. ConfirmationVisible hides the result but
		/// keeps the enrichment visible. NotSet hides everything.
		/// </summary>
		private void EnrichmentStateChanged()
		{
			Model.ResultBgColor 				= EnrichmentState == TicketEnrichmentState.EnrichmentWrong
				? StylesHelper.GetWarningColor()
				: StylesHelper.GetInfoColor();
			Model.IsConfirmationVisible 		= EnrichmentState == TicketEnrichmentState.ConfirmationVisible;
			Model.IsTicketMissingVisible 		= EnrichmentState == TicketEnrichmentState.TicketMissing;
			Model.IsEnrichmentMissingVisible 	= EnrichmentState == TicketEnrichmentState.EnrichmentMissing;
			Model.IsWarningVisible				= EnrichmentState == TicketEnrichmentState.EnrichmentWrong;
			Model.IsResultVisible 				= !Model.IsConfirmationVisible && EnrichmentState != TicketEnrichmentState.NotSet;
			Model.IsResultIconVisible			= Model.IsTicketMissingVisible;
			Model.IsEnrichmentVisible 			= Model.IsResultVisible || Model.IsConfirmationVisible;

			OnPropertyChanged("Model");
		}
		#endregion
	}
}
