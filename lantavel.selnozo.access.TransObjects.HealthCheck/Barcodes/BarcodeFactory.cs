/*
 * Chooses the parser for a barcode string by trying one prototype per issuer in turn. The
 * prototypes sit in a static dictionary built once and shared by all factories. Whichever factory
 * calls Init first therefore supplies the provider used by every prototype and by every parser
 * cloned from them.
 */
using System.Collections.Generic;

namespace lantavel.selnozo.access.TransObjects.HealthCheck.Barcodes
{
    internal class BarcodeFactory
    {
        private IPublicKeyProvider _pubKeyProvider;
        private static readonly object _TypeCheckerLock = new object();
        private static Dictionary<eGreenPassIssuer, BarcodeBase> _TypeCheckers;

        internal BarcodeFactory()
        {

        }
        internal BarcodeFactory(IPublicKeyProvider pubKeyProvider)
        {
            _pubKeyProvider = pubKeyProvider;
        }

        /// <summary>
        /// Uses double-checked initialization: the lock stops concurrent first calls from building
        /// two dictionaries, and Volatile.Write publishes the dictionary only once it is completely
        /// filled.
        /// </summary>
        private void Init()
        {
            if (_TypeCheckers != null)
                return;
            lock (_TypeCheckerLock)
            {
                if (_TypeCheckers != null)
                    return;
                var checkers = new Dictionary<eGreenPassIssuer, BarcodeBase>();
                checkers.Add(eGreenPassIssuer.LifeBrain, new LifebrainBarcode("", _pubKeyProvider));
                checkers.Add(eGreenPassIssuer.RockDoc, new RockDocBarcode("", _pubKeyProvider));
                checkers.Add(eGreenPassIssuer.BaerCode, new BaerCodeBarcode("", _pubKeyProvider));
                checkers.Add(eGreenPassIssuer.EUDGC, new EUDGCBarcode("", _pubKeyProvider));
                checkers.Add(eGreenPassIssuer.CHLight, new CHLightBarcode("", _pubKeyProvider));
                System.Threading.Volatile.Write(ref _TypeCheckers, checkers);

            }

        }

        /// <summary>
        /// The first prototype, in dictionary enumeration order, whose IsOfType accepts the string
        /// wins; the method returns a fresh instance for that string, or null if no type matches.
        /// </summary>
        internal BarcodeBase ParseBarcode(string inStr, System.Diagnostics.Stopwatch sw)
        {
            Init();
            foreach (var c in _TypeCheckers.Values)
            {
                if (c.IsOfType(inStr))
                {
                    return c.CreateNewInstance(inStr);
                }
            }
            return null;
        }

        /// <summary>
        /// Returns the shared prototype itself, not a copy, so changes to it affect every later
        /// parse.
        /// </summary>
        internal BarcodeBase GetBarcodeParserPrototype(eGreenPassIssuer issuer)
        {
            Init();
            if (_TypeCheckers.ContainsKey(issuer))
                return _TypeCheckers[issuer];
            return null;
        }
    }
}
