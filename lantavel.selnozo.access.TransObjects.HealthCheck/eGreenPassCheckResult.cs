namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    /// <summary>
    /// Outcome of GreenPassHelper.CheckGreenPass; valid is the default a fresh result starts with.
    /// Member names are used as translation keys.
    /// </summary>
    public enum eGreenPassCheckResult
    {
        valid = 0,
        issuerNotAcknowledged,
        vaccineNotValidYet,
        expired,
        testIsPositive,
        publicKeyError,
        apiError,
        additionalProofRequired,
        typeOfProofNotAllowed,
        vaccineNotAcknowledged,
        amountOfVaccinationsNotMet,
        RequireTicketInfo,
        InvalidDob,
        RESULT_FAIL,
        RESULT_FAIL_DATE_WRONG_RANGE,
        RESULT_OK_BUT_NOT_VALID_UNTIL,
        RESULT_FAIL_VACCINE_OR_TESTTYPE_CANNOT_BE_DETERMINED,
        RESULT_FAIL_VACCINE_INVALID_AND_NOT_VACCINATED,
        RESULT_FAIL_QR_CODE_INVALID
    }
}
