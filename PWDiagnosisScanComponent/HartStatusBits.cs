namespace PWDiagnosisScanComponent
{
    /// <summary>
    /// Bit masked state of the device in the HART protocol
    /// </summary>
    enum HartStatusBits
    {
        /// <summary>
        /// out of specification is the state, if the device measure value are out of his specification
        /// </summary>
        OutOfSpecification = 0x01,
        /// <summary>
        /// check function: the device is currently in function test mode
        /// </summary>
        CheckFunction = 0x10,
        /// <summary>
        /// failure: the device have an irecoverable error (device failure)
        /// </summary>
        Failure = 0x0080
    };
}
