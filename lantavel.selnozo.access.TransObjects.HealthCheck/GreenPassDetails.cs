/*
 * Reads and writes a compact byte encoding of green-pass rules. The encoding is a four-byte header
 * of flag bits and test-age limits, followed by four-byte records: one per vaccine, plus an
 * optional recovery record. FromString decodes Base64 and passes the bytes to FromBuffer, which
 * calls the private constructor; that constructor reads the header and then reads records until it
 * meets a zero byte or the end of the stream. ToBlob and SerializeToString write the same layout
 * back out. The public properties pack and unpack bit fields in the header, and VaccineSetting
 * does the same inside each record, often storing the unit in the high bit of the byte that holds
 * the value. The recovery rules live in the same _VaccineDetails list under the INTERNAL_Recovery
 * identifier, so StoredVaccineList, RecoverySettings and FullVaccineList each filter that entry
 * out or splice it in.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Util = lantavel.selnozo.access.TransObjects.HealthCheck.Util;

namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    /// <summary>
    /// This blob structure defines how to test on certain vaccines and how to handle recovery status.
    /// The blob is 4+ bytes: base flags, antigen test age, PCR test age, antibody test age,
    /// followed by 4 bytes per vaccine setting.
    /// </summary>
    [Serializable()]
    public class GreenPassDetails
    {
        /// <summary>
        /// Header byte 0 holds the eBaseFlags bits; bit 0x01 marks the layout version, and ToBlob
        /// always sets it on output.
        /// </summary>
        private Byte _BaseFlags;
        /// <summary>
        /// Header byte 1: values below 0x80 are minutes, and values from 0x80 up are hours plus
        /// 0x80, so 0x98 means 24 hours.
        /// </summary>
        private Byte _AntigenTestAge_mh;
        /// <summary>
        /// Header byte 2 holds the PCR limit in whole hours, from 0 to 255.
        /// </summary>
        private Byte _PCRTestAge_h;
        /// <summary>
        /// Header byte 3: values below 128 are days, and values from 128 up are months plus 128, so
        /// 134 means 6 months.
        /// </summary>
        private Byte _AntibodyTestAge_dM;
        /// <summary>
        /// Holds the vaccine records and any recovery record in stored order, and is written in
        /// that order. It is null when nothing is stored; parsing a header-only blob also leaves it
        /// null.
        /// </summary>
        private List<VaccineSetting> _VaccineDetails;

        /// <summary>
        /// Use this to create the class instance
        /// </summary>
        public static GreenPassDetails FromBuffer(byte[] buffer)
        {
            // Input shorter than the four header bytes gives null rather than an exception.
            if (buffer == null || buffer.Length < 4)
                return null;

            // A zero first byte, as in a buffer of padding only, also gives null. A non-zero byte
            // without bit 0x01 passes this check, and the constructor then throws.
            if (buffer[0] == 0)
                return null;

            return new GreenPassDetails(buffer);
        }
        /// <summary>
        /// Use this to create the class instance
        /// </summary>
        public static GreenPassDetails FromString(string inStr)
        {
            if (string.IsNullOrEmpty(inStr))
                return null;
            try
            {
                // Invalid Base64 and any exception thrown while parsing end in null here,
                // including the version check and a short trailing record.
                return FromBuffer(Convert.FromBase64String(inStr));
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Use this to create the class instance
        /// </summary>
        public GreenPassDetails()
        { }

        private GreenPassDetails( byte[] greenPassDetailsBlob )
        {
            using (var ms = new MemoryStream(greenPassDetailsBlob))
            {
                // ReadByte returns -1 past the end of the stream, but FromBuffer has checked for
                // at least four bytes, so these four header reads stay in range.
                _BaseFlags = Convert.ToByte(ms.ReadByte());
                if ((BaseFlags & eBaseFlags.Version1Compatible) == 0)
                    throw new ApplicationException("Unknown green pass details version");
                _AntigenTestAge_mh = Convert.ToByte(ms.ReadByte());
                _PCRTestAge_h = Convert.ToByte(ms.ReadByte());
                _AntibodyTestAge_dM = Convert.ToByte(ms.ReadByte());
                // Reads each record's flags byte ahead of the record. A zero (the padding that
                // ToBlob(int) adds) or -1 (end of stream) stops the loop before a record is built.
                // A record cut short makes a later ReadByte return -1, and Convert.ToByte throws
                // on that.
                int nextByte = ms.ReadByte();
                if( nextByte > 0 )
                    _VaccineDetails = new List<VaccineSetting>();
                while( nextByte > 0 )
                {
                    // Passes the flags byte that was already read, so the record reads only its
                    // remaining three bytes.
                    VaccineSetting vs = new VaccineSetting(Convert.ToByte(nextByte), ms);
                    _VaccineDetails.Add(vs);
                    nextByte = ms.ReadByte();
                }
            }
            
        }
        /// <summary>
        /// This strings holds Base64 encoded GreenPassDetails.ToBlob.
        /// Use it to compare vs equality
        /// </summary>
        public string SerializeToString()
        {
            return Convert.ToBase64String(ToBlob());
        }
        /// <summary>
        /// Uncompressed binary blob with full length.
        /// Depends on the number of vaccines.
        /// </summary>
        public byte[] ToBlob()
        {
            return ToBlob(0);
        }
        /// <summary>
        /// Uncompressed binary blob, padded with zero bytes up to the given length.
        /// </summary>
        public byte[] ToBlob(int padToFixedLength)
        {
            using (var ms = new MemoryStream())
            {
                // Sets the version bit on every write, so a default-constructed instance still
                // produces a header that the parsing constructor accepts.
                ms.WriteByte((Byte)((Byte)eBaseFlags.Version1Compatible | _BaseFlags));
                ms.WriteByte(_AntigenTestAge_mh);
                ms.WriteByte(_PCRTestAge_h);
                ms.WriteByte(_AntibodyTestAge_dM);
                // Writes records in list order, so the bytes depend on where the setters placed
                // the recovery record in _VaccineDetails.
                if( _VaccineDetails != null && _VaccineDetails.Count > 0)
                    foreach (var vs in _VaccineDetails)
                    {
                        vs.SerializeIntoStream(ms);
                    }
                // Appends zero bytes only; a blob already at or past the requested length is
                // returned whole. The parser reads the first zero as the end of the list. For
                // example, a header plus two records is 12 bytes, and ToBlob(16) adds four zeros.
                while (padToFixedLength > ms.Length)
                    ms.WriteByte(0);
                return ms.ToArray();
            }
        }

        public override bool Equals(object obj)
        {
            // Compares decoded values rather than raw bytes. Neither the version bit in _BaseFlags
            // nor the order of records in the list affects the result.
            if (!(obj is GreenPassDetails))
                return false;
            GreenPassDetails b = (GreenPassDetails)obj;

            if (b.TransmitGreenPassTypeOfProof != this.TransmitGreenPassTypeOfProof)
                return false;
            // Associated with tests
            if (b.RequireAdditionalTest != this.RequireAdditionalTest)
                return false;
            if (b.DontRequireTestForBooster != this.DontRequireTestForBooster)
                return false;

            // Associated with antigen and antibody testing
            if (b.AntigenTestOnSameDayOnly != this.AntigenTestOnSameDayOnly)
                return false;
            // Checks unit and value together, because 5 days and 5 months both hold the number 5.
            if (b.AntibodyTestAge != this.AntibodyTestAge || b.AntibodyTestAgeUnit != this.AntibodyTestAgeUnit)
                return false;
            if (b.AntigenTestAge != this.AntigenTestAge || b.AntigenTestAgeUnit != this.AntigenTestAgeUnit)
                return false;

            // Associated with PCR/LAMP
            if (b.PCRTestAge != this.PCRTestAge || b.PCRTestAgeUnit != this.PCRTestAgeUnit)
                return false;

            // Recovery settings
            if (b.GetRecoverySetting() == null && this.GetRecoverySetting() != null)
                return false;
            if (b.GetRecoverySetting() != null && this.GetRecoverySetting() == null)
                return false;
            // Both sides have a recovery record at this point, so VaccineSetting.Equals decides on
            // its four raw bytes.
            if ((b.GetRecoverySetting() != null && this.GetRecoverySetting() != null) &&
                !b.GetRecoverySetting().Equals(this.GetRecoverySetting()))
                return false;

            // Vaccinations
            if ((b.StoredVaccineList != null && b.StoredVaccineList.Count != 0) ||
                (this.StoredVaccineList != null && this.StoredVaccineList.Count != 0))
            {
                // A null list and an empty list count as equal, because the enclosing test skips
                // this block when both are empty or null. Only a non-empty list against a null
                // list fails here.
                if( b.StoredVaccineList == null || this.StoredVaccineList == null)
                    return false;

                // Once the counts match, each record in this list is looked up in b by its
                // identifier.
                if (b.StoredVaccineList.Count != this.StoredVaccineList.Count )
                    return false;

                foreach( var tstVs in this.StoredVaccineList)
                {
                    bool foundMatch = false;
                    foreach( var curVs in b.StoredVaccineList )
                    {
                        // The first record in b with the same identifier decides the match: equal
                        // bytes move on to the next record, and different bytes end the
                        // comparison.
                        if( tstVs.VaccineIdentifier == curVs.VaccineIdentifier)
                        {
                            foundMatch = true;
                            if (tstVs.Equals(curVs))
                                break;
                            else
                                return false;
                        }
                    }
                    // An identifier that is present here but missing from b means the lists
                    // differ.
                    if (foundMatch == false)
                        return false;
                }
            }

            return true;
        }

        /// <summary>
        /// GET/SET API
        /// </summary>
        /// <param name="vaccineType"></param>
        /// <returns></returns>
        public VaccineSetting GetVaccineSetting( eVaccineIdentifier vaccineType )
        {
            if (_VaccineDetails == null)
                return null;
            // Looks up Unset as Other_or_Unknown, so a caller without an identifier gets the
            // catch-all record if one is stored.
            if (vaccineType == eVaccineIdentifier.Unset)
                vaccineType = eVaccineIdentifier.Other_or_Unknown;
            // Returns the stored record itself, not a copy, so changing it changes this instance
            // and its next ToBlob output. INTERNAL_Recovery can be found this way too.
            foreach(var vs in _VaccineDetails)
            {
                if (vs.VaccineIdentifier == vaccineType)
                    return vs;
            }
            return null;
        }

        /// <summary>
        /// Returns the stored recovery setting, if any
        /// </summary>
        private VaccineSetting GetRecoverySetting()
        {
            if (_VaccineDetails == null)
                return null;
            // Only the first record tagged INTERNAL_Recovery counts; this lookup ignores any later
            // one.
            foreach (var vs in _VaccineDetails)
            {
                if (vs.VaccineIdentifier == eVaccineIdentifier.INTERNAL_Recovery)
                    return vs;
            }
            return null;
        }

        /// <summary>
        /// Returns a safe copy of the list of vaccines being supported. Not including the recovery setting.
        /// Only allowed vaccines are stored.
        /// </summary>
        public List<VaccineSetting> StoredVaccineList
        {
            get
            {
                if (_VaccineDetails == null)
                    return null;
                // Builds a new list that holds the same VaccineSetting objects. Editing an element
                // edits this instance, but adding to or removing from the list does not.
                List<VaccineSetting> res = new List<VaccineSetting>();
                foreach (var vs in _VaccineDetails)
                {
                    if (vs.VaccineIdentifier == eVaccineIdentifier.INTERNAL_Recovery)
                        continue;
                    res.Add(vs);
                }
                return res;
            }
            set
            {
                // Captures the recovery record before the list is replaced, so that it survives
                // the assignment.
                VaccineSetting recoverySetting = GetRecoverySetting();

                // Null or empty clears the vaccines. The list becomes null unless a recovery
                // record has to be kept.
                if (value == null || value.Count == 0)
                {
                    if (recoverySetting == null)
                        _VaccineDetails = null;
                    else
                    {
                        _VaccineDetails = new List<VaccineSetting>();
                        _VaccineDetails.Add(recoverySetting);
                    }
                    return;
                }
                List<VaccineSetting> newVaccineSettings = new List<VaccineSetting>();
                foreach( var vs in value )
                {
                    // Drops records with VaccineAllowed false, so a list taken from
                    // FullVaccineList can be assigned back and only the allowed entries are
                    // stored.
                    if (vs.VaccineAllowed == false)
                        continue;
                    newVaccineSettings.Add(vs);
                }
                // Counts after filtering, so a longer input is accepted when enough of it is
                // disallowed. Fourteen vaccines plus the recovery record serialize to 4 + 15 × 4 =
                // 64 bytes.
                if (newVaccineSettings.Count > 14)
                    throw new ArgumentException("Can't handle more than 14 vaccines");
                // Puts the recovery record after the vaccines; StoredVaccineList's getter hides
                // it, but ToBlob still writes it.
                if (recoverySetting != null)
                    newVaccineSettings.Add(recoverySetting);
                _VaccineDetails = newVaccineSettings;
            }
        }

        /// <summary>
        /// Returns a safe copy of all known vaccines.
        /// For unlisted vaccines, the method returns default settings and sets VaccineAllowed to false
        /// </summary>
        public List<VaccineSetting> FullVaccineList
        {
            get
            {
                // Keys the entries by identifier so each vaccine appears once. Stored records go
                // in first, then defaults for identifiers not yet present.
                Dictionary<eVaccineIdentifier, VaccineSetting> settings = new Dictionary<eVaccineIdentifier, VaccineSetting>();

                // StoredVaccineList builds a fresh list on every access, and this getter reads it
                // up to three times.
                if( StoredVaccineList != null && StoredVaccineList.Count > 0 )
                {
                    foreach ( var stored in StoredVaccineList )
                    {
                        if (stored.VaccineIdentifier == eVaccineIdentifier.INTERNAL_Recovery)
                            continue; // This is the recovery setting, not part of the vaccines
                        // Dictionary.Add throws ArgumentException if two stored records share an
                        // identifier.
                        settings.Add(stored.VaccineIdentifier, stored );
                    }
                }

                // Fills the gaps from the identifiers enumerated by Util.GetEnumValues, skipping
                // Unset and the recovery marker so neither appears as a vaccine.
                foreach( eVaccineIdentifier vName in Util.GetEnumValues(eVaccineIdentifier.Unset) )
                {
                    switch (vName)
                    {
                        case eVaccineIdentifier.Unset:
                        case eVaccineIdentifier.INTERNAL_Recovery:
                            break;
                        default:
                            // A default record has zero in every age field and no flag bits apart
                            // from its identifier.
                            if (settings.ContainsKey(vName) == false)
                                settings.Add(vName, new VaccineSetting() { VaccineIdentifier = vName }); // This method returns VaccineAllowed == FALSE;
                            break;
                    }
                }
                // Returns a fresh list whose order comes from the dictionary, in which the stored
                // records were added before the defaults.
                return settings.Values.ToList();
            }
        }
        /// <summary>
        /// Returns a list with all vaccines, not allowed
        /// </summary>
        public static List<VaccineSetting> EmptyVaccineList
        {
            get
            {
                // Builds a fresh list on each access, with one new not-allowed record per
                // identifier. It gives the same identifiers that FullVaccineList gives for an
                // instance with nothing stored.
                List<VaccineSetting> settings = new List<VaccineSetting>();

                foreach (eVaccineIdentifier vName in Util.GetEnumValues(eVaccineIdentifier.Unset))
                {
                    switch (vName)
                    {
                        case eVaccineIdentifier.Unset:
                        case eVaccineIdentifier.INTERNAL_Recovery:
                            break;
                        default:
                            settings.Add(new VaccineSetting() { VaccineIdentifier = vName });
                            break;
                    }
                }
                return settings;
            }
        }
        public RecoverySetting RecoverySettings
        {
            get
            {
                // The wrapper shares the stored record, so it reflects later changes to that
                // record; it exposes getters only.
                VaccineSetting vs = GetRecoverySetting();
                if (vs == null)
                    return null;
                RecoverySetting non = new RecoverySetting(vs);
                return non;
            }
            set
            {
                VaccineSetting vs = GetRecoverySetting();
                // Assigning null when there is no recovery record leaves _VaccineDetails
                // untouched, even when it is null.
                if( value == null && vs == null )
                    return;
                List<VaccineSetting> newSettings = new List<VaccineSetting>();
                // Stores the wrapped record object itself, not a copy.
                if( value != null)
                    newSettings.Add(value.ToVaccineSetting());
                // With no list yet there can be no old recovery record, so value is non-null here,
                // and the list becomes that single record.
                if(_VaccineDetails == null)
                    _VaccineDetails = newSettings;
                else
                {
                    // Skips every old recovery record and keeps the other records, in order, after
                    // the new one. A null value therefore removes recovery and can leave an empty
                    // list.
                    foreach( var stored in _VaccineDetails )
                    {
                        if (stored.VaccineIdentifier == eVaccineIdentifier.INTERNAL_Recovery)
                            continue;
                        newSettings.Add(stored);
                    }
                    _VaccineDetails = newSettings;
                }
                
            }
        }
        public class RecoverySetting
        {
            /// <summary>
            /// Stores the recovery rules in a VaccineSetting tagged INTERNAL_Recovery by reusing
            /// the vaccine fields. The minimum age holds the minimum days after sampling, and the
            /// first-shot maximum holds the period after sampling. TwoVaccinationsMandatory holds
            /// the extension flag, and the second-shot maximum holds the extended months.
            /// </summary>
            VaccineSetting _vs;
            /// <summary>
            /// This constructor creates a clean structure
            /// </summary>
            public RecoverySetting()
            { _vs = new VaccineSetting() { VaccineIdentifier = eVaccineIdentifier.INTERNAL_Recovery }; }

            /// <summary>
            /// This constructor initiates the class with an already existing VaccineSetting
            /// </summary>
            /// <param name="vs"></param>
            internal RecoverySetting( VaccineSetting vs )
            {
                // Keeps the caller's instance, so this wrapper and the stored list share one
                // record.
                _vs = vs;
            }

            internal VaccineSetting ToVaccineSetting()
            {
                // Returns the wrapped instance itself; the RecoverySettings setter stores that
                // same object in the list.
                return _vs;
            }

            /// <summary>
            /// This constructor creates a complete new VaccineSetting based on the given parameters
            /// </summary>
            /// <param name="minDaysAfterSampling"></param>
            /// <param name="maxValueAfterSampling"></param>
            /// <param name="maxValueAfterSamplingUnit"></param>
            /// <param name="extendPeriodWhenVaccinated"></param>
            /// <param name="maxMonthsWhenVaccinated"></param>
            public RecoverySetting(Int32 minDaysAfterSampling, Int32 maxValueAfterSampling, eGreenPassUnit maxValueAfterSamplingUnit, Boolean extendPeriodWhenVaccinated, Int32 maxMonthsWhenVaccinated)
            {
                _vs = new VaccineSetting();
                _vs.VaccineIdentifier = eVaccineIdentifier.INTERNAL_Recovery;
                // The VaccineSetting setters set the ranges: at most 63 days minimum, at most 127
                // for the sampling maximum in Day, Month or NotSet, and at most 15 extension
                // months. A larger value throws ArgumentException.
                _vs.SetMinVaxAgeAfterFirstVaccination(GreenPassDetails.eGreenPassUnit.Day, minDaysAfterSampling);
                _vs.SetMaxVaxAgeAfterFirstVaccination(maxValueAfterSamplingUnit, maxValueAfterSampling);
                // When the period is not extended, the second-shot field stays 0, and
                // MaxMonthsWhenVaccinated then reports 0.
                _vs.TwoVaccinationsMandatory = extendPeriodWhenVaccinated;
                if (extendPeriodWhenVaccinated)
                    _vs.SetMaxVaxAgeAfterSecondVaccination(GreenPassDetails.eGreenPassUnit.Month, maxMonthsWhenVaccinated);

            }
            public Int32 MinDaysAfterSampling
            {
                get
                {
                    return _vs.MinVaxAgeAfterFirstVaccination;
                }
            }
            public Int32 MaxValueAfterSampling
            {
                get
                {
                    // Reads the value in the unit that MaxValueAfterSamplingUnit reports, so a
                    // stored 0x86 reads as 6 with Month.
                    return _vs.MaxVaxAgeAfterFirstVaccination;
                }
            }
            public eGreenPassUnit MaxValueAfterSamplingUnit
            {
                get
                {
                    return _vs.MaxVaxAgeAfterFirstVaccinationUnit;
                }
            }
            

            public Boolean ExtendPeriodWhenVaccinated
            {
                get
                {
                    return _vs.TwoVaccinationsMandatory;
                }
            }

            public Int32 MaxMonthsWhenVaccinated
            {
                get
                {
                    return _vs.MaxVaxAgeAfterSecondVaccination;
                }
            }
        }
        /// <summary>
        /// This structure defines one of the vaccines that will be known.
        /// This and recovery setting. Everything a green pass requires.
        /// </summary>
        [Serializable]
        public class VaccineSetting
        {
            /// <summary>
            /// Bits 7–2 hold the vaccine identifier (0–63), and bits 1–0 hold eVaccineFlags1. For
            /// example, 0x17 gives identifier 5 with Allowed and TwoVaccinationsMandatory set.
            /// </summary>
            Byte _Flags;
            /// <summary>
            /// Bits 7–6 hold eVaccineFlags2, and bits 5–0 hold the minimum age in days (0–63).
            /// </summary>
            Byte _MinVaxAge_d;
            /// <summary>
            /// Bit 7 selects months instead of days, and bits 6–0 hold the value, so 30 days is
            /// 0x1E and 6 months is 0x86.
            /// </summary>
            Byte _MaxVaxAge_dM;
            /// <summary>
            /// Bits 7–4 hold eFFUFlags, and bits 3–0 hold the maximum age after the second shot in
            /// months (0–15).
            /// </summary>
            Byte _FFU_MaxVaxAgeAfterSecondVaccination;

            public VaccineSetting()
            { }
            public VaccineSetting( Stream fromStream )
            {
                // Reads four bytes in the order SerializeIntoStream writes them. A -1 from the end
                // of the stream makes Convert.ToByte throw OverflowException.
                _Flags = Convert.ToByte(fromStream.ReadByte());
                _MinVaxAge_d = Convert.ToByte(fromStream.ReadByte());
                _MaxVaxAge_dM = Convert.ToByte(fromStream.ReadByte());
                _FFU_MaxVaxAgeAfterSecondVaccination = Convert.ToByte(fromStream.ReadByte());
            }
            public VaccineSetting( Byte peekedByte, Stream fromStream )
            {
                // The parser uses this constructor after it has already read the flags byte to
                // test for the end marker.
                _Flags = peekedByte;
                _MinVaxAge_d = Convert.ToByte(fromStream.ReadByte());
                _MaxVaxAge_dM = Convert.ToByte(fromStream.ReadByte());
                _FFU_MaxVaxAgeAfterSecondVaccination = Convert.ToByte(fromStream.ReadByte());
            }

            public void SerializeIntoStream( Stream ms )
            {
                // Writes the raw bytes, flag and unit bits included, so a record round-trips
                // exactly.
                ms.WriteByte(_Flags);
                ms.WriteByte(_MinVaxAge_d);
                ms.WriteByte(_MaxVaxAge_dM);
                ms.WriteByte(_FFU_MaxVaxAgeAfterSecondVaccination);
            }

            
            public override bool Equals(object obj)
            {
                if (!(obj is VaccineSetting))
                    return false;
                VaccineSetting b = (VaccineSetting)obj;
                // All four raw bytes must match, so hidden flag and unit bits count as well as the
                // visible values.
                if (b._Flags != this._Flags)
                    return false;
                if (b._MinVaxAge_d != this._MinVaxAge_d)
                    return false;
                if (b._MaxVaxAge_dM != this._MaxVaxAge_dM)
                    return false;
                if (b._FFU_MaxVaxAgeAfterSecondVaccination != this._FFU_MaxVaxAgeAfterSecondVaccination)
                    return false;
                return true;
            }

            public eVaccineIdentifier VaccineIdentifier
            {
                get
                {
                    // Shifting out the two flag bits leaves the six identifier bits.
                    return (eVaccineIdentifier)(Byte)(_Flags >> 2);
                }
                set
                {
                    // Keeps the current flag bits and shifts the identifier above them; only
                    // identifiers 0–63 round-trip through the six bits.
                    _Flags = (Byte)( (Byte)VaccineFlags1 | ((Byte)value << 2) );
                }
            }
            public Boolean VaccineAllowed
            {
                get
                {
                    return (VaccineFlags1 & eVaccineFlags1.Allowed) == eVaccineFlags1.Allowed;
                }
                set
                {
                    // Clearing ANDs with 0xFE, which drops the Allowed bit and keeps
                    // TwoVaccinationsMandatory.
                    if (value)
                        VaccineFlags1 |= eVaccineFlags1.Allowed;
                    else
                        VaccineFlags1 &= (eVaccineFlags1)(Byte)0xFE;
                }
            }
            public Boolean TwoVaccinationsMandatory
            {
                get
                {
                    return (VaccineFlags1 & eVaccineFlags1.TwoVaccinationsMandatory) == eVaccineFlags1.TwoVaccinationsMandatory;
                }
                set
                {
                    if (value)
                        VaccineFlags1 |= eVaccineFlags1.TwoVaccinationsMandatory;
                    else
                        VaccineFlags1 &= (eVaccineFlags1)(Byte)0xFD;
                }
            }

            public Boolean ValidityStartsTwoWeeksAfterSecondShot
            {
                get
                {
                    return (VaccineFlags2 & eVaccineFlags2.ValidityStartsTwoWeeksAfterSecondShot) == eVaccineFlags2.ValidityStartsTwoWeeksAfterSecondShot;
                }
                set
                {
                    if (value == true)
                        VaccineFlags2 |= eVaccineFlags2.ValidityStartsTwoWeeksAfterSecondShot;
                    else
                        VaccineFlags2 &= (eVaccineFlags2)(Byte)0xFE;
                }
            }

            /// <summary>
            /// Related internal mechanism to edit Flags
            /// </summary>
            private eVaccineFlags1 VaccineFlags1
            {
                get
                {
                    // Shifting left six bits and truncating to a byte drops the identifier, then
                    // shifting right brings the two flag bits back down: 0x17 becomes 0xC0, which
                    // gives 3.
                    return (eVaccineFlags1)(Byte)((Byte)(_Flags << 6) >> 6);
                }
                set
                {
                    // Rebuilds the byte from the current identifier and the new flags, so a flag
                    // edit keeps the identifier.
                    _Flags = Convert.ToByte( ((Byte)VaccineIdentifier<<2) | (Byte)value );
                }
            }
            
            /// <summary>
            /// Related internal mechanism to edit Flags
            /// </summary>
            private eVaccineFlags2 VaccineFlags2
            {
                get
                {
                    // The top two bits of the minimum-age byte carry these flags.
                    return (eVaccineFlags2)(Byte)(_MinVaxAge_d >> 6);
                }
                set
                {
                    // Keeps the six day bits and places the flags above them.
                    _MinVaxAge_d = Convert.ToByte( MinVaxAgeWithoutFlags | (Byte)value<<6 );
                }
            }

            /// <summary>
            /// Related internal mechanism to edit Flags
            /// </summary>
            private Byte MinVaxAgeWithoutFlags
            {
                get
                {
                    // Masks off the top two flag bits the same way VaccineFlags1 does. For
                    // example, 0x5E gives 30 days with ValidityStartsTwoWeeksAfterSecondShot set.
                    return (Byte)((Byte)(_MinVaxAge_d << 2) >> 2 );
                }
                set
                {
                    _MinVaxAge_d = Convert.ToByte( ( ((Byte)VaccineFlags2) <<6 ) | value );
                }
            }

            /// <summary>
            /// Related internal mechanism to edit Flags
            /// </summary>
            private eFFUFlags FFUFlags
            {
                get
                {
                    // Takes the upper four bits; the lower four belong to
                    // MaxVaxAgeAfterSecondVaccination.
                    return (eFFUFlags)(Byte)(_FFU_MaxVaxAgeAfterSecondVaccination >> 4);
                }
                set
                {
                    // Keeps the month count in the lower four bits and places the flags above it.
                    _FFU_MaxVaxAgeAfterSecondVaccination = Convert.ToByte( (Byte)MaxVaxAgeAfterSecondVaccination | (((Byte)value)<<4));
                }
            }
            public Int32 MaxVaxAgeAfterSecondVaccination
            {
                get
                {
                    // Returns only the low four bits, so the result is 0–15 months.
                    return (Byte)((Byte)(_FFU_MaxVaxAgeAfterSecondVaccination << 4) >> 4);
                }
                set
                {
                    // Keeps the upper four FFU bits and ORs the new value in below them.
                    _FFU_MaxVaxAgeAfterSecondVaccination = Convert.ToByte( ( (Byte)(_FFU_MaxVaxAgeAfterSecondVaccination >> 4)) << 4 | (Byte)value);
                }
            }
            public eGreenPassUnit MaxVaxAgeAfterSecondVaccinationUnit
            {
                get
                {
                    return eGreenPassUnit.Month;
                }
            }


            public eGreenPassUnit MinVaxAgeAfterFirstVaccinationUnit
            {
                get
                {
                    return GreenPassDetails.eGreenPassUnit.Day;
                }
                set
                {
                    // Day is the only unit SetMinVaxAgeAfterFirstVaccination accepts, so any other
                    // unit throws.
                    SetMinVaxAgeAfterFirstVaccination(value, MinVaxAgeAfterFirstVaccination);
                }
            }
            public Int32 MinVaxAgeAfterFirstVaccination
            {
                get
                {
                    return MinVaxAgeWithoutFlags;
                }
                set
                {
                    SetMinVaxAgeAfterFirstVaccination(MinVaxAgeAfterFirstVaccinationUnit, value);
                }
            }
            public TimeSpan MinVaxAgeAfterFirstVaccination_TimeSpan
            {
                get
                {
                    return new TimeSpan(MinVaxAgeAfterFirstVaccination, 0, 0, 0);
                }
            }
            public void SetMaxVaxAgeAfterSecondVaccination(eGreenPassUnit timeUnit, int value)
            {
                // Four bits hold at most 15 months, and Month is the only unit accepted.
                if (value > 15)
                    throw new ArgumentException("Can't store values > 15");
                switch (timeUnit)
                {
                    case GreenPassDetails.eGreenPassUnit.Month:
                        // Keeps the FFU bits in the upper half of the byte.
                        _FFU_MaxVaxAgeAfterSecondVaccination = Convert.ToByte((Byte)value | (((Byte)FFUFlags) << 4));
                        break;
                    default:
                        throw new ArgumentException("Unsupported unit for MaxVaxAgeAfterSecondVaccination");
                }
            }
            public void SetMinVaxAgeAfterFirstVaccination(eGreenPassUnit timeUnit, int value)
            {
                // Six bits hold at most 63 days.
                if (value > 63)
                    throw new ArgumentException("Can't store values > 63");
                switch (timeUnit)
                {
                    case GreenPassDetails.eGreenPassUnit.Day:
                        // Keeps the flags in bits 7–6 and replaces the day count.
                        _MinVaxAge_d = Convert.ToByte( (Byte)value | (((Byte)VaccineFlags2) << 6));
                        break;
                    default:
                        throw new ArgumentException("Unsupported unit for MinVaxAge");
                }

            }

            public eGreenPassUnit MaxVaxAgeAfterFirstVaccinationUnit
            {
                get
                {
                    // Decodes the unit from bit 7 of the same byte that holds the value.
                    if (_MaxVaxAge_dM < 0x80)
                        return GreenPassDetails.eGreenPassUnit.Day;
                    else
                        return GreenPassDetails.eGreenPassUnit.Month;
                }
                set
                {
                    // Re-encodes the current number under the new unit, so 6 days becomes 6 months
                    // (0x86). NotSet clears the byte to 0, which reads back as 0 days.
                    SetMaxVaxAgeAfterFirstVaccination(value, MaxVaxAgeAfterFirstVaccination);
                }
            }
            public Int32 MaxVaxAgeAfterFirstVaccination
            {
                get
                {
                    // Subtracting 0x80 strips the unit bit, so 0x86 gives 6.
                    if (MaxVaxAgeAfterFirstVaccinationUnit == eGreenPassUnit.Month)
                        return _MaxVaxAge_dM - 0x80;
                    return _MaxVaxAge_dM;
                }
                set
                {
                    SetMaxVaxAgeAfterFirstVaccination(MaxVaxAgeAfterFirstVaccinationUnit, value);
                }
            }
            public TimeSpan MaxVaxAgeAfterFirstVaccination_TimeSpan
            {
                get
                {
                    if (this.MaxVaxAgeAfterFirstVaccinationUnit == GreenPassDetails.eGreenPassUnit.Month)
                    {
                        // Months have no fixed length, so the span is measured from the current
                        // UTC time. One month from 31 January ends on the last day of February,
                        // giving 28 or 29 days, while one month from 1 March gives 31.
                        DateTime now = DateTime.UtcNow;
                        return now.AddMonths(this.MaxVaxAgeAfterFirstVaccination) - now;
                    }
                    return new TimeSpan(this.MaxVaxAgeAfterFirstVaccination, 0, 0, 0);
                }
            }
            public void SetMaxVaxAgeAfterFirstVaccination(eGreenPassUnit timeUnit, int value)
            {
                // Seven bits hold at most 127. Day stores the value as it is, and Month adds 0x80.
                if (value > 127)
                    throw new ArgumentException("Can't store values > 127");
                switch (timeUnit)
                {
                    case GreenPassDetails.eGreenPassUnit.Day:
                        _MaxVaxAge_dM = Convert.ToByte(value);
                        break;
                    case GreenPassDetails.eGreenPassUnit.Month:
                        _MaxVaxAge_dM = Convert.ToByte(value + 0x80);
                        break;
                    case GreenPassDetails.eGreenPassUnit.NotSet:
                        // NotSet ignores the value after the range check and clears the byte.
                        _MaxVaxAge_dM = 0;
                        break;
                    default:
                        throw new ArgumentException("Unsupported unit for MaxVaxAge");
                }

            }
            public TimeSpan MaxVaxAgeAfterSecondVaccination_TimeSpan
            {
                get
                {
                    if (this.MaxVaxAgeAfterSecondVaccinationUnit == GreenPassDetails.eGreenPassUnit.Month)
                    {
                        // The span depends on the current UTC date, as it does for the first-shot
                        // maximum.
                        DateTime now = DateTime.UtcNow;
                        return now.AddMonths(this.MaxVaxAgeAfterSecondVaccination) - now;
                    }
                    return new TimeSpan(this.MaxVaxAgeAfterSecondVaccination, 0, 0, 0);
                }
            }

            /// <summary>
            /// Values for the upper four bits of the last record byte.
            /// </summary>
            private enum eFFUFlags : Byte
            {
                Unset = 0,
                FFU1 = 1,
                FFU2 = 2
            }

            /// <summary>
            /// Values for the two low bits of the record's first byte.
            /// </summary>
            private enum eVaccineFlags1 : Byte
            {
                None = 0,
                Allowed = 0x01,
                TwoVaccinationsMandatory = 0x02
            }
            /// <summary>
            /// Values for the two high bits of the minimum-age byte.
            /// </summary>
            private enum eVaccineFlags2 : Byte
            {
                Unset = 0,
                ValidityStartsTwoWeeksAfterSecondShot = 0x01,
                FFU2 = 0x02
            }
        }

        /// <summary>
        /// Bits of header byte 0; the boolean properties below test and set them one at a time.
        /// </summary>
        public enum eBaseFlags : Byte
        {
            Unset = 0,
            Version1Compatible = 0x01,
            AntigenTestOnSameDayOnly = 0x02,
            TransmitTypeOfProof = 0x04,
            RequireAdditionalTest = 0x08,
            DontRequireTestForBooster = 0x10
        }
        /// <summary>
        /// Units used by the getters and setters. The blob encodes each unit in a high bit or
        /// implies it, and never stores this number.
        /// </summary>
        public enum eGreenPassUnit
        {
            NotSet = 0,
            Minute = 1,
            Hour = 2,
            Day = 3,
            Month = 4
        }

        /// <summary>
        /// GET/SET API
        /// </summary>
        /// <returns>internal represention unit</returns>
        public eGreenPassUnit AntigenTestAgeUnit
        {
            get
            {
                // A stored 0 reads as Minute, because SetAntigenTestAge writes 0 without the hour
                // bit.
                if (_AntigenTestAge_mh < 0x80)
                    return eGreenPassUnit.Minute;
                else
                    return eGreenPassUnit.Hour;
            }
            set
            {
                // Re-encodes the current number under the new unit. When the age is 0 the byte
                // stays 0, so the unit still reads as Minute.
                SetAntigenTestAge(value, AntigenTestAge);
            }
        }

        public eBaseFlags BaseFlags
        {
            get
            {
                // Returns the raw header byte, including the version bit and any higher bits read
                // from a blob.
                return (eBaseFlags)_BaseFlags;
            }
        }

        public Boolean AntigenTestOnSameDayOnly
        {
            get
            {
                return (_BaseFlags & (Byte)eBaseFlags.AntigenTestOnSameDayOnly) == (Byte)eBaseFlags.AntigenTestOnSameDayOnly;
            }
            set
            {
                // Combines with the current byte, so the other flag bits are kept; the three flag
                // properties below work the same way.
                if (value)
                    _BaseFlags = (Byte)((Byte)BaseFlags | (Byte)eBaseFlags.AntigenTestOnSameDayOnly);
                else
                    _BaseFlags = (Byte)((Byte)BaseFlags & ~((Byte)eBaseFlags.AntigenTestOnSameDayOnly));
            }
        }

        public Boolean TransmitGreenPassTypeOfProof
        {
            get
            {
                return (_BaseFlags & (Byte)eBaseFlags.TransmitTypeOfProof) == (Byte)eBaseFlags.TransmitTypeOfProof;
            }
            set
            {
                if (value)
                    _BaseFlags = (Byte)((Byte)BaseFlags | (Byte)eBaseFlags.TransmitTypeOfProof);
                else
                    _BaseFlags = (Byte)((Byte)BaseFlags & ~((Byte)eBaseFlags.TransmitTypeOfProof));
            }
        }

        public Boolean RequireAdditionalTest
        {
            get
            {
                return (_BaseFlags & (Byte)eBaseFlags.RequireAdditionalTest) == (Byte)eBaseFlags.RequireAdditionalTest;
            }
            set
            {
                if (value)
                    _BaseFlags = (Byte)((Byte)BaseFlags | (Byte)eBaseFlags.RequireAdditionalTest);
                else
                    _BaseFlags = (Byte)((Byte)BaseFlags & ~((Byte)eBaseFlags.RequireAdditionalTest));
            }
        }
        public Boolean DontRequireTestForBooster
        {
            get
            {
                return (_BaseFlags & (Byte)eBaseFlags.DontRequireTestForBooster) == (Byte)eBaseFlags.DontRequireTestForBooster;
            }
            set
            {
                if (value)
                    _BaseFlags = (Byte)((Byte)BaseFlags | (Byte)eBaseFlags.DontRequireTestForBooster);
                else
                    _BaseFlags = (Byte)((Byte)BaseFlags & ~((Byte)eBaseFlags.DontRequireTestForBooster));
            }
        }
        public Int32 AntigenTestAge
        {
            get
            {
                // A stored 152 reads as 152 − 128 = 24 hours.
                if (AntigenTestAgeUnit == eGreenPassUnit.Hour) // Hour is the current max scale for this variable
                    return _AntigenTestAge_mh - 128;
                else // Minute is the current min scale for this variable
                    return _AntigenTestAge_mh;
            }
            set
            {
                SetAntigenTestAge(AntigenTestAgeUnit, value);
            }
        }

        public TimeSpan AntigenTestAge_TimeSpan
        {
            get
            {
                // Converts the age to hours or to minutes according to the unit bit.
                if (AntigenTestAgeUnit == eGreenPassUnit.Hour)
                    return new TimeSpan(AntigenTestAge, 0, 0);// Values >= 128 mean hours
                else
                    return new TimeSpan(0, AntigenTestAge, 0);// Values < 128 mean minutes
            }
        }
        public void SetAntigenTestAge(eGreenPassUnit timeUnit, int value)
        {
            if (value > 127)
                throw new ArgumentException("Can't store values > 127");
            // Zero is stored as 0 whatever the unit, so zero has only one encoding.
            if (value == 0)
                _AntigenTestAge_mh = 0;
            else
                switch (timeUnit)
                {
                    case GreenPassDetails.eGreenPassUnit.Minute:
                        _AntigenTestAge_mh = Convert.ToByte(value);
                        break;
                    case GreenPassDetails.eGreenPassUnit.Hour:
                        _AntigenTestAge_mh = Convert.ToByte(value + 128);
                        break;
                    default:
                        throw new ArgumentException("Unsupported unit for AntigenTestAge");
                }
        }

        public eGreenPassUnit PCRTestAgeUnit
        {
            get
            {
                return eGreenPassUnit.Hour;
            }
        }

        public Int32 PCRTestAge
        {
            get
            {
                return _PCRTestAge_h;
            }
            set
            {
                SetPCRTestAge(PCRTestAgeUnit, value);
            }
        }

        public TimeSpan PCRTestAge_TimeSpan
        {
            get
            {
                return new TimeSpan(PCRTestAge, 0, 0);
            }
        }
        public void SetPCRTestAge(eGreenPassUnit timeUnit, int value)
        {
            if (value > 255)
                throw new ArgumentException("Can't store values > 255");
            // The whole byte is the hour count, so 0 to 255 fit, and any non-zero value must come
            // with Hour.
            if (value == 0)
                _PCRTestAge_h = 0;
            else
                if (timeUnit == GreenPassDetails.eGreenPassUnit.Hour)
                _PCRTestAge_h = Convert.ToByte(value);
            else
                throw new ArgumentException("Unsupported unit for PCRTestAge");
        }

        public eGreenPassUnit AntibodyTestAgeUnit
        {
            get
            {
                // Bit 7 selects months, so 0 reads as Day.
                if (_AntibodyTestAge_dM < 128)
                    return eGreenPassUnit.Day;
                return eGreenPassUnit.Month;
            }
            set
            {
                SetAntibodyTestAge(value, AntibodyTestAge);
            }
        }
        public Int32 AntibodyTestAge
        {
            get
            {
                if (AntibodyTestAgeUnit == eGreenPassUnit.Month)
                    return _AntibodyTestAge_dM - 128;
                else
                    return _AntibodyTestAge_dM;
            }
            set
            {
                SetAntibodyTestAge(AntibodyTestAgeUnit, value);
            }
        }
        public TimeSpan AntiBodyTestAge_TimeSpan
        {
            get
            {
                // Turns months into a span from the current UTC time, so the same stored value can
                // give different spans on different dates.
                if (this.AntibodyTestAgeUnit == GreenPassDetails.eGreenPassUnit.Month)
                {
                    DateTime now = DateTime.UtcNow;
                    return now.AddMonths(this.AntibodyTestAge) - now;
                }
                return new TimeSpan(this.AntibodyTestAge, 0, 0, 0);
            }
        }

        public void SetAntibodyTestAge(eGreenPassUnit timeUnit, int value)
        {
            if (value > 127)
                throw new ArgumentException("Can't store values > 127");
            // Zero is stored as 0 regardless of unit, so after setting 0 the unit reads back as
            // Day.
            if (value == 0)
                _AntibodyTestAge_dM = 0;
            else
                switch (timeUnit)
                {
                    case GreenPassDetails.eGreenPassUnit.Day:
                        _AntibodyTestAge_dM = Convert.ToByte(value);
                        break;
                    case GreenPassDetails.eGreenPassUnit.Month:
                        _AntibodyTestAge_dM = Convert.ToByte(value + 128);
                        break;
                    default:
                        throw new ArgumentException("Unsupported unit for TiterTestAge");
                }
        }
    }
}
