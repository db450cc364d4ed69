/*
 * A cross-platform scan view that exposes the IScanEngine commands but performs none of them
 * itself. Each command is forwarded to a matching Request delegate that other code must assign,
 * and is silently dropped while that delegate is null. Results travel the other way:
 * BarcodeReceived and HasTorchReceived pass values on to the OnBarcodeReceived and
 * OnHasTorchReceived callbacks. The class also picks a Scandit license key from the running app's
 * package name.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using System;
using System.ComponentModel;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Controls.Base
{
  [EditorBrowsable(EditorBrowsableState.Never)]
  public class SoftwareScanViewBase : View, IScanEngine
  {
    private const string DE_SELNOZO_MOBILE_APP_ACCESS = "de.selnozo.mobile.app.access";
    private const string SCANDIT_KEY_MOBILE_APP_ACCESS = "<SCANDIT_LICENSE_KEY_MOBILE_APP>";
    private const string SCANDIT_KEY_MOBILE_APP_ACCESS_IOS = "<SCANDIT_LICENSE_KEY_MOBILE_APP_IOS>";
    private const string SCANDIT_KEY_MOBILE_APP_ACCESS_STAGING = "<SCANDIT_LICENSE_KEY_MOBILE_APP_STAGING>";
    private const string SCANDIT_KEY_MOBILE_APP_ACCESS_DEV = "<SCANDIT_LICENSE_KEY_MOBILE_APP_DEV>";
    private const string MICROBLINK_KEY_MOBILE_APP_ACCESS = "<MICROBLINK_LICENSE_KEY_MOBILE_APP>";
    private const string MICROBLINK_KEY_MOBILE_APP_ACCESS_STAGING = "<MICROBLINK_LICENSE_KEY_MOBILE_APP_STAGING>";
    private const string MICROBLINK_KEY_MOBILE_APP_ACCESS_DEV = "<MICROBLINK_LICENSE_KEY_MOBILE_APP_DEV>";

    private const string DE_SELNOZO_ACCESS_SCANAPP = "de.selnozo.access.scanapp";
    private const string SCANDIT_KEY_ACCESS_SCANAPP = "<SCANDIT_LICENSE_KEY_SCANAPP>";
    private const string SCANDIT_KEY_ACCESS_SCANAPP_IOS_STAGING = "<SCANDIT_LICENSE_KEY_SCANAPP_STAGING>";
    private const string SCANDIT_KEY_ACCESS_SCANAPP_IOS_DEV = "<SCANDIT_LICENSE_KEY_SCANAPP_DEV>";

    /// <summary>
    /// Matches AppInfo.PackageName exactly, case included. Each of the six known package ids maps
    /// to its own key, and any other id, such as a differently suffixed build, falls through to an
    /// empty string.
    /// </summary>
    public static string GetScanditAppKey()
    {
      switch (AppInfo.PackageName)
      {
        case DE_SELNOZO_MOBILE_APP_ACCESS:
          return SCANDIT_KEY_MOBILE_APP_ACCESS;
        case "de.selnozo.mobile.app.access.dev":
          return SCANDIT_KEY_MOBILE_APP_ACCESS_DEV;
        case "de.selnozo.mobile.app.access.staging":
          return SCANDIT_KEY_MOBILE_APP_ACCESS_STAGING;
        case DE_SELNOZO_ACCESS_SCANAPP:
          return SCANDIT_KEY_ACCESS_SCANAPP;
        case "de.selnozo.access.scanapp.dev":
          return SCANDIT_KEY_ACCESS_SCANAPP_IOS_DEV;
        case "de.selnozo.access.scanapp.staging":
          return SCANDIT_KEY_ACCESS_SCANAPP_IOS_STAGING;
      }

      return "";
    }

    /// <summary>
    /// These are public delegate fields rather than events: assigning one replaces any earlier
    /// handler, and a null field turns the matching command into a no-op.
    /// </summary>
    public Action PauseScannerRequest;

    public Action ResumeScannerRequest;

    public Action<bool> ToggleFlashlightRequest;

    public Action ShutDownScannerRequest;

    public Action RestartScannerRequest;

    public Action<ISymbologySettings> SetSymbologiesRequest;

    public Action<bool> TogglePageExitRequest;

    public Action<IBarcodeModel> OnBarcodeReceived { get; set; }

    public Action<bool> OnHasTorchReceived { get; set; }

    /// <summary>
    /// Read from the SettingsService singleton on each access, so it reflects the current setting.
    /// </summary>
    public ISymbologySettings SymbologySettings { get { return Singleton<SettingsService>.Instance.CurrentSymbologySetting; } }

    /// <summary>
    /// Defaults to the shared config-barcode check; callers can assign another predicate.
    /// </summary>
    public Func<string, bool> IsConfigBarcode { get; set; } = barcode => selnozo.access.TransObjects.ConfigBarcodeHandler.CheckConfigBarcode(barcode);

    public ScanEngineType ScanEngineType { get; internal set; }

    public SoftwareScanViewBase()
    {
      Singleton<Logger>.Instance.Info("SoftwareScanView.ctor: launched");
    }

    /// <summary>
    /// Inbound path: the barcode is handed on to OnBarcodeReceived, or dropped if none is set.
    /// </summary>
    public void BarcodeReceived(IBarcodeModel model)
    {
      OnBarcodeReceived?.Invoke(model);
    }

    public void HasTorchReceived(bool value)
    {
      OnHasTorchReceived?.Invoke(value);
    }

    public void InitializeScanner(ISymbologySettings settings)
    {
      SetSymbologies(settings);
    }

    public void SetSymbologies(ISymbologySettings settings)
    {
      // The delegate receives SymbologySettings, read from SettingsService at call time, not the
      // settings argument; InitializeScanner takes the same path.
      SetSymbologiesRequest?.Invoke(SymbologySettings);
    }

    public void PauseScanner()
    {
      PauseScannerRequest?.Invoke();
    }

    public void ResumeScanner()
    {
      ResumeScannerRequest?.Invoke();
    }

    public void ShutDownScanner()
    {
      ShutDownScannerRequest?.Invoke();
    }

    public void RestartScanner()
    {
      RestartScannerRequest?.Invoke();
    }

    public void StartSoftRead()
    {
    }

    public void StopSoftRead()
    {
    }

    public void ToggleFlashlight(bool value)
    {
      ToggleFlashlightRequest?.Invoke(value);
    }

    /// <summary>
    /// A public way to set ScanEngineType, whose own setter is internal; it only records the value.
    /// </summary>
    public void SetEngineType(ScanEngineType scanEngineType)
    {
      ScanEngineType = scanEngineType;
    }
  }
}
