// Stands in for the Android device the app runs on: installs the app from its manifest, starts MainApplication
// and the launcher activity, runs the main thread's loop, and carries out what a user does on the device
// (reads a barcode with the device's reader or camera, holds an NFC tag, taps, types, presses back).
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using Android.App;
using Android.OS;
using Android.Runtime;
using MetaKeyStates = Android.Views.MetaKeyStates;
using MotionEvent = Android.Views.MotionEvent;
using MotionEventActions = Android.Views.MotionEventActions;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;
using lantavel.SELNOZO.Access.UnifiedApp.Droid;

namespace AndroidStart
{
    public sealed class AndroidDevice
    {
        private InputView _lastTyped;

        /// <param name="deviceDirectory">The device's storage (app data, preferences, sdcard).</param>
        /// <param name="hardwareScanner">A Zebra device with its built-in scanner; otherwise a phone that reads barcodes with its camera.</param>
        public AndroidDevice(string deviceDirectory, bool hardwareScanner)
        {
            AndroidHost.DeviceDirectory = deviceDirectory;
            HardwareScanner = hardwareScanner;
            if (hardwareScanner)
            {
                Build.Manufacturer = "Zebra Technologies";
                Build.Model = "TC52";
            }
            else AndroidHost.PackageManager.SystemFeatures.Add("android.hardware.camera.flash"); // a phone's camera has a flash (the torch)
        }

        public bool HardwareScanner { get; }

        /// <summary>Installs the app as its manifest says; the manifest's normal permissions are granted now, the dangerous
        /// ones (camera, storage, location) when the app asks and the user allows. The app's files (LocalApplicationData)
        /// go to its data folder, as on a device.</summary>
        public void Install()
        {
            AndroidHost.LoadManifest(Path.Combine(AppContext.BaseDirectory, "Properties", "AndroidManifest.xml"));
            AndroidHost.PackageManager.InstalledPackages[AndroidHost.PackageName] = null; // sideloaded: no installer package
            AndroidHost.PackageManager.SystemFeatures.Add("android.hardware.telephony"); // the device can dial
            string files = Path.Combine(AndroidHost.DataDirectory, "files");
            Directory.CreateDirectory(files);
            System.Environment.SetEnvironmentVariable("XDG_DATA_HOME", files);
        }

        /// <summary>The launcher icon is tapped: the application is created on this thread (the main thread) and the launcher activity started.</summary>
        public void Launch()
        {
            AndroidHost.StartApplication(typeof(MainApplication));
            Android.App.Application.Context.StartActivity(AndroidHost.LauncherIntent(typeof(MainApplication).Assembly));
        }

        /// <summary>Runs the main thread's loop for <paramref name="millis"/> ms.</summary>
        public void Run(int millis) => Looper.MainLooper.RunFor(millis);

        /// <summary>The page the user sees (null while no Forms activity is on top).</summary>
        public Page VisiblePage => (AndroidHost.CurrentActivity as FormsAppCompatActivity)?.VisiblePage;

        public string ScreenText => PageText + DialogText;

        /// <summary>The visible page, or the Settings app's App info screen while it is on top.</summary>
        public string PageText => AndroidHost.CurrentActivity is AppInfoActivity info ? Screen.RenderAppInfo(info) : Screen.Render(VisiblePage, new Dialog[0]);

        public string DialogText => Screen.RenderDialogs(AndroidHost.Dialogs);

        /// <summary>Carries out one user action (see Program's usage). Returns null when done, otherwise why it could not
        /// be done (yet), e.g. the element is not on screen. An element named by a part of its text is taken only on the
        /// <paramref name="lastTry"/>, once the user has waited for one named exactly.</summary>
        public string Execute(string line, bool lastTry)
        {
            line = line.Trim();
            int sp = line.IndexOf(' ');
            string verb = (sp < 0 ? line : line.Substring(0, sp)).ToLowerInvariant();
            string arg = sp < 0 ? "" : line.Substring(sp + 1).Trim();
            switch (verb)
            {
                case "scan": return Scan(arg);
                case "nfc": return Nfc(arg);
                case "tap": return Tap(arg, lastTry);
                case "drag": return Drag(arg, lastTry);
                case "swipe": return Swipe(arg.ToLowerInvariant());
                case "type": return Type(arg);
                case "enter":
                    if (_lastTyped != null && (VisiblePage == null || !Screen.Elements(VisiblePage).Contains(_lastTyped))) return "no entry typed into on this screen";
                    if (_lastTyped is Entry entry) { ((IEntryController)entry).SendCompleted(); return null; }
                    if (_lastTyped is SearchBar search) { ((ISearchBarController)search).OnSearchButtonPressed(); return null; }
                    return "no entry typed into";
                case "back": AndroidHost.PressBack(); return null;
                default: return "unknown command: " + verb;
            }
        }

        private string Scan(string data)
        {
            if (data.Length == 0) return "scan what?";
            if (HardwareScanner)
                return Symbol.XamarinEMDK.EmdkDevice.Scan(data, Symbol.XamarinEMDK.Barcode.LabelType.Qrcode) ? null : "the scanner is not reading";
            // the camera shows the code to the scan view that is open: ZXing's, or Scandit's (which has no licence here)
            bool read = ZXing.Mobile.DeviceCamera.ShowBarcode(data) != null || ScanditBarcodePicker.Android.ScanditCamera.Show(data);
            return read ? null : "no camera view decodes";
        }

        private static string Nfc(string hex)
        {
            hex = new string(hex.Where(Uri.IsHexDigit).ToArray());
            if (hex.Length == 0 || hex.Length % 2 != 0) return "nfc <tag id in hex>";
            var id = Enumerable.Range(0, hex.Length / 2).Select(i => Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray();
            if (AndroidHost.Nfc == null) return "the device has no NFC";
            return AndroidHost.Nfc.DeliverTag(new Android.Nfc.Tag(id, new Android.Nfc.NdefMessage())) ? null : "no app listens for NFC tags";
        }

        private string Tap(string text, bool anyPart)
        {
            if (text.Length == 0) return "tap what?";
            if (AndroidHost.CurrentActivity is AppInfoActivity info && AndroidHost.Dialogs.Count == 0)
                return info.Allow(text) ? null : "not on screen: " + text;
            var dialog = AndroidHost.Dialogs.LastOrDefault() as AlertDialog;
            if (dialog != null)
            {
                var button = Screen.DialogButtons(dialog).FirstOrDefault(b => string.Equals(b.Text, text, StringComparison.OrdinalIgnoreCase));
                if (button != null) { button.PerformClick(); return null; }
                int item = dialog.Items.ToList().FindIndex(i => string.Equals(i, text, StringComparison.OrdinalIgnoreCase));
                if (item < 0 && int.TryParse(text, out int n) && n >= 1 && n <= dialog.Items.Count) item = n - 1;
                if (item >= 0) { dialog.ClickItem(item); return null; }
                return "not in the dialog: " + text;
            }
            var page = VisiblePage;
            var element = page == null ? null : Screen.FindByText(page, text, anyPart);
            if (element == null) return "not on screen: " + text;
            element = Screen.ControlNamedBy(page, element) ?? element;
            if (element is Switch || element is Picker)
            {
                if (!((View)element).IsEnabled) return "disabled: " + text;
                if (element is Switch sw) sw.IsToggled = !sw.IsToggled;
                else OpenPicker((Picker)element, text);
                return null;
            }
            if (element is Button b)
            {
                if (!b.IsEnabled) return "disabled: " + text;
                ((IButtonController)b).SendPressed();
                ((IButtonController)b).SendReleased();
                ((IButtonController)b).SendClicked();
                return null;
            }
            if (element is VisualElement touched && touched.IsEnabled && Touch(touched, 0, 0)) return null;
            for (Element e = element; e != null; e = e.Parent)
            {
                if (e is VisualElement ve && !ve.IsEnabled) return "disabled: " + text;
                if (e is View v && v.GestureRecognizers.OfType<TapGestureRecognizer>().FirstOrDefault() is TapGestureRecognizer tap)
                {
                    tap.SendTapped(v);
                    return null;
                }
            }
            return "nothing happens on tapping: " + text;
        }

        /// <summary>A finger on the element's view (its renderer): down, moved by (dx, dy) pixels in steps, up. False when the
        /// view does not take the touch (its OnTouchEvent declines the down).</summary>
        private bool Touch(VisualElement element, float dx, float dy)
        {
            var view = Platform.GetRenderer(element)?.View;
            if (view == null) return false;
            float x = view.GetX(), y = view.GetY();
            long downTime = System.Environment.TickCount64;
            if (!view.DispatchTouchEvent(MotionEvent.Obtain(downTime, downTime, MotionEventActions.Down, x, y, MetaKeyStates.None))) return false;
            int steps = dx != 0 || dy != 0 ? 5 : 0;
            for (int i = 1; i <= steps; i++)
            {
                Run(20);
                view.DispatchTouchEvent(MotionEvent.Obtain(downTime, System.Environment.TickCount64, MotionEventActions.Move, x + dx * i / steps, y + dy * i / steps, MetaKeyStates.None));
            }
            Run(20);
            view.DispatchTouchEvent(MotionEvent.Obtain(downTime, System.Environment.TickCount64, MotionEventActions.Up, x + dx, y + dy, MetaKeyStates.None));
            return true;
        }

        /// <summary>drag &lt;element&gt; &lt;dx&gt; &lt;dy&gt;: the element (by text or AutomationId) is pressed and moved by dx, dy pixels.</summary>
        private string Drag(string arg, bool anyPart)
        {
            var parts = arg.Split(' ', StringSplitOptions.RemoveEmptyEntries);
            if (parts.Length < 3 || !float.TryParse(parts[parts.Length - 2], NumberStyles.Float, CultureInfo.InvariantCulture, out float dx)
                || !float.TryParse(parts[parts.Length - 1], NumberStyles.Float, CultureInfo.InvariantCulture, out float dy))
                return "drag <element> <dx> <dy>";
            string name = string.Join(" ", parts.Take(parts.Length - 2)).Trim('"');
            var page = VisiblePage;
            var element = page == null ? null : Screen.FindByText(page, name, anyPart) as VisualElement;
            if (element == null) return "not on screen: " + name;
            if (!element.IsEnabled) return "disabled: " + name;
            return Touch(element, dx, dy) ? null : "does not move: " + name;
        }

        /// <summary>As the picker's renderer does on a device: a dialog lists the items, a tap on one picks it.</summary>
        private static void OpenPicker(Picker picker, string caption)
        {
            new AlertDialog.Builder(AndroidHost.CurrentActivity)
                .SetTitle(string.IsNullOrEmpty(picker.Title) ? caption : picker.Title)
                .SetItems(picker.Items.ToArray(), (s, e) => picker.SelectedIndex = e.Which)
                .SetNegativeButton("Cancel", null)
                .Show();
        }

        /// <summary>swipe left|right: the finger moves across the page's carousel, which shows its next (left) or previous (right) page.</summary>
        private string Swipe(string direction)
        {
            int step = direction == "left" ? 1 : direction == "right" ? -1 : 0;
            if (step == 0) return "swipe left|right";
            var carousel = VisiblePage == null ? null : Screen.Elements(VisiblePage).OfType<CarouselView.FormsPlugin.Abstractions.CarouselViewControl>().FirstOrDefault();
            if (carousel == null) return "nothing to swipe on screen";
            int pages = carousel.ItemsSource?.Cast<object>().Count() ?? 0;
            if (!carousel.IsSwipeEnabled || carousel.Position + step < 0 || carousel.Position + step >= pages) return "nothing happens on swiping " + direction;
            carousel.Position += step;
            return null;
        }

        private string Type(string arg)
        {
            string name, text;
            if (arg.StartsWith("\""))
            {
                int end = arg.IndexOf('"', 1);
                if (end < 0) return "type <entry> <text>";
                name = arg.Substring(1, end - 1);
                text = arg.Substring(end + 1).TrimStart();
            }
            else
            {
                int sp = arg.IndexOf(' ');
                name = sp < 0 ? arg : arg.Substring(0, sp);
                text = sp < 0 ? "" : arg.Substring(sp + 1);
            }
            var page = VisiblePage;
            var entry = page == null ? null : Screen.FindEntry(page, name);
            if (entry == null) return "no such entry: " + name;
            if (!entry.IsEnabled || entry.IsReadOnly) return "read-only: " + name;
            entry.Text = text;
            _lastTyped = entry;
            return null;
        }
    }
}
