// Stand-in for the access server's database: the plain data file (JSON) the server stub
// answers from. Users, terminals with their terminal config, areas, area changes, events,
// tickets with validity and entry rules and their on-site checks (confirmation, green pass,
// personalization), the domain's green pass settings and personalization key, green pass keys,
// the client update package and the administration items (see AdminStore).
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.Json;
using System.Text.Json.Serialization;
using lantavel.selnozo.access.TransObjects;
using HC = lantavel.selnozo.access.TransObjects.HealthCheck;

namespace AccessServerStub
{
    public sealed class ServerData
    {
        public DomainData Domain { get; set; } = new DomainData();
        public List<UserData> Users { get; set; } = new List<UserData>();
        public List<TerminalData> Terminals { get; set; } = new List<TerminalData>();
        public List<SymbologyData> Symbologies { get; set; } = new List<SymbologyData>();
        public List<AreaData> Areas { get; set; } = new List<AreaData>();
        public List<AreaChangeData> AreaChanges { get; set; } = new List<AreaChangeData>();
        public List<EventData> Events { get; set; } = new List<EventData>();
        public List<TicketData> Tickets { get; set; } = new List<TicketData>();
        public List<GreenPassKeyData> GreenPassKeys { get; set; } = new List<GreenPassKeyData>();
        public ClientUpdateData ClientUpdate { get; set; } = new ClientUpdateData();
        public KeyListData KeyLists { get; set; } = new KeyListData();
        /// <summary>Administration items: domain id (0 for domains and ticket systems) -> item type name -> items.</summary>
        public Dictionary<int, Dictionary<string, JsonElement[]>> Admin { get; set; } = new Dictionary<int, Dictionary<string, JsonElement[]>>();
        /// <summary>Tickets per clientSync_DL reply.</summary>
        public int SyncPageSize { get; set; } = 200;
        /// <summary>Green pass keys per GreenPassPublicKey reply.</summary>
        public int KeyPageSize { get; set; } = 20;

        internal static readonly JsonSerializerOptions JsonOptions = new JsonSerializerOptions
        {
            PropertyNameCaseInsensitive = true,
            PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
            ReadCommentHandling = JsonCommentHandling.Skip,
            AllowTrailingCommas = true,
            DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingDefault,
            WriteIndented = false,
            // Settings, statuses and the scan engine by their names ("A, B" for flags) or numbers.
            Converters = { new JsonStringEnumConverter() }
        };

        public static ServerData Load(string path)
        {
            return JsonSerializer.Deserialize<ServerData>(File.ReadAllText(path), JsonOptions);
        }
    }

    public sealed class DomainData
    {
        public int Id { get; set; } = 1;
        public string Name { get; set; } = "";
        public string SystemGuid { get; set; } = "00000000-0000-0000-0000-000000000001";
        public string WelcomeMessage { get; set; } = "";
        public string ServerNodeName { get; set; } = "";
        public int MaxActiveEvents { get; set; }
        /// <summary>The domain's green pass settings (terminal config), the issuers acknowledged among them.</summary>
        public HC.eGreenPassSettings GreenPassSettings { get; set; }
        /// <summary>The domain's green pass details (terminal config); tickets without own details take these.</summary>
        public GreenPassDetailsData GreenPassDetails { get; set; }
        /// <summary>PEM public key that checks the phone signature of personalization barcodes (login answer).</summary>
        public string PersonalizationKey { get; set; } = "";
        public string PersonalizationKeyId { get; set; } = "";
    }

    /// <summary>Plain form of HealthCheck.GreenPassDetails.</summary>
    public sealed class GreenPassDetailsData
    {
        public int PcrTestAge_h { get; set; }
        public int AntigenTestAge_h { get; set; }
        public int AntibodyTestAge_d { get; set; }
        public List<VaccineData> Vaccines { get; set; } = new List<VaccineData>();

        public HC.GreenPassDetails ToDetails()
        {
            var d = new HC.GreenPassDetails();
            d.SetPCRTestAge(HC.GreenPassDetails.eGreenPassUnit.Hour, PcrTestAge_h);
            d.SetAntigenTestAge(HC.GreenPassDetails.eGreenPassUnit.Hour, AntigenTestAge_h);
            d.SetAntibodyTestAge(HC.GreenPassDetails.eGreenPassUnit.Day, AntibodyTestAge_d);
            var list = new List<HC.GreenPassDetails.VaccineSetting>();
            foreach (var v in Vaccines)
            {
                var vs = new HC.GreenPassDetails.VaccineSetting { VaccineIdentifier = v.Vaccine, VaccineAllowed = true, TwoVaccinationsMandatory = v.TwoShots };
                vs.SetMinVaxAgeAfterFirstVaccination(HC.GreenPassDetails.eGreenPassUnit.Day, v.MinDaysAfterFirstShot);
                list.Add(vs);
            }
            d.StoredVaccineList = list;
            return d;
        }
    }

    public sealed class VaccineData
    {
        public HC.eVaccineIdentifier Vaccine { get; set; }
        public int MinDaysAfterFirstShot { get; set; }
        public bool TwoShots { get; set; }
    }

    public sealed class UserData
    {
        public int Id { get; set; }
        public string Name { get; set; } = "";
        public string Password { get; set; } = "";
        /// <summary>eUserRights bits (2 = areas switchable, 32 = sync mode choosable).</summary>
        public int Rights { get; set; } = 1;
        public bool Blocked { get; set; }
        /// <summary>The logon is refused with Password_Expired until the password is changed.</summary>
        public bool PasswordExpired { get; set; }
        /// <summary>Terminal numbers the user may log on to; empty = all.</summary>
        public List<int> Terminals { get; set; } = new List<int>();
    }

    public sealed class TerminalData
    {
        public int No { get; set; }
        public int Id { get; set; }
        public string Name { get; set; } = "";
        public bool Locked { get; set; }
        public List<int> AreaChanges { get; set; } = new List<int>();
        public int DefaultAreaChange { get; set; }
        public TerminalConfigData Config { get; set; } = new TerminalConfigData();
    }

    public sealed class TerminalConfigData
    {
        public int Language { get; set; }
        /// <summary>ClientSession.eSyncMode: 1 none, 2 manual, 3 auto, 4 disabled.</summary>
        public int SyncMode { get; set; } = 3;
        /// <summary>eScanMode: 0 online when possible, 1 online when needed, 2 local only.</summary>
        public int ScanMode { get; set; }
        public int SyncInterval_s { get; set; } = 10;
        public int ConnectionCheckerTimeout_s { get; set; } = 3;
        public int ScanCommitTimeout_s { get; set; } = 30;
        /// <summary>A second OK scan of a ticket on the same terminal within this time is a double scan (0 = off).</summary>
        public int DoubleScanTrapTime_s { get; set; } = 10;
        public int DoubleScanWarningTimeout_s { get; set; }
        public int EntryStatsVisibility { get; set; }
        public int InfoModeAllowance { get; set; } = 1;
        public int Flags { get; set; }
        public bool AreaSwitchable { get; set; }
        public bool AcousticResponse { get; set; } = true;
        public bool WaitForCommit { get; set; }
        public int ResultFadeout_s { get; set; } = 3;
        public int FlickerDuration_ms { get; set; } = 500;
        /// <summary>PIN the app asks before its settings open (0 = none).</summary>
        public int SettingPIN { get; set; }
        public string EventUUID { get; set; } = "";
        /// <summary>Barcode the +/- counting buttons scan (with flag 64, CountingModeEnabled).</summary>
        public string CountingBarcode { get; set; } = "";
        /// <summary>Camera scan engine: Default (ZXing) or Scandit.</summary>
        public TransDef.eScanEngine ScanEngine { get; set; }
    }

    public sealed class SymbologyData
    {
        /// <summary>TransDef.eSymbology.</summary>
        public int Symbology { get; set; }
        public int MinLength { get; set; }
        public int MaxLength { get; set; }
    }

    public sealed class AreaData
    {
        public int Id { get; set; }
        public string Name { get; set; } = "";
        public int Capacity { get; set; }
    }

    public sealed class AreaChangeData
    {
        public int Id { get; set; }
        public int SourceAreaId { get; set; }
        public int TargetAreaId { get; set; }
        /// <summary>The terminal may scan it in the reverse direction.</summary>
        public bool Switchable { get; set; }
        /// <summary>Directed entry area (0 = undirected).</summary>
        public int EntryAreaId { get; set; }
    }

    public sealed class EventData
    {
        public int Id { get; set; }
        public string Uuid { get; set; } = "";
        public string Title { get; set; } = "";
        public DateTime DateUtc { get; set; }
        public bool Active { get; set; } = true;
        /// <summary>Schedule; when both are set it decides instead of Active.</summary>
        public DateTime? ActiveFromUtc { get; set; }
        public DateTime? ActiveUntilUtc { get; set; }
    }

    public sealed class TicketData
    {
        public int Id { get; set; }
        public int EventId { get; set; }
        /// <summary>Several tickets with one barcode form a shared medium.</summary>
        public string Barcode { get; set; } = "";
        public string TicketType { get; set; } = "";
        public string ScanText { get; set; } = "";
        public int PriceLevel { get; set; }
        /// <summary>Area changes the ticket is valid for.</summary>
        public List<int> AreaChanges { get; set; } = new List<int>();
        public DateTime? ValidFromUtc { get; set; }
        public DateTime? ValidUntilUtc { get; set; }
        /// <summary>Entries into the target area allowed in total (0 = unlimited).</summary>
        public int MaxEntries { get; set; }
        /// <summary>Re-entry while already inside the target area is allowed.</summary>
        public bool MultipleEntries { get; set; }
        /// <summary>Validity ends this many minutes after the first entry (0 = no limit).</summary>
        public int ValidAfterFirstScan_min { get; set; }
        public bool Cancelled { get; set; }
        /// <summary>An OK scan asks for confirmation and stays pending until committed.</summary>
        public bool DemandConfirmation { get; set; }
        public TransDef.ePersonalizationSettings PersonalizationSettings { get; set; }
        public TransDef.ePersonalizationStatus PersonalizationStatus { get; set; }
        /// <summary>GreenPass_Required asks for a green pass at entry.</summary>
        public HC.eGreenPassSettings GreenPassSettings { get; set; }
        public HC.eGreenPassStatus GreenPassStatus { get; set; }
        /// <summary>Null = the domain's details.</summary>
        public GreenPassDetailsData GreenPassDetails { get; set; }
        public string FirstName { get; set; } = "";
        public string LastName { get; set; } = "";
        public string SeatInfo { get; set; } = "";
        public string EntryText { get; set; } = "";
        public string AreaText { get; set; } = "";
        public string Row { get; set; } = "";
        public string Seat { get; set; } = "";
    }

    public sealed class GreenPassKeyData
    {
        /// <summary>InternalGreenPassID; the client asks for keys above the highest it holds.</summary>
        public int Id { get; set; }
        /// <summary>HealthCheck.eGreenPassIssuer value.</summary>
        public int Issuer { get; set; }
        public string KeyId { get; set; } = "";
        public int TypeOfProof { get; set; }
        public string Country { get; set; } = "";
        public string Curve { get; set; } = "";
        /// <summary>Base64.</summary>
        public string EcdsaX { get; set; } = "";
        public string EcdsaY { get; set; } = "";
        public string SymKey { get; set; } = "";
        /// <summary>Base64 SubjectPublicKeyInfo.</summary>
        public string RsaPublicKey { get; set; } = "";
    }

    public sealed class ClientUpdateData
    {
        /// <summary>Clients with a lower ClientVersion are offered the package.</summary>
        public int Version { get; set; }
        /// <summary>Package file, relative to the data file; served under the same relative URL path.</summary>
        public string File { get; set; } = "";
    }

    public sealed class KeyListData
    {
        public string AuthorityCN { get; set; } = "Key List Authority";
    }
}
