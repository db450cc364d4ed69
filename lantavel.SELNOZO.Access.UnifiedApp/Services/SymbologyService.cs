/*
 * Builds arrays and sequences of SymbologyInfo objects that describe which barcode symbologies the
 * reader uses. It draws on three sources: a fixed built-in list, the session held by
 * SessionService, and the configuration held by SettingsService. TranslateToClientSymbology
 * converts backend objects, and when it receives none it falls back to the session defaults. Those
 * defaults in turn fall back to the fixed list when the session supplies none. An empty input
 * therefore ends in the ten built-in entries only if the session also yields nothing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using lantavel.selnozo.access.TransObjects;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;

namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
    /// <summary>
    /// Provides the defined Symbology Info.
    /// </summary>
    public static class SymbologyService
    {
        #region Public Methods

        /// <summary>
        /// Gets the default symbologies used with the reader.
        /// </summary>
        /// <returns><see cref="SymbologyInfo[]"/></returns>
        internal static SymbologyInfo[] GetDefault()
        {
            // Ten entries are built fresh on each call, so callers may change the returned array
            // without affecting later calls.
            var symbologies = new List<SymbologyInfo>();

            // In each entry the two zeros sit where other calls pass minimum and maximum length.
            symbologies.Add(new SymbologyInfo(eSymbology.Aztec, 0, 0, false));
            symbologies.Add(new SymbologyInfo(eSymbology.Code128, 0, 0, false));
            symbologies.Add(new SymbologyInfo(eSymbology.Code39, 0, 0, false));
            // Datamatrix is the only built-in entry given true as the last argument; every other
            // entry gets false.
            symbologies.Add(new SymbologyInfo(eSymbology.Datamatrix, 0, 0, true));
            symbologies.Add(new SymbologyInfo(eSymbology.Ean_All, 0, 0, false));
            symbologies.Add(new SymbologyInfo(eSymbology.I2of5, 0, 0, false));
            symbologies.Add(new SymbologyInfo(eSymbology.Pdf417, 0, 0, false));
            symbologies.Add(new SymbologyInfo(eSymbology.Qrcode, 0, 0, false));
            symbologies.Add(new SymbologyInfo(eSymbology.D2of5, 0, 0, false));
            symbologies.Add(new SymbologyInfo(eSymbology.Code93, 0, 0, false));

            return symbologies.ToArray();
        }

        /// <summary>
        /// Gets the symbologies provided by <see cref="SessionService"/>.
        /// </summary>
        /// <returns></returns>
        private static SymbologyInfo[] GetDefaultFromSession()
        {
            ICollection<SymbologyInfo> symbologies = new List<SymbologyInfo>();

            foreach (var symbology in Singleton<SessionService>.Instance.Session.GetDefaultSymbologies())
            {
                // The session's own Enabled flag is carried over here, unlike
                // GetSessionSymbologies and TranslateToClientSymbology, which always pass true.
                symbologies.Add(new SymbologyInfo((int)symbology.Symbology, symbology.MinLength, symbology.MaxLength, symbology.Enabled));
            }

            // An empty session result would leave the reader with no symbologies, so the built-in
            // list replaces it.
            if (!symbologies.Any())
            {
                symbologies = GetDefault().ToList();
            }

            return symbologies.ToArray();
        }

        /// <summary>
        /// Gets the symbologies from the session.
        /// </summary>
        /// <returns>SymbologyInfo[]</returns>
        public static SymbologyInfo[] GetSessionSymbologies()
        {
            ICollection<SymbologyInfo> symbologies = new List<SymbologyInfo>();

            foreach (var symbology in Singleton<SessionService>.Instance.Session.SymbologySettings)
            {
                // Every configured setting is marked true, whatever the session holds, and an
                // empty settings list gives an empty array with no fallback.
                symbologies.Add(new SymbologyInfo((int)symbology.Symbology, symbology.minLength, symbology.maxLength, true));
            }

            return symbologies.ToArray();
        }

        /// <summary>
        /// Checks wether other symbologies should be disabled.
        /// </summary>
        /// <returns></returns>
        public static bool DisableOtherSymbologies()
        {
            try
            {
                return Singleton<SettingsService>.Instance.Config.disableOtherSymbologies;
            }
            catch (Exception)
            {
                // Any exception while reading the config, such as a null Config, makes the method
                // report true.
                return true;
            }
        }

        public static IEnumerable<ISymbologyInfo> GetSymbologiesFromIni()
        {
            // There is no try/catch here, so a failure to read Config propagates to the caller,
            // unlike DisableOtherSymbologies.
            return Singleton<SettingsService>.Instance.Config.SymbologyInfos;
        }

        /// <summary>
        /// Converts a <see cref="SymbologyInfo"/> from backend to a <see cref="ISymbologyInfo"/> client object.
        /// </summary>
        /// <param name="symbologyInfo">The backend object to translate.</param>
        /// <returns></returns>
        internal static IEnumerable<ISymbologyInfo> TranslateToClientSymbology(IEnumerable<selnozo.access.TransObjects.SymbologyInfo> symbologyInfo)
        {
            ICollection<ISymbologyInfo> translated = new List<ISymbologyInfo>();

            foreach (var symbolInfo in symbologyInfo)
            {
                // The backend enum is cast to int to pick the int-based constructor, and each
                // translated entry is forced to true.
                translated.Add(new SymbologyInfo((int)symbolInfo.Symbology, symbolInfo.MinLength, symbolInfo.MaxLength, true));
            }

            if (!translated.Any())
            {
                // The array returned by GetDefaultFromSession is assigned directly, since arrays
                // implement ICollection.
                translated = GetDefaultFromSession();
            }

            return translated;
        }

        #endregion Public Methods
    }
}
