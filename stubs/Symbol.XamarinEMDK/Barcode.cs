// Stand-in for Zebra EMDK for Xamarin's barcode API (Symbol.XamarinEMDK.Barcode): BarcodeManager, Scanner with
// its Data/Status events, ScanDataCollection, StatusData and ScannerConfig (decoders on/off, lengths).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;

namespace Symbol.XamarinEMDK.Barcode
{
    public enum ScannerResults { Success, Failure, ScannerNotEnabled, ScannerInUse, ScanDataFailure, Canceled, AlreadyScanning, ScannerDeinitFailure, InvalidValue, FeatureNotSupported }

    public enum LabelType
    {
        Unknown, Code39, Codabar, Code128, D2of5, Iata2of5, I2of5, Code93, Upca, Upce0, Upce1, Ean8, Ean13, Msi, Ean128, Trioptic39,
        Bookland, Coupon, Databar14, DatabarLim, DatabarExp, Pdf417, Micropdf, Maxicode, Datamatrix, Qrcode, Microqr, Aztec,
        Code11, Chinese2of5, Korean3of5, Matrix2of5, Tlc39, Us4state, Us4stateFics, Usplanet, Uspostnet, Ukpostal, Jappostal,
        Auspostal, Dutchpostal, Canpostal, Hanxin, Gs1Datamatrix, Gs1Qrcode, Mailmark, Signature, Ocra, Ocrb,
    }

    public class ScannerException : Exception
    {
        public ScannerException(ScannerResults result) : base(result.ToString()) { Result = result; }

        public ScannerResults Result { get; }
    }

    public class ScannerInfo : Java.Lang.Object
    {
        internal ScannerInfo(string friendlyName, bool isDefault) { FriendlyName = friendlyName; IsDefaultScanner = isDefault; }

        public string FriendlyName { get; }
        public bool IsDefaultScanner { get; }
        /// <summary>
        /// Always reports true in this stub, whereas the real ScannerInfo reports whether the
        /// scanner is actually connected at the time.
        /// </summary>
        public bool IsConnected => true;
    }

    public class BarcodeManager : Java.Lang.Object
    {
        private readonly List<Scanner> _devices = new List<Scanner>();

        internal BarcodeManager() { }

        public enum ConnectionState { Connected, Disconnected }

        public class ScannerConnectionEventArgs : EventArgs
        {
            public ScannerConnectionEventArgs(ScannerInfo p0, ConnectionState p1) { P0 = p0; P1 = p1; }
            public ScannerInfo P0 { get; }
            public ConnectionState P1 { get; }
        }

        /// <summary>
        /// Never raised in this stub, whereas the real BarcodeManager raises it when a scanner
        /// connects or disconnects.
        /// </summary>
        public event EventHandler<ScannerConnectionEventArgs> Connection;

        /// <summary>
        /// This stub lists only the single default scanner, whereas the real BarcodeManager lists
        /// each scanner the device supports.
        /// </summary>
        public IList<ScannerInfo> SupportedDevicesInfo => new List<ScannerInfo> { EmdkDevice.DefaultScanner };

        public Scanner GetDevice(ScannerInfo scannerInfo)
        {
            var scanner = new Scanner(scannerInfo);
            _devices.Add(scanner);
            return scanner;
        }


        internal void ReleaseAll()
        {
            foreach (var d in _devices.ToArray()) d.Release();
            _devices.Clear();
        }
    }

    public class StatusData : Java.Lang.Object
    {
        public enum ScannerStates { Disabled, Idle, Waiting, Scanning, Error }

        internal StatusData(ScannerStates state, string friendlyName) { State = state; FriendlyName = friendlyName; }

        public ScannerStates State { get; }
        public string FriendlyName { get; }
    }

    public class ScanDataCollection : Java.Lang.Object
    {
        private readonly List<ScanData> _data;

        internal ScanDataCollection(ScannerResults result, List<ScanData> data) { Result = result; _data = data; }

        public ScannerResults Result { get; }

        public IList<ScanData> GetScanData() => _data;

        public class ScanData : Java.Lang.Object
        {
            internal ScanData(string data, LabelType labelType) { Data = data; LabelType = labelType; }
            public string Data { get; }
            public LabelType LabelType { get; }
        }
    }

    public class Scanner : Java.Lang.Object
    {
        public enum TriggerTypes { Hard, SoftOnce, SoftAlways }

        public class DataEventArgs : EventArgs
        {
            public DataEventArgs(ScanDataCollection p0) { P0 = p0; }
            public ScanDataCollection P0 { get; }
        }

        public class StatusEventArgs : EventArgs
        {
            public StatusEventArgs(StatusData p0) { P0 = p0; }
            public StatusData P0 { get; }
        }

        private readonly object _lock = new object();
        private ScannerConfig _config = new ScannerConfig();
        private bool _released;

        internal static Scanner Active { get; private set; }

        internal Scanner(ScannerInfo info) { ScannerInfo = info; }

        public event EventHandler<DataEventArgs> Data;
        public event EventHandler<StatusEventArgs> Status;

        public ScannerInfo ScannerInfo { get; }
        public bool IsEnabled { get; private set; }
        public bool IsReadPending { get; private set; }
        public TriggerTypes TriggerType { get; set; } = TriggerTypes.Hard;

        public void Enable()
        {
            CheckReleased();
            if (IsEnabled) return;
            IsEnabled = true;
            Active = this;
            PostStatus(StatusData.ScannerStates.Idle);
        }

        public void Disable()
        {
            CheckReleased();
            lock (_lock) { IsEnabled = false; IsReadPending = false; }
            if (Active == this) Active = null;
            PostStatus(StatusData.ScannerStates.Disabled);
        }

        public void Release()
        {
            if (_released) return;
            if (IsEnabled) Disable();
            _released = true;
        }

        /// <summary>Submits a read; the scan happens when the trigger is pulled (or at once for a soft trigger).</summary>
        public void Read()
        {
            CheckReleased();
            lock (_lock)
            {
                if (!IsEnabled) throw new ScannerException(ScannerResults.ScannerNotEnabled);
                if (IsReadPending) throw new ScannerException(ScannerResults.AlreadyScanning);
                IsReadPending = true;
            }
            PostStatus(TriggerType == TriggerTypes.Hard ? StatusData.ScannerStates.Waiting : StatusData.ScannerStates.Scanning);
        }

        public void CancelRead()
        {
            CheckReleased();
            bool was;
            lock (_lock) { was = IsReadPending; IsReadPending = false; }
            if (was) PostStatus(StatusData.ScannerStates.Idle);
        }

        public ScannerConfig GetConfig()
        {
            CheckReleased();
            if (!IsEnabled) throw new ScannerException(ScannerResults.ScannerNotEnabled);
            return _config.Copy();
        }

        public void SetConfig(ScannerConfig config)
        {
            CheckReleased();
            if (!IsEnabled) throw new ScannerException(ScannerResults.ScannerNotEnabled);
            _config = config.Copy();
        }

        internal bool Decode(string data, LabelType labelType)
        {
            lock (_lock)
            {
                if (!IsEnabled || !IsReadPending || !_config.DecoderParams.Accepts(labelType, data)) return false;
                IsReadPending = false;
            }
            var collection = new ScanDataCollection(ScannerResults.Success, new List<ScanDataCollection.ScanData> { new ScanDataCollection.ScanData(data, labelType) });
            // EMDK calls back on its own thread.
            Task.Run(() =>
            {
                Data?.Invoke(this, new DataEventArgs(collection));
                Status?.Invoke(this, new StatusEventArgs(new StatusData(StatusData.ScannerStates.Idle, ScannerInfo.FriendlyName)));
            }).Wait();
            return true;
        }

        private void PostStatus(StatusData.ScannerStates state)
        {
            var status = new StatusData(state, ScannerInfo.FriendlyName);
            Task.Run(() => Status?.Invoke(this, new StatusEventArgs(status)));
        }

        private void CheckReleased()
        {
            if (_released) throw new ScannerException(ScannerResults.Failure);
        }
    }

    public class ScannerConfig : Java.Lang.Object
    {
        public enum CharacterSet { Auto, Utf8, Iso88591, Shiftjis, Gb18030 }

        public enum DecodeAudioFeedbackMode { Disable, LocalAndRemote, RemoteOnly }

        public ReaderParameters ReaderParams { get; private set; } = new ReaderParameters();
        public ScanParameters ScanParams { get; private set; } = new ScanParameters();
        public DecoderParameters DecoderParams { get; private set; } = new DecoderParameters();

        internal ScannerConfig Copy() => new ScannerConfig
        {
            ReaderParams = new ReaderParameters { ReaderSpecific = { ImagerSpecific = { CharacterSetSelection = ReaderParams.ReaderSpecific.ImagerSpecific.CharacterSetSelection } } },
            ScanParams = (ScanParameters)ScanParams.MemberwiseCopy(),
            DecoderParams = DecoderParams.Copy(),
        };

        public class ReaderParameters
        {
            public ReaderSpecificParameters ReaderSpecific { get; } = new ReaderSpecificParameters();
        }

        public class ReaderSpecificParameters
        {
            public ImagerSpecificParameters ImagerSpecific { get; } = new ImagerSpecificParameters();
        }

        public class ImagerSpecificParameters
        {
            public CharacterSet CharacterSetSelection { get; set; } = CharacterSet.Auto;
        }

        public class ScanParameters
        {
            public DecodeAudioFeedbackMode DecodeAudioFeedbackMode { get; set; } = DecodeAudioFeedbackMode.LocalAndRemote;
            public string DecodeAudioFeedbackUri { get; set; } = "system/media/audio/notifications/decode.ogg";
            public bool DecodeHapticFeedback { get; set; } = true;
            internal object MemberwiseCopy() => MemberwiseClone();
        }

        /// <summary>One decoder: on/off and, for variable-length codes, its length limits (0 = any).</summary>
        public class Decoder
        {
            internal Decoder(bool enabled, params LabelType[] labelTypes) { Enabled = enabled; LabelTypes = labelTypes; }
            internal LabelType[] LabelTypes { get; }
            public bool Enabled { get; set; }
            public int Length1 { get; set; }
            public int Length2 { get; set; }

            internal bool Accepts(string data)
            {
                if (!Enabled) return false;
                if (Length1 <= 0 && Length2 <= 0) return true;
                int min = Math.Min(Length1, Length2), max = Math.Max(Length1, Length2);
                return data.Length >= min && data.Length <= max;
            }

            internal Decoder Copy() => new Decoder(Enabled, LabelTypes) { Length1 = Length1, Length2 = Length2 };
        }

        public class DecoderParameters
        {
            public Decoder AustralianPostal { get; private set; } = new Decoder(false, LabelType.Auspostal);
            public Decoder Aztec { get; private set; } = new Decoder(true, LabelType.Aztec);
            public Decoder CanadianPostal { get; private set; } = new Decoder(false, LabelType.Canpostal);
            public Decoder Chinese2of5 { get; private set; } = new Decoder(false, LabelType.Chinese2of5);
            public Decoder CodaBar { get; private set; } = new Decoder(true, LabelType.Codabar);
            public Decoder Code11 { get; private set; } = new Decoder(false, LabelType.Code11);
            public Decoder Code128 { get; private set; } = new Decoder(true, LabelType.Code128, LabelType.Ean128);
            public Decoder Code39 { get; private set; } = new Decoder(true, LabelType.Code39);
            public Decoder Code93 { get; private set; } = new Decoder(false, LabelType.Code93);
            public Decoder CompositeAB { get; private set; } = new Decoder(false);
            public Decoder CompositeC { get; private set; } = new Decoder(false);
            public Decoder D2of5 { get; private set; } = new Decoder(false, LabelType.D2of5, LabelType.Iata2of5);
            public Decoder DataMatrix { get; private set; } = new Decoder(true, LabelType.Datamatrix);
            public Decoder DutchPostal { get; private set; } = new Decoder(false, LabelType.Dutchpostal);
            public Decoder Ean13 { get; private set; } = new Decoder(true, LabelType.Ean13, LabelType.Bookland);
            public Decoder Ean8 { get; private set; } = new Decoder(true, LabelType.Ean8);
            public Decoder Gs1Databar { get; private set; } = new Decoder(true, LabelType.Databar14);
            public Decoder Gs1DatabarExp { get; private set; } = new Decoder(true, LabelType.DatabarExp);
            public Decoder Gs1DatabarLim { get; private set; } = new Decoder(false, LabelType.DatabarLim);
            public Decoder Gs1Datamatrix { get; private set; } = new Decoder(false, LabelType.Gs1Datamatrix);
            public Decoder Gs1QrCode { get; private set; } = new Decoder(false, LabelType.Gs1Qrcode);
            public Decoder HanXin { get; private set; } = new Decoder(false, LabelType.Hanxin);
            public Decoder I2of5 { get; private set; } = new Decoder(false, LabelType.I2of5);
            public Decoder JapanesePostal { get; private set; } = new Decoder(false, LabelType.Jappostal);
            public Decoder Korean3of5 { get; private set; } = new Decoder(false, LabelType.Korean3of5);
            public Decoder MailMark { get; private set; } = new Decoder(false, LabelType.Mailmark);
            public Decoder Matrix2of5 { get; private set; } = new Decoder(false, LabelType.Matrix2of5);
            public Decoder MaxiCode { get; private set; } = new Decoder(true, LabelType.Maxicode);
            public Decoder MicroPDF { get; private set; } = new Decoder(false, LabelType.Micropdf);
            public Decoder MicroQR { get; private set; } = new Decoder(true, LabelType.Microqr);
            public Decoder Msi { get; private set; } = new Decoder(false, LabelType.Msi);
            public Decoder OcrA { get; private set; } = new Decoder(false, LabelType.Ocra);
            public Decoder OcrB { get; private set; } = new Decoder(false, LabelType.Ocrb);
            public Decoder Pdf417 { get; private set; } = new Decoder(true, LabelType.Pdf417);
            public Decoder QrCode { get; private set; } = new Decoder(true, LabelType.Qrcode);
            public Decoder Signature { get; private set; } = new Decoder(false, LabelType.Signature);
            public Decoder Tlc39 { get; private set; } = new Decoder(false, LabelType.Tlc39);
            public Decoder TriOptic39 { get; private set; } = new Decoder(false, LabelType.Trioptic39);
            public Decoder UkPostal { get; private set; } = new Decoder(false, LabelType.Ukpostal);
            public Decoder Upca { get; private set; } = new Decoder(true, LabelType.Upca);
            public Decoder Upce0 { get; private set; } = new Decoder(true, LabelType.Upce0);
            public Decoder Upce1 { get; private set; } = new Decoder(false, LabelType.Upce1);
            public Decoder Us4State { get; private set; } = new Decoder(false, LabelType.Us4state);
            public Decoder Us4StateFics { get; private set; } = new Decoder(false, LabelType.Us4stateFics);
            public Decoder UsPlanet { get; private set; } = new Decoder(false, LabelType.Usplanet);
            public Decoder UsPostNet { get; private set; } = new Decoder(false, LabelType.Uspostnet);

            private IEnumerable<PropertyInfo> DecoderProperties =>
                typeof(DecoderParameters).GetProperties().Where(p => p.PropertyType == typeof(Decoder));

            internal bool Accepts(LabelType labelType, string data)
            {
                var decoder = DecoderProperties.Select(p => (Decoder)p.GetValue(this)).FirstOrDefault(d => d.LabelTypes.Contains(labelType));
                return decoder != null && decoder.Accepts(data);
            }

            internal DecoderParameters Copy()
            {
                var copy = new DecoderParameters();
                foreach (var p in DecoderProperties) p.SetValue(copy, ((Decoder)p.GetValue(this)).Copy());
                return copy;
            }
        }
    }
}
