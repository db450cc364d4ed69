/*
 * Enumerates RFID modes: off, ISO 14443 enabled, or ISO 15693 enabled.
 */
namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Enums
{
    public enum eMC75A6RFID
    {
        disabled = 0,
        ISO14443Enabled = 1,
        ISO15693Enabled = 2
    }
}
