using System;

namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    /// <summary>
    /// Kind of proof a pass (or a key restriction) stands for. Sent as Int32.
    /// </summary>
    public enum eGreenPassTypeOfProof : Int32
    {
        Unset = 0,
        Unknown_Or_Implicit = 1,
        Antigen_Test = 2,
        PCR_Test = 3,
        Antibody_Test = 4,
        Vaccination = 5,
        Recovery = 6,
        LightCertificate = 7
    }
}
