using System;

namespace PWDiagnosisScanComponent
{
    /// <summary>
    /// Will be thrown, if a device is connected via Profibus and
    /// does not support the PROFIBUS-PA-Profil 3.02
    /// </summary>
    public class ProfibusProfileNotSupportedException : Exception
    {
        public ProfibusProfileNotSupportedException(string message)
            : base(message)
        { }
    }
}
