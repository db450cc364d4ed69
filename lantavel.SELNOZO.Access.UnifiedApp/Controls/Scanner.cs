/*
 * Builds a Xamarin.Forms view around a scan engine. The engine is either a hardware engine taken
 * from SessionService or a Scandit or ZXing camera view that the control creates itself, and the
 * control adds the overlays, entry and menus of the page that created it. The sender string passed
 * to the constructor selects the layout, and only a ScanView instance publishes the static torch,
 * refresh and soft-button actions. Reads from engine callbacks, NFC tags and the manual or USB
 * entry all end in BarcodeReceived, which checks the command, IsScanningAllowed and HID mode
 * before executing BarcodeReceivedCommand. Child views bind to this control's own properties, so
 * setting those properties drives visibility, the torch icon and focus. The constructor takes over
 * the app's resume action and the NFC callbacks, and Dispose hands them back only while this
 * instance still holds them.
 */
using System;
using System.Runtime;
using Microsoft.Win32.SafeHandles;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;
using System.Threading;
using System.Timers;

using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Views.LoginConfigPage.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;
using lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage;

namespace lantavel.SELNOZO.Access.UnifiedApp.Controls
{
    /// <summary>
    /// Hosts the scan engine view with its overlays and passes every read, whether camera,
    /// hardware, NFC or manual, through BarcodeReceived to BarcodeReceivedCommand.
    /// </summary>
    public class Scanner : ContentView, IDisposable
    {
        /// <summary>
        /// The command receives the IBarcodeModel of each accepted read, as the parameter of both
        /// CanExecute and Execute. While it is null, BarcodeReceived drops every read.
        /// </summary>
        public static readonly BindableProperty BarcodeReceivedCommandProperty =
            BindableProperty.Create(propertyName: "BarcodeReceivedCommand",
                                    returnType: typeof(ICommand),
                                    declaringType: typeof(Scanner),
                                    defaultValue: default(ICommand),
                                    defaultBindingMode: BindingMode.OneWay);

        /// <summary>
        /// Bound to the manual configuration button, which only the CameraLoginConfigView layout
        /// creates. Nothing in this class invokes it directly.
        /// </summary>
        public static readonly BindableProperty ManualConfigCommandProperty =
            BindableProperty.Create(propertyName: "ManualConfigCommand",
                                    returnType: typeof(ICommand),
                                    declaringType: typeof(Scanner),
                                    defaultValue: default(ICommand),
                                    defaultBindingMode: BindingMode.OneWay);
                                    
        /// <summary>
        /// Two-way, default false. Its change callback stops or restarts a Scandit engine. The
        /// BarcodeEntry is visible only while it is true, and while it is true BarcodeReceived
        /// accepts only ManualEntry and USBScanner reads.
        /// </summary>
        public static readonly BindableProperty IsHIDModeActiveProperty =
            BindableProperty.Create(propertyName: "IsHIDModeActive",
                                    returnType: typeof(bool),
                                    declaringType: typeof(Scanner),
                                    defaultValue: false,
                                    defaultBindingMode: BindingMode.TwoWay,
                                    propertyChanged: IsHIDModeActiveChanged);
                                    
        /// <summary>
        /// Bound to the IsVisible of an overlay grid that covers rows 0 to 2 with the page
        /// background. It hides the camera picture without stopping the engine. The software layout
        /// sets it to false when it builds a camera view.
        /// </summary>
        public static readonly BindableProperty IsCameraHiddenProperty =
            BindableProperty.Create(propertyName: "IsCameraHidden",
                                    returnType: typeof(bool),
                                    declaringType: typeof(Scanner),
                                    defaultValue: false,
                                    defaultBindingMode: BindingMode.TwoWay,
                                    propertyChanged: IsCameraHiddenChanged);
                                    
        /// <summary>
        /// Nullable, so "not yet known" is distinct from hidden. The change callback restarts
        /// engines on a false-to-true change, and the OnPropertyChanged override moves focus into
        /// or out of the HID entry.
        /// </summary>
        public static readonly BindableProperty IsPageVisibleProperty =
            BindableProperty.Create(propertyName: "IsPageVisible",
                                    returnType: typeof(bool?),
                                    declaringType: typeof(Scanner),
                                    defaultValue: null,
                                    defaultBindingMode: BindingMode.TwoWay,
                                    propertyChanged: IsPageVisibleChanged);

        /// <summary>
        /// Bound to SoftScanButton.CanMove. ShowSoftScanButton sets it to true when the settings
        /// make the button movable, and nothing in this class sets it back to false.
        /// </summary>
        public static readonly BindableProperty IsSoftScanButtonMovableProperty =
            BindableProperty.Create(propertyName: "IsSoftScanButtonMovable",
                                    returnType: typeof(bool),
                                    declaringType: typeof(Scanner),
                                    defaultValue: false,
                                    defaultBindingMode: BindingMode.TwoWay,
                                    propertyChanged: IsSoftScanButtonMovableChanged);

        /// <summary>
        /// Bound to the soft scan button's IsVisible. ShowSoftScanButton computes it from the
        /// settings and HID mode.
        /// </summary>
        public static readonly BindableProperty IsSoftScanButtonVisibleProperty =
            BindableProperty.Create(propertyName: "IsSoftScanButtonVisible",
                                    returnType: typeof(bool),
                                    declaringType: typeof(Scanner),
                                    defaultValue: false,
                                    defaultBindingMode: BindingMode.TwoWay,
                                    propertyChanged: IsSoftScanButtonVisibleChanged);

        /// <summary>
        /// Bound to SoftScanButton.IsDimmed. It has no change callback, so its value reaches the
        /// button only through that binding.
        /// </summary>
        public static readonly BindableProperty IsSoftScanButtonDimmedProperty =
            BindableProperty.Create(propertyName: "IsSoftScanButtonDimmed",
                                    returnType: typeof(bool),
                                    declaringType: typeof(Scanner),
                                    defaultValue: false,
                                    defaultBindingMode: BindingMode.TwoWay);

        /// <summary>
        /// One-way with default false, so BarcodeReceived drops every read until a binding or
        /// ShowSoftScanButton sets it to true. Its change callback only logs.
        /// </summary>
        public static readonly BindableProperty IsScanningAllowedProperty =
            BindableProperty.Create(propertyName: "IsScanningAllowed",
                                    returnType: typeof(bool),
                                    declaringType: typeof(Scanner),
                                    defaultValue: false,
                                    defaultBindingMode: BindingMode.OneWay,
                                    propertyChanged: IsScanningAllowedChanged);

        /// <summary>
        /// Taken from the settings singleton in the constructor and set to null by Dispose, so
        /// methods that read it must not run after disposal.
        /// </summary>
        private SettingsService _settings;
        /// <summary>
        /// The engine in use. It starts as SessionService.Scanner and is replaced by a newly built
        /// camera view in AddSoftwareScannerComponents and in both refresh methods. Dispose sets it
        /// to null.
        /// </summary>
        private IScanEngine _scanner;

        /// <summary>
        /// Created around IntPtr.Zero and disposed only when Dispose is called with disposing true.
        /// </summary>
        private SafeHandle _safeHandle = new SafeFileHandle(IntPtr.Zero, true);
        /// <summary>
        /// Set at the end of Dispose(bool), so any later call returns at once.
        /// </summary>
        private bool _disposed;

        /// <summary>
        /// The name of the view that created this control. The layout and the binding of the static
        /// actions are chosen by comparing it, and the constructor calls Equals on it, so it must
        /// not be null.
        /// </summary>
        private string _sender;

        /// <summary>
        /// The Entry most recently passed to ManualBarcodeEntry, which all focus and unfocus calls
        /// target. It stays null until the first manual entry that has a non-null sender.
        /// </summary>
        private Entry _keyboardEntry;
        /// <summary>
        /// One-shot timer that refocuses the HID entry after a manual entry when no hardware
        /// keyboard is attached.
        /// </summary>
        private System.Timers.Timer _keyboardTimer;
        /// <summary>
        /// Created only by the ScanView layout.
        /// </summary>
        private EnrichedTicketView _additionalTicketData;
        
        /// <summary>
        /// Backing field of Barcode. BarcodeReceived resets it to an empty string after each read.
        /// </summary>
        private string _barcode;

        /// <summary>
        /// The last requested torch state. ToggleTorchCommand flips it, and SetDisableScanner
        /// reapplies it when scanning resumes.
        /// </summary>
        private bool _isTorchOn;
        private bool _isTorchVisible;
        /// <summary>
        /// Starts with the grey image, which ToggleFlashlight uses for the off state, matching
        /// _isTorchOn starting as false.
        /// </summary>
        private ImageSource _torchImage = ImageSource.FromFile("Light_128_Grey.png");
        private bool _isManualBarcodeEntryConfirmEnabled;

        private bool _shouldInvokeEnter;

        /// <summary>
        /// The delegate this instance installed as App.OnResumeAction. Dispose compares against it
        /// by reference and restores the previous action only if this one is still installed.
        /// </summary>
        private Action<bool> _resumeAction;
        /// <summary>
        /// The action that was installed before this instance's. It is not called while this
        /// instance's action is installed; Dispose only puts it back.
        /// </summary>
        private Action<bool> _previousResumeAction;

        ///####################################################################
        ///PROPERTIES
        public ScanEngineType ScanEngineType { get; set; }

        /// <summary>
        /// Set to RelogonTrigger of the ScanView instance, so invoking it rebuilds or refreshes
        /// that instance's camera engine.
        /// </summary>
        internal static Action RefreshCameraView { get; set; }
        /// <summary>
        /// Switches the engine's flashlight directly rather than through IsTorchOn, so neither the
        /// torch icon nor _isTorchOn changes when it is used.
        /// </summary>
        internal static Action<bool> ToggleTorch { get; private set; }
        /// <summary>
        /// Set to ShowSoftScanButton of the ScanView instance.
        /// </summary>
        internal static Action<bool> SetSoftScanButtonVisibility { get; private set; }

        /// <summary>
        /// The parameterless constructor builds nothing and leaves the control hidden. Only the
        /// constructor that takes a sender creates the engine and layout.
        /// </summary>
        public Scanner()
        {
            IsVisible = false;
        }

        /// <summary>
        /// The engine must be read from SessionService before CreateMainView runs, because its type
        /// decides the layout and whether a camera view is created. CreateMainView may then replace
        /// _scanner with that camera view.
        /// </summary>
        public Scanner(string sender)
        {
            _sender = sender;

            _settings = Singleton<SettingsService>.Instance;
            _scanner = SessionService.Scanner;
            CreateMainView();
            CreateTimer();

            // The current application must be an App. Otherwise the cast gives null and reading
            // OnResumeAction on the next line throws.
            var app = Xamarin.Forms.Application.Current as App;
            _previousResumeAction = app.OnResumeAction;
            _resumeAction = new Action<bool>((o) => OnAppResumed(o));
            // From here on, an app resume calls OnAppResumed on this instance instead of the
            // previous action.
            app.OnResumeAction = _resumeAction;

            // The static actions are bound only by the ScanView instance. Another instance would
            // otherwise overwrite them with callbacks into itself, which is why a later ScanView
            // instance replaces them.
            if (_sender.Equals(nameof(ScanView)))
            {
                // The lambda reads the _scanner field each time it runs, so it reaches the new
                // engine after a refresh has swapped it.
                ToggleTorch = new Action<bool>( visible =>
                {
                    _scanner?.ToggleFlashlight(visible);
                });
                RefreshCameraView = RelogonTrigger;
                SetSoftScanButtonVisibility = ShowSoftScanButton;
            }

            // Without an NFC service, no tags reach this control.
            if (SessionService.NfcService != null)
            {
                // NFC callbacks are plain assignments, not subscriptions, so the newest Scanner
                // takes over NFC delivery. Dispose clears them only while this instance still
                // holds them.
                SessionService.NfcService.MessageReceived = NfcMessageReceived;
                SessionService.NfcService.ErrorReceived = NfcErrorReceived;
            }
        }

        /// <summary>
        /// Reached through the static SetSoftScanButtonVisibility, and visibility is computed from
        /// the settings and HID mode. For example, with ShouldShowSoftButton true and
        /// IsSoftButtonMovable false, an active HID mode keeps the button hidden. With
        /// IsSoftButtonMovable true, HID mode is switched off first, so the same settings make the
        /// button visible.
        /// </summary>
        private void ShowSoftScanButton(bool visible)
        {
            Singleton<Logger>.Instance.Info($"ScannerViewModel.OnSettingsPopped : launched ");

            // Showing the soft button also needs HID mode off. A movable button forces HID mode
            // off as well, so its visibility is evaluated after that happens.
            if (_settings.IsSoftButtonMovable)
            {
                // If HID mode was on, turning it off runs IsHIDModeActiveChanged, which restarts a
                // Scandit engine.
                IsHIDModeActive = false;
                IsSoftScanButtonMovable = true;
            }
            IsSoftScanButtonVisible = _settings.ShouldShowSoftButton && !IsHIDModeActive;

            // Showing the button also re-enables reads in BarcodeReceived when scanning was not
            // allowed.
            if (!IsScanningAllowed)
            {
                IsScanningAllowed = true;
            }
        }

        /// <summary>
        /// Reached through the static RefreshCameraView. Any exception from the settings, the
        /// engine or the logging is logged and not rethrown.
        /// </summary>
        private void RelogonTrigger()
        {
            try
            {
                // Hardware engines have no camera view to rebuild, so the refresh stops here.
                // HasFlag is called on the HardwareScanner mask, so any engine type whose bits lie
                // within that mask counts as hardware.
                if (_scanner != null && ScanEngineType.HardwareScanner.HasFlag(_scanner.ScanEngineType))
                {
                    return;
                }

                // The engine type is read fresh from the settings each time, so a settings change
                // between calls switches the camera engine.
                ScanEngineType engine = _settings.GetSoftwareScanEngineSetting();
                Singleton<Logger>.Instance.Info($"Scanner.RelogonTrigger - Engine: {engine}, IsNull {_scanner == null}, Scanner Type: {_scanner.GetType().Name}");

                // Every engine setting other than Scandit falls through to ZXing.
                if (engine == ScanEngineType.Scandit)
                {
                    RefreshScanditView();                    
                }
                else
                {
                    RefreshZXingView();                    
                }
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error("Scanner.RelogonTrigger - Error: " + ex.Message);
            }
        }

        /// <summary>
        /// The swap is posted to the main thread because it changes the visual tree, so it
        /// completes after RelogonTrigger has returned.
        /// </summary>
        private void RefreshScanditView()
        {
            Device.BeginInvokeOnMainThread(() =>
            {
                // The Scandit view is reused when it is already active and only its symbologies
                // are refreshed. Otherwise a new view replaces grid child 0, which must stay the
                // camera slot.
                if (_scanner == null || _scanner.GetType() != typeof(ScanditScannerView))
                {
                    // The new view does not go through InitializeScanner. It gets its handlers
                    // here and takes its symbologies from CurrentSymbologySetting rather than from
                    // the ini file.
                    _scanner = new ScanditScannerView();
                    Grid.SetRow(_scanner as ScanditScannerView, 0);
                    Grid.SetRowSpan(_scanner as ScanditScannerView, 4);
                    _scanner.OnBarcodeReceived = BarcodeReceived;
                    _scanner.OnHasTorchReceived = HasTorchReceived;
                    _scanner.SetSymbologies(_settings.CurrentSymbologySetting);
                    (Content as Grid).Children[0] = _scanner as ScanditScannerView;
                }
                else
                {
                    _scanner.SetSymbologies(_settings.CurrentSymbologySetting);
                }
            });                          
        }

        /// <summary>
        /// Also posted to the main thread. Unlike the Scandit path, the symbologies are set after
        /// the view has been placed in the grid.
        /// </summary>
        private void RefreshZXingView()
        {
            Device.BeginInvokeOnMainThread(() =>
            {
                // A new ZXing view is always built, even when ZXing is already active. It replaces
                // grid child 0, so the camera view must remain the first child added to the grid.
                _scanner = new ZXingScannerView();
                Grid.SetRow(_scanner as ZXingScannerView, 0);
                Grid.SetRowSpan(_scanner as ZXingScannerView, 4);
                // As on the Scandit path, this view skips InitializeScanner and gets its handlers
                // assigned directly.
                _scanner.OnBarcodeReceived = BarcodeReceived;
                _scanner.OnHasTorchReceived = HasTorchReceived;
                (Content as Grid).Children[0] = _scanner as ZXingScannerView;
                _scanner.SetSymbologies(_settings.CurrentSymbologySetting);
            });            
        }

        /// <summary>
        /// Builds the timer that ManualBarcodeEntry restarts after each manual entry when no
        /// hardware keyboard is attached.
        /// </summary>
        private void CreateTimer()
        {
            _keyboardTimer = new System.Timers.Timer();
            // With AutoReset false, the timer fires once per Start instead of repeating.
            _keyboardTimer.AutoReset = false;
            // A display time of 0 passes this check and gives a 200 ms interval.
            if ( Singleton<SettingsService>.Instance.ScanResultDisplayTime < 0)
            {
                return;
            }
            // The interval is in milliseconds: display seconds × 1000 plus a 200 ms margin. For
            // example, 3 s gives 3200 ms. A negative display time returns before Interval is set
            // and before Elapsed is attached, so the timer then never refocuses the entry.
            _keyboardTimer.Interval = Singleton<SettingsService>.Instance.ScanResultDisplayTime * 1000 + 200 ;  // 200 is an offset
            _keyboardTimer.Elapsed += KeyboardTimer_Elapsed;
        }

        /// <summary>
        /// Chooses and builds the layout from _sender and the engine type, then initialises the
        /// engine. The engine view or hardware background is added first, because the refresh
        /// methods replace grid child 0 and later children draw above earlier ones.
        /// </summary>
        private void CreateMainView()
        {
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(CreateMainView)}: launched by {_sender} for {_scanner?.ScanEngineType}");

            // Only these two senders build a visual layout. Any other sender gets no content and
            // initialises an engine only when a hardware scanner is available.
            if (_sender.Equals(nameof(ScanView)) || _sender.Equals("CameraLoginConfigView"))
            {
                // A grid with four rows. Each Add method assigns the rows of its own views.
                Grid mainGrid = CreateMainGrid();

                // A null or software session engine sends control to the software branch, which
                // replaces _scanner with a new camera view.
                if (_scanner != null && ScanEngineType.HardwareScanner.HasFlag(_scanner.ScanEngineType))
                {
                    AddHardwareScannerComponents(ref mainGrid);
                }
                else
                {
                    AddSoftwareScannerComponents(ref mainGrid);
                }

                // The ScanView layout adds the torch button, header, entry, menu and result views.
                // The soft scan button is added after them, and only for hardware engines.
                if (_sender == nameof(ScanView))
                {
                    AddScanPageComponents(ref mainGrid);

                    if (_scanner != null && ScanEngineType.HardwareScanner.HasFlag(_scanner.ScanEngineType))
                    {
                        AddSoftScanButton(ref mainGrid);
                    }
                }
                else if (_scanner != null && ScanEngineType.SoftwareScanner.HasFlag(_scanner.ScanEngineType))
                {
                    Grid torchOverlayGrid = CreateTorchOverlay();
                    Grid.SetRow(torchOverlayGrid, 2);
                    mainGrid.Children.Add(torchOverlayGrid);
                }

                if (_sender == "CameraLoginConfigView")
                {
                    AddBasicConfigScanComponents(ref mainGrid);
                }

                // The grid becomes the visible content before InitializeScanner attaches the read
                // and torch handlers.
                Content = mainGrid;

                InitializeScanner();
            }
            else if (Singleton<SettingsService>.Instance.IsHardwareScannerAvailable)
            {
                InitializeScanner();
            }

            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(CreateMainView)}: finished. Scanner {_scanner}");

        }

        /// <summary>
        /// The hardware background spans all four rows and lies behind the views added after it.
        /// </summary>
        private void AddHardwareScannerComponents(ref Grid mainGrid)
        {
            StackLayout backgroundImageGrid = CreateHardwareBackground();
            Grid.SetRow(backgroundImageGrid, 0);
            Grid.SetRowSpan(backgroundImageGrid, 4);
            mainGrid.Children.Add(backgroundImageGrid);
        }

        /// <summary>
        /// The button spans all four rows and is added after the scan page views, so it lies above
        /// them across the whole grid.
        /// </summary>
        private void AddSoftScanButton(ref Grid mainGrid)
        {
            var softScanButton = CreateSoftScanButton();
            Grid.SetRow(softScanButton, 0);
            Grid.SetRowSpan(softScanButton, 4);
            mainGrid.Children.Add(softScanButton);
        }

        /// <summary>
        /// Builds the camera view chosen by the settings, plus the two overlays. The camera goes in
        /// first so that it is grid child 0 for the refresh methods. The hide-camera overlay goes
        /// in last so that, when visible, it covers both the camera and the scan overlay.
        /// </summary>
        private void AddSoftwareScannerComponents(ref Grid mainGrid)
        {
            BackgroundColor = Color.Black;

            if (_settings.GetSoftwareScanEngineSetting() == ScanEngineType.Scandit)
            {
                _scanner = new ScanditScannerView();
                Grid.SetRow(_scanner as ScanditScannerView, 0);
                Grid.SetRowSpan(_scanner as ScanditScannerView, 4);
                mainGrid.Children.Add(_scanner as ScanditScannerView);
                // The camera is shown as soon as a camera view exists.
                IsCameraHidden = false;
            }
            else
            {
                _scanner = new ZXingScannerView();
                Grid.SetRow(_scanner as ZXingScannerView, 0);
                Grid.SetRowSpan(_scanner as ZXingScannerView, 4);
                mainGrid.Children.Add(_scanner as ZXingScannerView);
                IsCameraHidden = false;
            }

            // The scan overlay spans only rows 1 and 2, leaving the header row and the bottom row
            // uncovered.
            ScannerOverlayView scannerOverlayView = new ScannerOverlayView();
            Grid.SetRow(scannerOverlayView, 1);
            Grid.SetRowSpan(scannerOverlayView, 2);
            mainGrid.Children.Add(scannerOverlayView);

            Grid hideCameraOverlayGrid = CreateHideCameraOverlay();
            Grid.SetRow(hideCameraOverlayGrid, 0);
            Grid.SetRowSpan(hideCameraOverlayGrid, 3);
            mainGrid.Children.Add(hideCameraOverlayGrid);
        }


        /// <summary>
        /// Places the scan page views. Later children draw above earlier ones, so the result and
        /// ticket views added last overlay the entry and the menu.
        /// </summary>
        private void AddScanPageComponents(ref Grid mainGrid)
        {
            TorchView torchButtonView = new TorchView();
            Grid.SetRow(torchButtonView, 2);
            mainGrid.Children.Add(torchButtonView);

            HeaderView headerView = new HeaderView();
            Grid.SetRow(headerView, 0);
            mainGrid.Children.Add(headerView);

            // The entry shares rows 1 and 2 with the scan overlay and is visible only in HID mode.
            BarcodeEntry barcodeEntry = CreateBarcodeEntry();
            Grid.SetRow(barcodeEntry, 1);
            Grid.SetRowSpan(barcodeEntry, 2);
            mainGrid.Children.Add(barcodeEntry);

            BottomMenuView bottomMenu = new BottomMenuView { MinimumHeightRequest = 100, VerticalOptions = LayoutOptions.EndAndExpand };
            Grid.SetRow(bottomMenu, 3);
            mainGrid.Children.Add(bottomMenu);

            ///Xamarin Forms brauch einen nicht null Wert für ENd um ein Resize zu bewirken
            ScanResultView scanResult = new ScanResultView { IsTabStop = false, MinimumHeightRequest = 100, VerticalOptions = LayoutOptions.End };
            Grid.SetRow(scanResult, 1);
            Grid.SetRowSpan(scanResult, 3);
            mainGrid.Children.Add(scanResult);

            // Kept in a field. It is added last and spans rows 1 to 3, so it covers the scan
            // result view.
            _additionalTicketData = new EnrichedTicketView();
            Grid.SetRow(_additionalTicketData, 1);
            Grid.SetRowSpan(_additionalTicketData, 3);
            _additionalTicketData.VerticalOptions = LayoutOptions.EndAndExpand;
            mainGrid.Children.Add(_additionalTicketData);
        }

        /// <summary>
        /// Adds the header and, in the bottom row, the manual configuration button bound to
        /// ManualConfigCommand.
        /// </summary>
        private void AddBasicConfigScanComponents(ref Grid mainGrid)
        {
            AppConnectHeader headerView = new AppConnectHeader();
            Grid.SetRow(headerView, 0);
            mainGrid.Children.Add(headerView);

            var manualConnectButton = CreateManualConfigButton();
            manualConnectButton.MinimumHeightRequest = 100;
            manualConnectButton.VerticalOptions = LayoutOptions.End;
            manualConnectButton.HorizontalOptions = LayoutOptions.FillAndExpand;
            Grid.SetRow(manualConnectButton, 3);
            mainGrid.Children.Add(manualConnectButton);
        }

        /// <summary>
        /// Shown in place of a camera picture for hardware engines. Tapping the logo asks
        /// ScanResultMediator to show the last scan.
        /// </summary>
        private StackLayout CreateHardwareBackground()
        {
            Singleton<Logger>.Instance.Info("Scanner.CreatehardwareView: launched");
            StackLayout backgroundStackLayout = new StackLayout
            {
                BackgroundColor = Color.Transparent,
                HorizontalOptions = LayoutOptions.CenterAndExpand,
                VerticalOptions = LayoutOptions.CenterAndExpand,
            };

            Image hardwareImageButton = new Image
            {
                BindingContext = this,
                Aspect = Aspect.AspectFit,
                HeightRequest = 200,
                Opacity = 0.7,
                Source = ImageSource.FromFile("selnozo_logo_qrcode.png"),
            };
            TapGestureRecognizer showLastScanSender = new TapGestureRecognizer();
            showLastScanSender.Tapped += (s, e) => ScanResultMediator.ShowLastScan();
            hardwareImageButton.GestureRecognizers.Add(showLastScanSender);
            hardwareImageButton.AutomationId = "IMAGE_SHOW_LAST_SCAN";
            backgroundStackLayout.Children.Add(hardwareImageButton);
            return backgroundStackLayout;
        }

        /// <summary>
        /// Row 1 is a star row and takes the remaining height, while rows 0, 2 and 3 size to their
        /// content. RowSpacing 0 keeps views that span rows flush with each other.
        /// </summary>
        private Grid CreateMainGrid()
        {
            return new Grid
            {
                RowSpacing = 0,
                RowDefinitions = new RowDefinitionCollection
                {
                    new RowDefinition { Height = GridLength.Auto },
                    new RowDefinition { Height = GridLength.Star },
                    new RowDefinition { Height = GridLength.Auto },
                    new RowDefinition { Height = GridLength.Auto }
                }
            };
        }

        /// <summary>
        /// Every binding uses this control as its source. Pressing and releasing the button run
        /// StartSoftReadCommand and StopSoftReadCommand, which start and stop a soft read on the
        /// engine.
        /// </summary>
        private SoftScanButton CreateSoftScanButton()
        {
            var softScanButton = new SoftScanButton
            {
                DragDirection = DragDirectionType.All,
                VerticalOptions = LayoutOptions.CenterAndExpand,
                HorizontalOptions = LayoutOptions.Center,

                BindingContext = this,
            };
            softScanButton.SetBinding(SoftScanButton.CanMoveProperty, "IsSoftScanButtonMovable");
            softScanButton.SetBinding(IsVisibleProperty, "IsSoftScanButtonVisible");
            softScanButton.SetBinding(SoftScanButton.IsDimmedProperty, "IsSoftScanButtonDimmed");
            softScanButton.SetBinding(SoftScanButton.CommandTapDownProperty, "StartSoftReadCommand");
            softScanButton.SetBinding(SoftScanButton.CommandTapUpProperty, "StopSoftReadCommand");
            Grid.SetRow(softScanButton, 0);
            Grid.SetRowSpan(softScanButton, 4);

            return softScanButton;
        }

        /// <summary>
        /// A grid filled with the page background, visible only while IsCameraHidden is true.
        /// </summary>
        private Grid CreateHideCameraOverlay()
        {
            Grid overlayGrid = new Grid
            {
                BackgroundColor = StylesHelper.GetPageBgColor(),
                BindingContext = this
            };
            overlayGrid.SetBinding(IsVisibleProperty, "IsCameraHidden");

            return overlayGrid;
        }

        /// <summary>
        /// The torch image binds its source and visibility to this control, so HasTorchReceived
        /// shows it and ToggleFlashlight swaps its icon. A tap runs ToggleTorchCommand.
        /// </summary>
        private Grid CreateTorchOverlay()
        {
            Grid overlayGrid = new Grid
            {
                Padding = new Thickness(0, 10, 20, 20),
                HorizontalOptions = LayoutOptions.End,
                VerticalOptions = LayoutOptions.CenterAndExpand,
                MinimumHeightRequest = 70,
                MinimumWidthRequest = 70
            };

            Image imageTorch = new Image
            {
                BindingContext = this,
                HeightRequest = 35,
                WidthRequest = 35
            };
            imageTorch.SetBinding(Image.SourceProperty, new Binding("TorchImage", BindingMode.TwoWay));
            imageTorch.SetBinding(IsVisibleProperty, new Binding("IsTorchVisible", BindingMode.TwoWay));

            TapGestureRecognizer tapGesture = new TapGestureRecognizer();
            tapGesture.SetBinding(TapGestureRecognizer.CommandProperty, "ToggleTorchCommand");
            imageTorch.AutomationId = "IMAGE_TOGGLE_TORCH";
            imageTorch.GestureRecognizers.Add(tapGesture);
            overlayGrid.Children.Add(imageTorch);

            return overlayGrid;
        }

        /// <summary>
        /// The entry is visible only in HID mode. Building it also resets
        /// IsManualBarcodeEntryConfirmEnabled to false.
        /// </summary>
        private BarcodeEntry CreateBarcodeEntry()
        {
            BarcodeEntry barcodeEntry = new BarcodeEntry
            {
                BindingContext = this
            };
            barcodeEntry.SetBinding(IsVisibleProperty, "IsHIDModeActive");
            IsManualBarcodeEntryConfirmEnabled = false;           

            return barcodeEntry;
        }

        /// <summary>
        /// The button text comes from the translation lookup for the key "ManualConfig".
        /// </summary>
        private Button CreateManualConfigButton()
        {
            Button btnManualConfig = new Button
            {
                Text = TranslateExtension.Translate("ManualConfig"),
                BackgroundColor = StylesHelper.GetPageBgColor(),
                FontSize = 12,
                BindingContext = this,
            };
            btnManualConfig.SetBinding(Button.CommandProperty, new Binding("ManualConfigCommand"));
            return btnManualConfig;
        }

        public ICommand BarcodeReceivedCommand
        {
            get { return (ICommand)base.GetValue(BarcodeReceivedCommandProperty); }
            set { base.SetValue(BarcodeReceivedCommandProperty, value); }
        }

        public ICommand ManualConfigCommand
        {
            get { return (ICommand)base.GetValue(ManualConfigCommandProperty); }
            set { base.SetValue(ManualConfigCommandProperty, value); }
        }

        public bool IsHIDModeActive
        {
            get { return (bool)base.GetValue(IsHIDModeActiveProperty); }
            set { base.SetValue(IsHIDModeActiveProperty, value); }
        }

        /// <summary>
        /// Runs only when the value actually changes. The new value is passed as turnOff, so
        /// entering HID mode shuts a Scandit engine down and leaving it restarts the engine.
        /// </summary>
        private static void IsHIDModeActiveChanged(BindableObject bindable, object oldValue, object newValue)
        {
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(IsHIDModeActiveChanged)}: from {oldValue} to {newValue}");
            (bindable as Scanner).TurnOffOnScandit((bool)newValue);
        }

        /// <summary>
        /// When the configured engine is anything other than Scandit, this does nothing. Being
        /// public, it can also be called directly.
        /// </summary>
        public void TurnOffOnScandit(bool turnOff)
        {
            // This only acts when the configured engine is Scandit, and then HID mode stops the
            // camera. It assumes _scanner is not null.
            if (Singleton<SettingsService>.Instance.GetSoftwareScanEngineSetting() == ScanEngineType.Scandit)
            {
                if (turnOff)
                {
                    _scanner.ShutDownScanner();
                }
                else
                {
                    _scanner.RestartScanner();
                }
            }
        }

        public bool IsCameraHidden
        {
            get { return (bool)base.GetValue(IsCameraHiddenProperty); }
            set { base.SetValue(IsCameraHiddenProperty, value); }
        }

        /// <summary>
        /// Only logs. The camera is hidden purely through the overlay binding.
        /// </summary>
        private static void IsCameraHiddenChanged(BindableObject bindable, object oldValue, object newValue)
        {
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(IsCameraHiddenChanged)}: from {oldValue} to {newValue}");
        }

        public bool? IsPageVisible
        {
            get { return (bool?)base.GetValue(IsPageVisibleProperty); }
            set { base.SetValue(IsPageVisibleProperty, value); }
        }

        /// <summary>
        /// For example, null to true and null to false return at the null check, true to false does
        /// nothing, and false to true calls OnAppear.
        /// </summary>
        private static void IsPageVisibleChanged(BindableObject bindable, object oldValue, object newValue)
        {
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(IsPageVisibleChanged)}: from {oldValue} to {newValue}");
            var scanner = (bindable as Scanner);
            var newValueBool = (bool?)newValue;
            var oldValueBool = (bool?)oldValue;
            // A change from or to null never restarts the camera. Only a real false-to-true
            // transition counts as the page appearing, so the first assignment from the null
            // default is ignored.
            if (!newValueBool.HasValue || !oldValueBool.HasValue)
            {
                return;
            }
            if (newValueBool.Value && !oldValueBool.Value)
            {
                scanner.OnAppear();
            }
        }

        /// <summary>
        /// Runs when the page becomes visible again. Any exception, a null engine included, is
        /// logged and swallowed.
        /// </summary>
        private void OnAppear()
        {
            try
            {
                ScanEngineType scanEngine = _scanner.ScanEngineType;
                bool isIOS = Device.RuntimePlatform == Device.iOS;
                bool isScandit = scanEngine == ScanEngineType.Scandit;
                bool isZXing = scanEngine == ScanEngineType.ZXing;

                // The callback is assigned, not added, so whichever instance appeared last
                // receives the hardware reads.
                if (ScanEngineType.HardwareScanner.HasFlag(_scanner.ScanEngineType))
                {
                    _scanner.OnBarcodeReceived = BarcodeReceived;
                }
                // Turning the torch off also sets the grey icon, through ToggleFlashlight.
                IsTorchOn = false;

                // Null when the control has no Page ancestor yet. In that case an iOS ZXing engine
                // is not restarted.
                Page page = GetParentPage(this);
                // On iOS, ZXing is restarted only when the control sits inside a ScanView. Scandit
                // is always restarted on appear, on every platform.
                if (isIOS && isZXing && page is ScanView)
                {
                    RestartScanner();
                }                
                else if (isScandit)
                {
                    RestartScanner();
                }
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"{nameof(Scanner)}.{nameof(OnAppear)}: {ex.Message}");
            }
        }

        /// <summary>
        /// Called through App.OnResumeAction. On every platform the torch is switched off and its
        /// icon reset.
        /// </summary>
        private void OnAppResumed(bool resumed)
        {
            try
            {
                ScanEngineType scanEngine = _scanner.ScanEngineType;
                bool isIOS = Device.RuntimePlatform == Device.iOS;
                IsTorchOn = false;
                // Only iOS restarts the engine on resume. The torch is forced off again after the
                // restart because the restart may reset the flash.
                if (isIOS)
                {
                    RestartScanner();
                    IsTorchOn = false;
                }
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"{nameof(Scanner)}.{nameof(OnAppResumed)}: {ex.Message}");
            }
        }

        /// <summary>
        /// Walks up the Parent chain and returns the nearest ancestor that is a Page, skipping the
        /// element itself. It returns null for a null element or for one that is not inside a page.
        /// </summary>
        public static Page GetParentPage(VisualElement element)
        {
            if (element != null)
            {
                for (var parent = element.Parent; parent != null; parent = parent.Parent)
                {
                    if (parent is Page)
                    {
                        return parent as Page;
                    }
                }
            }
            return null;
        }

        public bool IsSoftScanButtonMovable
        {
            get { return (bool)base.GetValue(IsSoftScanButtonMovableProperty); }
            set { base.SetValue(IsSoftScanButtonMovableProperty, value); }
        }

        private static void IsSoftScanButtonMovableChanged(BindableObject bindable, object oldValue, object newValue)
        {
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(IsSoftScanButtonMovableChanged)}: from {oldValue} to {newValue}");
        }

        public bool IsSoftScanButtonVisible
        {
            get { return (bool)base.GetValue(IsSoftScanButtonVisibleProperty); }
            set { base.SetValue(IsSoftScanButtonVisibleProperty, value); }
        }

        private static void IsSoftScanButtonVisibleChanged(BindableObject bindable, object oldValue, object newValue)
        {
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(IsSoftScanButtonVisibleChanged)}: from {oldValue} to {newValue}");
        }

        public bool IsSoftScanButtonDimmed
        {
            get { return (bool)base.GetValue(IsSoftScanButtonDimmedProperty); }
            set { base.SetValue(IsSoftScanButtonDimmedProperty, value); }
        }

        /// <summary>
        /// A plain property rather than a bindable one. Its change notice goes through this class's
        /// OnPropertyChanged override, which passes it on unchanged.
        /// </summary>
        public string Barcode
        {
            get => _barcode;
            set
            {
                _barcode = value;
                OnPropertyChanged(nameof(Barcode));
            }
        }

        public bool IsScanningAllowed
        {
            get { return (bool)base.GetValue(IsScanningAllowedProperty); }
            set { base.SetValue(IsScanningAllowedProperty, value); }
        }

        private static void IsScanningAllowedChanged(BindableObject bindable, object oldValue, object newValue)
        {
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(IsScanningAllowedChanged)} : from {oldValue} to {newValue} ");
        }

        /// <summary>
        /// The setter always calls ToggleFlashlight, even when the value is unchanged. It raises no
        /// change notice for IsTorchOn itself, so bound views see only the new TorchImage.
        /// </summary>
        public bool IsTorchOn
        {
            get => _isTorchOn;
            set
            {
                _isTorchOn = value;
                ToggleFlashlight(value);
            }
        }

        /// <summary>
        /// Raises a change notice so that the torch overlay image updates.
        /// </summary>
        public ImageSource TorchImage
        {
            get => _torchImage;
            set
            {
                _torchImage = value;
                OnPropertyChanged(nameof(TorchImage));
            }
        }

        /// <summary>
        /// Set by HasTorchReceived from the engine's torch report, and bound to the torch image's
        /// visibility.
        /// </summary>
        public bool IsTorchVisible
        {
            get { return _isTorchVisible; }
            set
            {
                _isTorchVisible = value;
                OnPropertyChanged(nameof(IsTorchVisible));
            }
        }

        /// <summary>
        /// True while the entry text is non-empty, through ManualBarcodeEntryTextChanged, and reset
        /// to false after every manual submission.
        /// </summary>
        public bool IsManualBarcodeEntryConfirmEnabled
        {
            get { return _isManualBarcodeEntryConfirmEnabled; }
            set
            {
                _isManualBarcodeEntryConfirmEnabled = value;
                OnPropertyChanged(nameof(IsManualBarcodeEntryConfirmEnabled));
            }
        }

        /// <summary>
        /// Written only by HideKeyboard, as a true-then-false pulse.
        /// </summary>
        public bool ShouldInvokeEnter
        {
            get { return _shouldInvokeEnter; }
            set
            {
                _shouldInvokeEnter = value;
                OnPropertyChanged(nameof(ShouldInvokeEnter));
            }
        }

        ///####################################################################
        ///ACTIONS

        private void InitializeScanner()
        {
            // Configures the current engine with the symbologies from the ini file and the
            // disableOtherSymbologies setting, then attaches the read and torch handlers. If
            // reading the ini or initialising the engine throws, the error is logged and no
            // handlers are attached.
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(InitializeScanner)}: launched");
            try
            {
                var symbologies = SymbologyService.GetSymbologiesFromIni();

                ///Wird aus der sys.ini geholt. Recht einfach und es gibt bereits das Setting dafür
                var disableOthers = Singleton<SettingsService>.Instance.Config.disableOtherSymbologies;

                // Combines the symbology list and the disable flag into the settings object that
                // the engine receives.
                ISymbologySettings settings = new ScannerSymbologySettings(symbologies, disableOthers);
                // When _scanner is null, initialisation is skipped and no handlers are attached.
                _scanner?.InitializeScanner(settings);
                if(_scanner != null)
                {
                    // The handlers are assigned, not added, so this instance replaces any earlier
                    // receiver on a shared engine.
                    _scanner.OnBarcodeReceived = BarcodeReceived;
                    _scanner.OnHasTorchReceived = HasTorchReceived;
                }

                Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(InitializeScanner)}: finished.");
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"{nameof(Scanner)}.{nameof(InitializeScanner)}: failed - {ex.Message}");
            }
        }

        /// <summary>
        /// Reached through NfcService.MessageReceived. A null tag is logged and ignored.
        /// </summary>
        private void NfcMessageReceived(INfcTagInfo tag)
        {
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(NfcMessageReceived)} - launched. Tag is null: {tag == null}");
            if (tag == null)
            {
                return;
            }
            // An NFC tag's serial number is treated as the barcode text, with an empty symbology.
            IBarcodeModel barcode = new BarcodeModel(ScanEngineType.NFC, tag.SerialNumber, "", DateTime.UtcNow);
            // NFC reads pass through the same gate as camera reads, so they are dropped while HID
            // mode is active.
            BarcodeReceived(barcode);
        }

        /// <summary>
        /// Errors skip BarcodeReceived and go straight to ScanResultMediator.HandleErrors.
        /// </summary>
        private void NfcErrorReceived(EvacScannerException evacEx)
        {
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(NfcErrorReceived)} - launched. {evacEx.GetErrorCode()}");
            ScanResultMediator.HandleErrors(evacEx.GetEVACException());
        }

        /// <summary>
        /// The single delivery point for every read. For example, a camera read with HID mode
        /// active returns at the second check, while the same read with HID mode off reaches
        /// CanExecute and, if allowed, Execute. A null barcode throws at the first access; the
        /// exception is caught and logged, and Barcode is still cleared.
        /// </summary>
        private void BarcodeReceived(IBarcodeModel barcode)
        {
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(BarcodeReceived)}: launched by '{barcode?.Sender}', " +
                $"sender '{barcode?.Sender}', barcode '{barcode?.Barcode}', symbology '{barcode?.Symbology}'. Command invoke: '{BarcodeReceivedCommand}'");

            try
            {
                Barcode = barcode.Barcode;

                // Barcode is assigned before this gate, so a read that is dropped here still shows
                // up briefly in anything bound to Barcode.
                if (BarcodeReceivedCommand == null || !IsScanningAllowed)
                {
                    return;
                }
                else if(IsHIDModeActive && barcode.Sender != ScanEngineType.ManualEntry && barcode.Sender != ScanEngineType.USBScanner)
                {
                    return;
                }

                // CanExecute receives the same model as Execute, so the command can reject
                // individual reads.
                if (BarcodeReceivedCommand.CanExecute(barcode))
                {
                    BarcodeReceivedCommand.Execute(barcode);
                }
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"{nameof(Scanner)}.{nameof(BarcodeReceived)}: launched by '{barcode?.Sender}', " +
                $"sender '{barcode?.Sender}', barcode '{barcode?.Barcode}', symbology '{barcode?.Symbology}'. {ex.Message}");
            }
            // Barcode is always cleared after each read, even when the command is skipped or
            // throws. Barcode is also the manual entry text, so this empties the entry field after
            // every scan.
            Barcode = "";
        }

        /// <summary>
        /// Updates both this control's overlay flag and the static TorchViewModel, so the page's
        /// TorchView follows the same engine report.
        /// </summary>
        private void HasTorchReceived(bool value)
        {
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(HasTorchReceived)}: launched with value '{value}'");
            IsTorchVisible = value;
            TorchViewModel.SetTorchVisible(value);
        }

        /// <summary>
        /// Pauses or resumes the engine without touching its callbacks. A null engine is skipped
        /// and errors are logged.
        /// </summary>
        private void SetScanAllowed(bool value)
        {
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(SetScanAllowed)} : launched with value {value} ");

            try
            {
                if (value)
                {
                    _scanner?.ResumeScanner();
                }
                else
                {
                    _scanner?.PauseScanner();
                }
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"{nameof(Scanner)}.{nameof(SetScanAllowed)} to {value} : failed - {ex.Message} ");
            }
        }

        /// <summary>
        /// Unlike SetScanAllowed, this also detaches or reattaches BarcodeReceived. On resume, the
        /// saved torch state is reapplied before the engine resumes.
        /// </summary>
        private void SetDisableScanner(bool value)
        {
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(SetDisableScanner)} : launched with value {value} ");

            try
            {
                if (value)
                {
                    // The handler is removed before pausing, so a frame already being decoded
                    // cannot still deliver a barcode.
                    _scanner.OnBarcodeReceived -= BarcodeReceived;
                    _scanner?.PauseScanner();
                }
                else
                {
                    // Removing the handler before adding it keeps a single subscription when this
                    // runs more than once.
                    _scanner.OnBarcodeReceived -= BarcodeReceived;
                    _scanner.OnBarcodeReceived += BarcodeReceived;

                    ToggleFlashlight(_isTorchOn);
                    _scanner.ResumeScanner();
                }
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"{nameof(Scanner)}.{nameof(SetDisableScanner)} to {value} : failed - {ex.Message} ");
            }
        }

        /// <summary>
        /// Reached through ManualBarcodeEntryTapCommand, whose parameter is the Entry that
        /// submitted the text. An empty Barcode skips the read but still disables the confirm
        /// button.
        /// </summary>
        private void ManualBarcodeEntry(object sender)
        {
            try
            {
                Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(ManualBarcodeEntry)}: launched with sender {sender}");
                if (!StringExtension.IsNullOrEmpty(Barcode))
                {
                    IBarcodeModel barcodeModel;
                    bool keyboardAttached=false;
                    var keyboardService = DependencyService.Get<IKeyboardHelper>();
                    // A hardware keyboard is taken to mean a USB wedge scanner, so the read is
                    // tagged USBScanner rather than ManualEntry. Both tags pass the HID filter in
                    // BarcodeReceived.
                    if (keyboardService.IsHardwareKeyboardAttached())
                    {
                        barcodeModel = new BarcodeModel(ScanEngineType.USBScanner, Barcode, "", DateTime.UtcNow);
                    }
                    else
                    {
                        barcodeModel = new BarcodeModel(ScanEngineType.ManualEntry, Barcode, "", DateTime.UtcNow);
                    }
                    // BarcodeReceived clears Barcode on return, so the entry is already empty when
                    // focus is handled.
                    BarcodeReceived(barcodeModel);

                    try
                    {
                        if (sender != null)
                        {
                            // The last entry that was tapped is remembered, so timer callbacks can
                            // refocus it later. A null sender reuses the previous entry.
                            _keyboardEntry = sender as Entry;
                        }

                        // With no entry remembered, the focus step is skipped.
                        if(_keyboardEntry == null)
                        {
                            return;
                        }

                        keyboardAttached = keyboardService.IsHardwareKeyboardAttached();
                        if (keyboardService.IsHardwareKeyboardAttached())
                        {
                            // With a hardware keyboard, focus goes back at once so the next wedge
                            // scan lands in the entry. Without one, focus returns after the result
                            // display time through the timer.
                            Device.BeginInvokeOnMainThread(() => _keyboardEntry.Focus());
                        }
                        else if (Singleton<SettingsService>.Instance.Config.ScanResultsDisplayTime_s >= 0)
                        {
                            // Stop followed by Start restarts the countdown, so rapid entries
                            // refocus only once, after the last one.
                            _keyboardTimer.Stop();
                            _keyboardTimer.Start();
                        }
                    }
                    catch (Exception ex)
                    {
                        Singleton<Logger>.Instance.Error($"{nameof(Scanner)}.{nameof(ManualBarcodeEntry)}: Sender:{sender}, " +
                            $"KeyboardService:{keyboardService}, IsHardwareKeyboardAttached: {keyboardAttached}, Error: {ex.Message}");
                    }

                }
                // Runs for empty and non-empty input alike, and also after an inner failure has
                // been caught.
                IsManualBarcodeEntryConfirmEnabled = false;
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"{nameof(Scanner)}.{nameof(ManualBarcodeEntry)}: error - {ex.Message}");
            }
        }

        /// <summary>
        /// Without a SynchronizingObject, System.Timers.Timer raises Elapsed on a thread-pool
        /// thread, so focus is posted to the main thread. Outside HID mode the entry is hidden and
        /// focus is left alone.
        /// </summary>
        private void KeyboardTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            try
            {
                if(IsHIDModeActive)
                {
                    Device.BeginInvokeOnMainThread(() => _keyboardEntry.Focus());
                }
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"{nameof(Scanner)}.{nameof(KeyboardTimer_Elapsed)}: error - {ex.Message}");
            }
        }
        
        /// <summary>
        /// Only exceptions thrown while starting the background task are caught here. The delayed
        /// focus then runs on its own.
        /// </summary>
        private void KeyboardEntryFocus()
        {
            try
            {
                if(IsHIDModeActive)
                {
                    Task.Run(async ()=>
                    {
                        // The wait is the result display time plus 500 ms. For example, 2 s gives
                        // 2500 ms. IsHIDModeActive is checked again after the wait because the
                        // mode may have changed while waiting.
                        await Task.Delay(Singleton<SettingsService>.Instance.ScanResultDisplayTime * 1000 + (500));
                        if (IsHIDModeActive)
                        {
                            Device.BeginInvokeOnMainThread(() => _keyboardEntry.Focus());
                        }
                    });
                    
                }
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"{nameof(Scanner)}.{nameof(KeyboardEntryFocus)}: {ex.Message}");
            }
        }

        /// <summary>
        /// Reached through ManualBarcodeEntryTextChangedCommand. The parameter must be
        /// TextChangedEventArgs, otherwise the cast gives null and reading NewTextValue throws.
        /// Whitespace-only text counts as non-empty.
        /// </summary>
        private void ManualBarcodeEntryTextChanged(object args)
        {
            var newTextValue = (args as TextChangedEventArgs).NewTextValue;
            IsManualBarcodeEntryConfirmEnabled = !string.IsNullOrEmpty(newTextValue);
        }

        /// <summary>
        /// When HIDModeAsDefault is 1, no pulse is sent.
        /// </summary>
        private void HideKeyboard()
        {
            if (Singleton<SettingsService>.Instance.Config.HIDModeAsDefault != (short)1)
            {
                // Setting the flag to true and straight back to false makes two property-change
                // notifications, a pulse that a binding can react to. The value left behind is
                // always false.
                ShouldInvokeEnter = true;
                ShouldInvokeEnter = false;
            }
        }

        /// <summary>
        /// Drives the engine's flashlight and the overlay icon together. If the engine call throws,
        /// the icon is left unchanged and the error is logged.
        /// </summary>
        private void ToggleFlashlight(bool value)
        {
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(ToggleFlashlight)} : launched with value {value} ");
            try
            {
                _scanner?.ToggleFlashlight(value);
                // Index 0 is the "on" image and index 1 the "off" image. Swapping the order in
                // this string inverts the torch icon.
                string[] images = "Light_128_Blue.png|Light_128_Grey.png".Split(Convert.ToChar("|"));

                // The length check guards the index access; the literal splits into exactly two
                // names.
                if (images != null && images.Length == 2)
                {
                    TorchImage = ImageSource.FromFile(value ? images[0] : images[1]);
                }
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"{nameof(Scanner)}.{nameof(ToggleFlashlight)} : failed - {ex.Message} ");
            }
        }

        /// <summary>
        /// Calls ShutDownScanner and then RestartScanner on the current engine. A null engine is
        /// skipped and any exception is logged.
        /// </summary>
        private void RestartScanner()
        {
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(RestartScanner)}: launched");
            try
            {
                if (_scanner == null)
                {
                    return;
                }
                _scanner.ShutDownScanner();
                _scanner.RestartScanner();
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"{nameof(Scanner)}.{nameof(RestartScanner)} : failed - {ex.Message} ");
            }
        }

        /// <summary>
        /// The command wraps the engine that is current when the getter runs, so a binding that has
        /// already read it keeps calling the old engine after RefreshZXingView or
        /// RefreshScanditView swaps _scanner. If _scanner is null when the getter is read, it
        /// throws.
        /// </summary>
        public ICommand StartSoftReadCommand => new Command(_scanner.StartSoftRead);

        /// <summary>
        /// Like StartSoftReadCommand, this wraps the engine that is current when the getter is
        /// read, and it throws if _scanner is null.
        /// </summary>
        public ICommand StopSoftReadCommand => new Command(_scanner.StopSoftRead);

        /// <summary>
        /// Each read of the getter builds a new Command, which passes its parameter on as the
        /// sender.
        /// </summary>
        public ICommand ManualBarcodeEntryTapCommand => new Command(ManualBarcodeEntry);

        /// <summary>
        /// Each read also builds a new Command here. It expects TextChangedEventArgs as its
        /// parameter.
        /// </summary>
        public ICommand ManualBarcodeEntryTextChangedCommand => new Command(ManualBarcodeEntryTextChanged);

        /// <summary>
        /// Goes through IsTorchOn, so the engine flashlight and the icon change together. For
        /// example, with the torch off, one tap sets IsTorchOn to true and shows the blue image.
        /// </summary>
        public ICommand ToggleTorchCommand => new Command(() => IsTorchOn = !IsTorchOn);

        /// <summary>
        /// Passing true means the handle is disposed as well.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
        }

        /// <summary>
        /// A second call does nothing. Content, callbacks and engine references are released
        /// whether or not disposing is true, and only the handle depends on it.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            Singleton<Logger>.Instance.Info($"{nameof(Scanner)}.{nameof(Dispose)} : launched. Disposing={disposing}, Disposed={_disposed} ");
            // Dispose always runs the first time it is called, whatever the value of disposing.
            if (_disposed)
            {
                return;
            }
            // Removing the content detaches the whole grid, the camera view included.
            Content = null;

            if (_scanner != null)
            {
                // The handlers are removed before _scanner is cleared, because after that the
                // engine can no longer be reached from here.
                _scanner.OnBarcodeReceived -= BarcodeReceived;
                _scanner.OnHasTorchReceived -= HasTorchReceived;
            }
            _sender = null;
            _settings = null;
            _scanner = null;

            var currentApp = Xamarin.Forms.Application.Current as App;
            // A Scanner that installed its own action later keeps it. Only this instance's action
            // is replaced by the previous one.
            if (currentApp != null && currentApp.OnResumeAction == _resumeAction)
            {
                currentApp.OnResumeAction = _previousResumeAction;
            }

            if (SessionService.NfcService != null)
            {
                // Target is the object a delegate was created on, so callbacks installed by a
                // newer Scanner are left in place.
                if (SessionService.NfcService.MessageReceived?.Target == this)
                {
                    SessionService.NfcService.MessageReceived = null;
                }
                if (SessionService.NfcService.ErrorReceived?.Target == this)
                {
                    SessionService.NfcService.ErrorReceived = null;
                }
            }
            if (disposing)
            {
                _safeHandle?.Dispose();
            }
            _disposed = true;
        }

        /// <summary>
        /// Runs for every property change of this control, bindable or not. The base call comes
        /// last, after any focus work has been queued.
        /// </summary>
        protected override void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            // IsPageVisible is a bindable property, so this override sees its changes. Here it
            // moves keyboard focus into or out of the HID entry.
            if (propertyName == nameof(IsPageVisible))
            {
                try
                {
                    if (IsHIDModeActive)
                    {
                        // IsPageVisible is bool?, so .Value throws while it is still null. That
                        // exception is caught and only logged below.
                        if (IsPageVisible.Value)
                        {
                           // The one-second delay lets the page finish appearing before the hidden
                           // HID entry takes focus.
                           Task.Run(async ()=>
                            {
                                await Task.Delay(1000);
                                Device.BeginInvokeOnMainThread(() => _keyboardEntry?.Focus());
                            });
                        }
                        else
                        {
                            // Leaving the page in HID mode removes focus from the entry.
                            Device.BeginInvokeOnMainThread(() => _keyboardEntry?.Unfocus());
                        }
                    }
                    else
                    {
                        // Outside HID mode, any change of IsPageVisible removes focus, because the
                        // entry is hidden then.
                        Device.BeginInvokeOnMainThread(() => _keyboardEntry?.Unfocus());
                    }

                }
                catch (Exception ex)
                {
                    Singleton<Logger>.Instance.Error($"{nameof(Scanner)}.{nameof(OnPropertyChanged)}: " + $"{propertyName} - " + ex.Message);
                }
            }

            base.OnPropertyChanged(propertyName);
        }
    }
}
