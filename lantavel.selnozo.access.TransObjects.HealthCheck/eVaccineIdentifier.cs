namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    /// <summary>
    /// Stored in the top six bits of a GreenPassDetails vaccine setting, so values stay at or
    /// below 63.
    /// </summary>
    public enum eVaccineIdentifier
    {
        Unset = 0,
        Other_or_Unknown = 1,
        BiontechPfizer = 2,
        JohnsonJohnson = 3,
        Moderna = 4,
        AstraZeneca = 5,
        INTERNAL_Recovery = 63
    }
}
