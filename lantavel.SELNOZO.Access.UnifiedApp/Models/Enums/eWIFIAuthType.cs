/*
 * Lists wifi authentication types; the last two names alias existing values.
 */
namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Enums
{
    public enum eWIFIAuthType
    {
        nopass = 0,
        WPA = 1,
        WEP = 2,
        /// <summary>
        /// Equal to nopass, so both names compare equal.
        /// </summary>
        nonEncrypted = nopass,
        psk = WPA
    }
}
