namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    public class GreenPassCheckResult
    {
        public eGreenPassCheckResult BaseResult = eGreenPassCheckResult.valid;
        /// <summary>
        /// The vaccine setting a vaccination check was made against; null otherwise.
        /// </summary>
        public GreenPassDetails.VaccineSetting ApplyingVaccineSetting;
        public bool APIFetchingSuccess;
    }
}
