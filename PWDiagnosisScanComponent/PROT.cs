namespace PWDiagnosisScanComponent
{
    /// <summary>
    /// Message category for protocol output, starting at 0.
    /// </summary>
    public enum PROT
    {
        /// <summary>
        /// general message
        /// </summary>
        INFO = 0,
        /// <summary>
        /// error message
        /// </summary>
        ERROR, 
        /// <summary>
        /// message for debugging purpose only
        /// </summary>
        TRACE
    };
}
