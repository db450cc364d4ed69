using lantavel.selnozo.access.TransObjects;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Enums
{
    /// <summary>
    /// Scanner and NFC errors. Each value equals the EVACException error code it stands for, as
    /// TranslateExtension casts between the two.
    /// </summary>
    public enum ScannerErrorCode
    {
        ScannerNotInitialized = EVACException.eErrorCode.CL_Scanner_Init_Failed,
        BarcodeManagerNotInitialized = EVACException.eErrorCode.CL_Scanner_BarcodeManager_Creation_Failed,
        ScannerCreatedButFailedtoInit = EVACException.eErrorCode.CL_Scanner_Device_Init_Failed,
        FailedToSetDecoderParams = EVACException.eErrorCode.CL_Scanner_Device_Set_Symbologies_Failed,
        BarcodeFailedToDeInit = EVACException.eErrorCode.CL_Scanner_Shutdown_Failed,
        NfcException = EVACException.eErrorCode.CL_Nfc_Error_Read_Tag,
        NfcTagInvalid = EVACException.eErrorCode.CL_Nfc_Error_NotCompliant_Tag
    }
}
