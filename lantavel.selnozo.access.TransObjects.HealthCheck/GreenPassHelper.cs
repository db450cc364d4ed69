/*
 * Parses green-pass barcode strings through one lazily created, process-wide BarcodeFactory and
 * checks the parsed data against issuer, proof-type and age settings. Parsing goes from the string
 * to a factory-chosen barcode and then to GreenPassData. The result can be merged with the
 * previously scanned pass of the same person, which carries a second proof in the Additional
 * fields. CheckGreenPass runs a chain of stages in which each stage acts only while the result is
 * still valid, so the first failure decides. The factory is built from the first key provider ever
 * passed, and CheckGreenPass needs a parse call to have created it.
 */
using lantavel.selnozo.access.TransObjects.HealthCheck.Barcodes;
using System;
using System.Diagnostics;

namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    public class GreenPassHelper
    {
        #region Properties

        /// <summary>
        /// Guards the one-time creation of _Factory in Init.
        /// </summary>
        private static readonly object _FactoryLock = new object();
        /// <summary>
        /// Stays null until the first parse. After that it is shared by all calls and threads and
        /// is never replaced, so later providers are ignored.
        /// </summary>
        private static BarcodeFactory _Factory = null;

        #endregion Properties

        #region Public Methods

        public static bool IsGreenPassBarcode(string instr, IPublicKeyProvider publicKeyProvider)
        {
            // Strings shorter than 50 characters are rejected without parsing.
            if (string.IsNullOrEmpty(instr) || instr.Length < 50)
            {
                return false;
            }

            // Parses without signature verification. Only a non-null result with an issuer other
            // than Unset counts as a green pass.
            var data = ParseGreenPassInternal(instr, false, publicKeyProvider, null);

            if (data == null || data.Issuer == eGreenPassIssuer.Unset)
            {
                return false;
            }

            return true;
        }

        public static GreenPassData ParseGreenPass(string inStr, IPublicKeyProvider publicKeyProvider)
        {
            return ParseGreenPassInternal(inStr, true, publicKeyProvider, null);
        }

        /// <summary>
        /// Passing the pass scanned just before lets a second proof of the same person be attached
        /// to the result, as MergeGreenPasses describes.
        /// </summary>
        public static GreenPassData ParseGreenPass(string inStr, IPublicKeyProvider publicKeyProvider, GreenPassData curGreenPass)
        {
            return ParseGreenPassInternal(inStr, true, publicKeyProvider, curGreenPass);
        }
        #endregion Public Methods

        #region Private Methods

        private static void Init(IPublicKeyProvider pubKeyProvider)
        {
            // This is double-checked locking. The outer test skips the lock once the factory
            // exists, and the inner test stops two threads that both saw null from each creating a
            // factory.
            if (_Factory == null)
            {
                lock (_FactoryLock)
                {
                    if (_Factory == null)
                    {
                        _Factory = new BarcodeFactory(pubKeyProvider);
                    }
                }
            }

        }

        private static GreenPassData ParseGreenPassInternal(string inStr, bool verifySignatureIfSupported, IPublicKeyProvider pubKeyProvider, GreenPassData curGreenPass)
        {
            // The same stopwatch is handed to both parsing steps.
            Stopwatch s = Stopwatch.StartNew();
            // Init runs before the empty check, so even an empty string creates the factory.
            Init(pubKeyProvider);

            if (string.IsNullOrEmpty(inStr))
            {
                return null;
            }

            BarcodeBase barcode = _Factory.ParseBarcode(inStr, s);

            if (barcode == null)
            {
                return null;
            }

            GreenPassData result = barcode.ParseBarcode(verifySignatureIfSupported, s);
            if (curGreenPass != null)
            {
                result = MergeGreenPasses(curGreenPass, result);
            }
            return result;
        }

        /// <summary>
        /// Changes and returns newGreenPass. If either pass lacks full personal data, the new pass
        /// is returned untouched.
        /// </summary>
        private static GreenPassData MergeGreenPasses(GreenPassData oldGreenPass, GreenPassData newGreenPass)
        {
            if (oldGreenPass == null || !oldGreenPass.ContainsFullPersonalData || newGreenPass == null || !newGreenPass.ContainsFullPersonalData)
            {
                return newGreenPass;
            }

            // Reconciles multi-part first names. When last name and birth date match and one first
            // name is a prefix of the other, the new pass takes the old first name. For example,
            // old "Anna Maria" and new "Anna" give "Anna Maria", so the identity test below
            // matches.
            if (newGreenPass.FirstName.Contains(" ") || oldGreenPass.FirstName.Contains(" "))
            {
                if (newGreenPass.FirstName != oldGreenPass.FirstName && newGreenPass.LastName == oldGreenPass.LastName && newGreenPass.DateOfBirth == oldGreenPass.DateOfBirth)
                {
                    if (newGreenPass.FirstName.StartsWith(oldGreenPass.FirstName) || oldGreenPass.FirstName.StartsWith(newGreenPass.FirstName))
                    {
                        newGreenPass.FirstName = oldGreenPass.FirstName;
                    }
                }

            }

            // Only an exact match of first name, last name and birth date copies the old pass's
            // proof into the Additional fields. The old pass's own Additional fields are not
            // carried over, so at most one earlier proof is kept.
            if (newGreenPass.FirstName == oldGreenPass.FirstName && newGreenPass.LastName == oldGreenPass.LastName && newGreenPass.DateOfBirth == oldGreenPass.DateOfBirth)
            {
                //save stuff from old greenpass

                newGreenPass.AdditionalIssuer = oldGreenPass.Issuer;
                newGreenPass.AdditionalTypeOfProof = oldGreenPass.TypeOfProof;
                newGreenPass.AdditionalBarcodeMD5 = oldGreenPass.BarcodeMD5;
                newGreenPass.AdditionalPrimaryIdentifier = oldGreenPass.PrimaryIdentifier;
                newGreenPass.AdditionalSecondaryIdentifier = oldGreenPass.SecondaryIdentifier;
                newGreenPass.AdditionalSupportsSignatureValidation = oldGreenPass.SupportsSignatureValidation;
                newGreenPass.AdditionalSignedProof = oldGreenPass.SignedProof;
                newGreenPass.AdditionalTestDateUTC = oldGreenPass.TestDateUTC;
                newGreenPass.AdditionalVaccineType = oldGreenPass.VaccineType;
                newGreenPass.AdditionalNoOfVaccinations = oldGreenPass.NoOfVaccinations;
                newGreenPass.AdditionalTotalNoOfVaccinations = oldGreenPass.TotalNoOfVaccinations;
                newGreenPass.AdditionalNegative = oldGreenPass.Negative;
                newGreenPass.AdditionalRecoverd = oldGreenPass.Recoverd;
            }

            return newGreenPass;

        }

        /// <summary>
        /// As side effects, this sets passData.Details and may set
        /// passData.CurrentlyAllowedTestAge_min. Returns early for an unacknowledged issuer and for
        /// light certificates outside their window.
        /// </summary>
        public static GreenPassCheckResult CheckGreenPass(GreenPassData passData, eGreenPassSettings settings, GreenPassDetails details, int apiTimeout_ms)
        {
            GreenPassCheckResult result = new GreenPassCheckResult();

            // Details are stored on the pass before any check, so they are present even after an
            // early return. Next, unless AcknowledgeAllIssuers is set, the pass's issuer must
            // overlap the allowed-issuer mask.
            passData.Details = details;

            //issuer
            if (!Util.HasFlag((int)settings, (int)eGreenPassSettings.AcknowledgeAllIssuers) && (settings.GetAllowedIssuers() & passData.Issuer) == eGreenPassIssuer.Unset)
            {
                result.BaseResult = eGreenPassCheckResult.issuerNotAcknowledged;
                return result;
            }

            //typeofproof and test age
            switch (passData.TypeOfProof)
            {
                case eGreenPassTypeOfProof.Antigen_Test:
                case eGreenPassTypeOfProof.PCR_Test:
                case eGreenPassTypeOfProof.Antibody_Test:
                    result = CheckTest(details, passData.TypeOfProof, passData.TestDateUTC, out int resCurMaxAge1);
                    // A negative limit means the check reported none, so the pass keeps its
                    // previous value.
                    if (resCurMaxAge1 >= 0)
                    {
                        passData.CurrentlyAllowedTestAge_min = resCurMaxAge1;
                    }
                    break;

                case eGreenPassTypeOfProof.Vaccination:
                    result = CheckVaccination(details, passData.VaccineType, passData.TestDateUTC, passData.NoOfVaccinations, passData.TotalNoOfVaccinations, passData.Recoverd, out int resCurMaxAge2);
                    if (resCurMaxAge2 >= 0)
                    {
                        passData.CurrentlyAllowedTestAge_min = resCurMaxAge2;
                    }
                    break;

                case eGreenPassTypeOfProof.Recovery:
                    result = CheckRecovery(details, passData.TestDateUTC, out int resCurMaxAge3);
                    if (resCurMaxAge3 >= 0)
                    {
                        passData.CurrentlyAllowedTestAge_min = resCurMaxAge3;
                    }
                    break;
                case eGreenPassTypeOfProof.LightCertificate:
                    // Light certificates have their own window: before TestDateUTC they are not
                    // valid yet, and after ExpirationDateUTC they are expired.
                    if (passData.TestDateUTC > DateTime.UtcNow)
                    {
                        result.BaseResult = eGreenPassCheckResult.vaccineNotValidYet;
                        return result;
                    }
                    if (passData.ExpirationDateUTC < DateTime.UtcNow)
                    {
                        result.BaseResult = eGreenPassCheckResult.expired;
                        return result;
                    }
                    break;

                // Other proof types skip the age checks and keep the newly created result.
                default:

                    break;
            }

            //if expiration check passed -> negative?
            if (result.BaseResult == eGreenPassCheckResult.valid && !passData.Negative)
            {
                result.BaseResult = eGreenPassCheckResult.testIsPositive;
            }

            //if positive check passed -> signature check
            if (result.BaseResult == eGreenPassCheckResult.valid && passData.SupportsSignatureValidation && !passData.SignedProof)
            {
                result.BaseResult = eGreenPassCheckResult.publicKeyError;
            }

            // The API call runs only for passes that support it and only when UseApiFallback is
            // set. Any exception turns the result into apiError, and success leaves it valid. The
            // call uses the factory's prototype parser for the pass's issuer.
            if (result.BaseResult == eGreenPassCheckResult.valid && passData.SupportsAPICall && Util.HasFlag((int)settings, (int)eGreenPassSettings.UseApiFallback))
            {
                //API check
                try
                {
                    _Factory.GetBarcodeParserPrototype(passData.Issuer).CallAPI(passData, apiTimeout_ms);
                }
                catch (Exception)
                {
                    result.BaseResult = eGreenPassCheckResult.apiError;
                }
            }

            //additional tests needed ?

            if (result.BaseResult == eGreenPassCheckResult.valid && details.RequireAdditionalTest)
            {
                // The additional proof is skipped only for boosters, meaning
                // DontRequireTestForBooster is set and the pass is a vaccination with 3 or more
                // doses. For example, 2 doses with the flag set still need a second proof.
                if (!details.DontRequireTestForBooster || passData.TypeOfProof != eGreenPassTypeOfProof.Vaccination || passData.NoOfVaccinations < 3)
                {
                    // additionalResult stays null unless the Additional proof is a test, a
                    // vaccination or a recovery. In that case the result is
                    // additionalProofRequired.
                    GreenPassCheckResult additionalResult = null;
                    int additionalCurrentlyAllowedTestAge_min = -1;
                    switch (passData.AdditionalTypeOfProof)
                    {
                        case eGreenPassTypeOfProof.Antigen_Test:
                        case eGreenPassTypeOfProof.PCR_Test:
                        case eGreenPassTypeOfProof.Antibody_Test:
                            additionalResult = CheckTest(details, passData.AdditionalTypeOfProof, passData.AdditionalTestDateUTC, out additionalCurrentlyAllowedTestAge_min);

                            break;

                        case eGreenPassTypeOfProof.Vaccination:
                            additionalResult = CheckVaccination(details, passData.AdditionalVaccineType, passData.AdditionalTestDateUTC, passData.AdditionalNoOfVaccinations, passData.AdditionalTotalNoOfVaccinations, passData.AdditionalRecoverd, out additionalCurrentlyAllowedTestAge_min);

                            break;

                        case eGreenPassTypeOfProof.Recovery:
                            additionalResult = CheckRecovery(details, passData.AdditionalTestDateUTC, out additionalCurrentlyAllowedTestAge_min);
                            break;
                    }

                    if (additionalResult == null)
                    {
                        result.BaseResult = eGreenPassCheckResult.additionalProofRequired;
                        return result;
                    }

                    // Accepted pairs are a test with a vaccination or recovery, or a vaccination
                    // or recovery with a test. Any other pairing, including two tests or a light
                    // certificate, needs another proof.
                    switch (passData.TypeOfProof)
                    {
                        case eGreenPassTypeOfProof.Antibody_Test:
                        case eGreenPassTypeOfProof.Antigen_Test:
                        case eGreenPassTypeOfProof.PCR_Test:

                            // A test combined with an additional booster of 3 or more doses keeps
                            // the primary result and does not take over the additional result.
                            if (details.DontRequireTestForBooster && passData.AdditionalTypeOfProof == eGreenPassTypeOfProof.Vaccination && passData.AdditionalNoOfVaccinations >= 3)
                            {
                                break;
                            }

                            if (passData.AdditionalTypeOfProof == eGreenPassTypeOfProof.Vaccination || passData.AdditionalTypeOfProof == eGreenPassTypeOfProof.Recovery)
                            {
                                // The additional vaccination or recovery decides the outcome, and
                                // its vaccine setting is reported.
                                result.BaseResult = additionalResult.BaseResult;
                                result.ApplyingVaccineSetting = additionalResult.ApplyingVaccineSetting;

                                break;
                            }

                            result.BaseResult = eGreenPassCheckResult.additionalProofRequired;
                            return result;

                        case eGreenPassTypeOfProof.Vaccination:
                        case eGreenPassTypeOfProof.Recovery:
                            if (passData.AdditionalTypeOfProof == eGreenPassTypeOfProof.Antigen_Test || passData.AdditionalTypeOfProof == eGreenPassTypeOfProof.PCR_Test || passData.AdditionalTypeOfProof == eGreenPassTypeOfProof.Antibody_Test)
                            {
                                // The additional test's result replaces the primary result, while
                                // the reported vaccine setting stays the primary's.
                                result.BaseResult = additionalResult.BaseResult;
                                break;
                            }

                            result.BaseResult = eGreenPassCheckResult.additionalProofRequired;
                            return result;

                        default:

                            result.BaseResult = eGreenPassCheckResult.additionalProofRequired;
                            return result;
                    }

                    // A valid additional proof must also be negative and, if it supports
                    // signatures, signed. A failing additional proof has already set the result
                    // above.
                    if (additionalResult.BaseResult == eGreenPassCheckResult.valid)
                    {
                        if (!passData.AdditionalNegative)
                        {
                            result.BaseResult = eGreenPassCheckResult.testIsPositive;
                            return result;
                        }

                        if (passData.AdditionalSupportsSignatureValidation && !passData.AdditionalSignedProof)
                        {
                            result.BaseResult = eGreenPassCheckResult.publicKeyError;
                            return result;
                        }
                    }
                }
            }

            if (result.BaseResult == eGreenPassCheckResult.valid)
            {
                result.BaseResult = eGreenPassCheckResult.valid;
            }

            return result;
        }

        /// <summary>
        /// Returns typeOfProofNotAllowed when the test kind's allowed age is 0, and expired when
        /// the test is older than allowed. Otherwise the new result is returned unchanged. The out
        /// value is the allowed age in minutes and is set whenever an age limit applies, even if
        /// the test is still fresh. Same-day antigen tests and other proof kinds leave it at -1.
        /// </summary>
        private static GreenPassCheckResult CheckTest(GreenPassDetails details, eGreenPassTypeOfProof typeOfProof, DateTime testDateUTC, out int currentlyAllowedTestAge_min)
        {
            currentlyAllowedTestAge_min = -1;

            GreenPassCheckResult result = new GreenPassCheckResult();

            switch (typeOfProof)
            {
                case eGreenPassTypeOfProof.Antigen_Test:
                    if (details.AntigenTestAge == 0 && !details.AntigenTestOnSameDayOnly)
                    {
                        result.BaseResult = eGreenPassCheckResult.typeOfProofNotAllowed;
                        return result;
                    }

                    // Same-day mode compares calendar dates in local time. A test taken at 23:59
                    // local time is therefore expired one minute later, whatever its actual age.
                    if (details.AntigenTestOnSameDayOnly)
                    {
                        if (testDateUTC.ToLocalTime().Date != DateTime.Now.Date)
                        {
                            result.BaseResult = eGreenPassCheckResult.expired;
                        }
                    }
                    else
                    {
                        // For example, a 24-hour age gives 1440 minutes, and a test taken at 08:00
                        // UTC yesterday is expired just after 08:00 UTC today.
                        currentlyAllowedTestAge_min = Convert.ToInt32(details.AntigenTestAge_TimeSpan.TotalMinutes);
                        if (testDateUTC.Add(details.AntigenTestAge_TimeSpan) < DateTime.UtcNow)
                        {
                            result.BaseResult = eGreenPassCheckResult.expired;
                        }
                    }

                    break;

                case eGreenPassTypeOfProof.PCR_Test:
                    if (details.PCRTestAge == 0)
                    {
                        result.BaseResult = eGreenPassCheckResult.typeOfProofNotAllowed;
                        return result;
                    }
                    currentlyAllowedTestAge_min = Convert.ToInt32(details.PCRTestAge_TimeSpan.TotalMinutes);
                    if (testDateUTC.Add(details.PCRTestAge_TimeSpan) < DateTime.UtcNow)
                    {
                        result.BaseResult = eGreenPassCheckResult.expired;
                    }
                    break;

                case eGreenPassTypeOfProof.Antibody_Test:
                    if (details.AntibodyTestAge == 0)
                    {
                        result.BaseResult = eGreenPassCheckResult.typeOfProofNotAllowed;
                        return result;
                    }
                    currentlyAllowedTestAge_min = Convert.ToInt32(details.AntiBodyTestAge_TimeSpan.TotalMinutes);
                    if (testDateUTC.Add(details.AntiBodyTestAge_TimeSpan) < DateTime.UtcNow)
                    {
                        result.BaseResult = eGreenPassCheckResult.expired;
                    }
                    break;
            }

            return result;
        }

        /// <summary>
        /// testDateUTC is the reference date from which every window is measured, and recoverd
        /// marks a prior recovery. Unlike CheckTest, this sets the out value only when the result
        /// is expired.
        /// </summary>
        private static GreenPassCheckResult CheckVaccination(GreenPassDetails details, eVaccineIdentifier vaccineType, DateTime testDateUTC, byte noOfVaccinations, byte totalNoOfVaccinations, bool recoverd, out int currentlyAllowedTestAge_min)
        {
            currentlyAllowedTestAge_min = -1;

            GreenPassCheckResult result = new GreenPassCheckResult();

            GreenPassDetails.VaccineSetting sett = details.GetVaccineSetting(vaccineType);

            // The setting is attached even when it is null or not allowed, so callers can see
            // which setting applied.
            result.ApplyingVaccineSetting = sett;

            if (sett == null || !sett.VaccineAllowed)
            {
                result.BaseResult = eGreenPassCheckResult.vaccineNotAcknowledged;
                return result;
            }

            if (noOfVaccinations == 1)
            {
                // A single dose of a vaccine that needs two counts as a recovery when the pass's
                // dose total is also 1, as in 1 of 1. Such passes skip the minimum waiting time.
                recoverd = recoverd || (sett.TwoVaccinationsMandatory && noOfVaccinations == totalNoOfVaccinations);

                if (!recoverd && (testDateUTC.Add(sett.MinVaxAgeAfterFirstVaccination_TimeSpan) > DateTime.UtcNow))
                {
                    result.BaseResult = eGreenPassCheckResult.vaccineNotValidYet;
                    return result;
                }

                GreenPassDetails.RecoverySetting rsett = details.RecoverySettings;

                if (recoverd && rsett != null && rsett.ExtendPeriodWhenVaccinated)
                {
                    DateTime nowDt = DateTime.UtcNow;
                    // Months become a span measured from now, so the span's length follows the
                    // calendar: 6 months from 1 January in a non-leap year is 181 days. The longer
                    // of this span and the vaccine's own first-dose limit applies.
                    TimeSpan rTSpan = nowDt.AddMonths(rsett.MaxMonthsWhenVaccinated) - nowDt;
                    TimeSpan maxAllowed = sett.MaxVaxAgeAfterFirstVaccination_TimeSpan > rTSpan ? sett.MaxVaxAgeAfterFirstVaccination_TimeSpan : rTSpan;

                    if (testDateUTC.Add(maxAllowed) < DateTime.UtcNow)
                    {
                        currentlyAllowedTestAge_min = Convert.ToInt32(maxAllowed.TotalMinutes);
                        result.BaseResult = eGreenPassCheckResult.expired;
                        return result;
                    }
                }
                else
                {
                    // A first-dose limit of 0 means there is no upper age.
                    if (sett.MaxVaxAgeAfterFirstVaccination != 0 && testDateUTC.Add(sett.MaxVaxAgeAfterFirstVaccination_TimeSpan) < DateTime.UtcNow)
                    {
                        currentlyAllowedTestAge_min = Convert.ToInt32(sett.MaxVaxAgeAfterFirstVaccination_TimeSpan.TotalMinutes);
                        result.BaseResult = eGreenPassCheckResult.expired;
                        return result;
                    }
                }

                // With one dose, this fires whenever two doses are mandatory and the pass is not
                // treated as a recovery.
                if (sett.TwoVaccinationsMandatory && !recoverd && noOfVaccinations < 2)
                {
                    result.BaseResult = eGreenPassCheckResult.amountOfVaccinationsNotMet;
                    return result;
                }
            }
            else
            {
                // Only exactly two doses wait 14 days, and only when
                // ValidityStartsTwoWeeksAfterSecondShot is set. For example, a second shot given
                // 10 days ago is not valid yet. Other dose counts go straight to the age limit.
                if (noOfVaccinations == 2 && sett.ValidityStartsTwoWeeksAfterSecondShot && (testDateUTC.AddDays(14) > DateTime.UtcNow))
                {
                    result.BaseResult = eGreenPassCheckResult.vaccineNotValidYet;
                    return result;
                }

                // A second-dose limit of 0 means there is no upper age.
                if (sett.MaxVaxAgeAfterSecondVaccination != 0 && (testDateUTC.Add(sett.MaxVaxAgeAfterSecondVaccination_TimeSpan) < DateTime.UtcNow))
                {
                    currentlyAllowedTestAge_min = Convert.ToInt32(sett.MaxVaxAgeAfterSecondVaccination_TimeSpan.TotalMinutes);
                    result.BaseResult = eGreenPassCheckResult.expired;
                    return result;
                }
            }
            return result;
        }

        /// <summary>
        /// Without RecoverySettings, recovery proofs are not allowed at all. Otherwise the method
        /// reuses the first-dose windows built by ToVaccineSetting: a recovery is valid from
        /// testDateUTC plus the minimum until testDateUTC plus the maximum.
        /// </summary>
        private static GreenPassCheckResult CheckRecovery(GreenPassDetails details, DateTime testDateUTC, out int currentlyAllowedTestAge_min)
        {
            currentlyAllowedTestAge_min = -1;


            GreenPassCheckResult result = new GreenPassCheckResult();

            GreenPassDetails.RecoverySetting rsett = details.RecoverySettings;

            if (rsett == null)
            {
                result.BaseResult = eGreenPassCheckResult.typeOfProofNotAllowed;
                return result;
            }

            GreenPassDetails.VaccineSetting vsett = rsett.ToVaccineSetting();

            if (testDateUTC.Add(vsett.MinVaxAgeAfterFirstVaccination_TimeSpan) > DateTime.UtcNow)
            {
                result.BaseResult = eGreenPassCheckResult.vaccineNotValidYet;
                return result;
            }

            if (testDateUTC.Add(vsett.MaxVaxAgeAfterFirstVaccination_TimeSpan) < DateTime.UtcNow)
            {
                currentlyAllowedTestAge_min = Convert.ToInt32(vsett.MaxVaxAgeAfterFirstVaccination_TimeSpan.TotalMinutes);
                result.BaseResult = eGreenPassCheckResult.expired;
                return result;
            }
            return result;
        }



        #endregion Private Methods
    }
}
