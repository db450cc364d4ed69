/*
 * Picks one hardware barcode engine when the object is constructed and hides which one behind the
 * IScanEngine interface. The constructor tries Zebra first, then Chainway, then a USB scanner, and
 * stops at the first one that gets assigned. Each later IScanEngine call is passed on to that
 * engine. If no engine was picked, those calls do nothing and ScanEngineType is left unset or set
 * to Default. Scanned barcodes come back through BarcodeReceived and go out to whoever set
 * OnBarcodeReceived.
 */
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Droid.Scanners.Hardware;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using Xamarin.Essentials;

[assembly: Xamarin.Forms.Dependency(typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.Hardware.HardwareScanner))]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Hardware
{
	class HardwareScanner : Java.Lang.Object, IScanEngine
	{
		private Action<IBarcodeModel> _onBarcodeReceived;
		/// <summary>
		/// The chosen engine, or null when no probe succeeded; every forwarding method below checks
		/// for null.
		/// </summary>
		private IScanEngine _scanner;
		
		public Action<IBarcodeModel> OnBarcodeReceived { 
			get => _onBarcodeReceived;
			set => _onBarcodeReceived = value;
		}
		public Action<bool> OnHasTorchReceived { get; set; }
		public Func<string,bool> IsConfigBarcode { get; set; }
		public ScanEngineType ScanEngineType { get; private set; }
		
		public HardwareScanner()
		{
			// Order sets priority: each later probe runs only while _scanner is still null.
			TryLoadingZebra();

			if (_scanner == null)
				TryLoadingChainway();

            if (_scanner == null)
				TryLoadingUSBScanner();
        }

		private void TryLoadingZebra()
		{
			try
			{
				// If this constructor throws, the assignment never happens and _scanner stays
				// null, so the Chainway probe still runs.
				_scanner = new ZebraScanner();
				ScanEngineType = _scanner.ScanEngineType;
				_scanner.OnBarcodeReceived = BarcodeReceived;
				OnHasTorchReceived?.Invoke(false);
			}
			catch
			{
				ScanEngineType = ScanEngineType.Default;
			}
		}
		
		private void TryLoadingChainway()
		{
			try
			{
				// Chainway is tried only on devices whose reported manufacturer matches, ignoring
				// case.
				if (string.Equals(DeviceInfo.Manufacturer, "CHAINWAY", StringComparison.OrdinalIgnoreCase))
				{
					_scanner = new ChainwayScanner();
					ScanEngineType = _scanner.ScanEngineType;
					_scanner.OnBarcodeReceived = BarcodeReceived;
					OnHasTorchReceived?.Invoke(false);
				}
			}
			catch
			{
				ScanEngineType = ScanEngineType.Default;
			}
		}

		private void TryLoadingUSBScanner()
		{
			try
			{
				var config = MainActivity.Instance.Resources.Configuration;

                // A USB scanner is assumed when Android reports a hardware keyboard as attached
                // (not hidden).
                if (config.HardKeyboardHidden == Android.Content.Res.HardKeyboardHidden.No)
				{
					_scanner = new USBScanner();
					ScanEngineType = ScanEngineType.USB;
					OnHasTorchReceived?.Invoke(false);
				}
			}
			catch
			{
				ScanEngineType = ScanEngineType.Default;
			}
		}

		private void BarcodeReceived(IBarcodeModel barcode)
		{
			// Reads the property when each barcode arrives, so a handler set after construction
			// still receives scans.
			OnBarcodeReceived?.Invoke(barcode);
		}
		
		public void InitializeScanner(ISymbologySettings scannerSymbologySettings)
		{
			_scanner?.InitializeScanner(scannerSymbologySettings);
		}
		
		public void SetSymbologies(ISymbologySettings settings)
		{
			_scanner?.SetSymbologies(settings);
		}
		
		public void PauseScanner()
		{
			_scanner?.PauseScanner();
		}
		
		public void ResumeScanner()
		{
			_scanner?.ResumeScanner();
		}
		
		public void ShutDownScanner()
		{
			_scanner?.ShutDownScanner();
		}
		
		public void RestartScanner()
		{
			_scanner?.RestartScanner();
		}
		
		public void StartSoftRead()
		{
			_scanner?.StartSoftRead();
		}

		public void StopSoftRead()
		{
			_scanner?.StopSoftRead();
		}

		public void ToggleFlashlight(bool value)
		{
		}
	}
}
