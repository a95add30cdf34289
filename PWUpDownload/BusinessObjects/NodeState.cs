namespace PWUpDownload.BusinessObjects
{
    /// <summary>
    /// Behaviour settings for protocol errors during initiation
    /// </summary>
    public enum ErrorBehaviourEnum 
    { 
        /// <summary>
        /// Starts at 1, so an uninitialised value is neither CONTINUE nor ABORT.
        /// </summary>
        CONTINUE = 1,
        ABORT = 2
    }

    /// <summary>
    /// Defines the state of Upload/Download operations
    /// </summary>
    public enum NodeState 
    { 
        /// <summary>
        /// Numbering starts at 1, so default(NodeState) is 0 and matches no named state.
        /// </summary>
        ACTIVE = 1, 
        INACTIVE = 2, 
        ERROR = 3,
        SUCCESS = 4,
        ABORTED = 5,
        NOT_SUPPORTED = 6,
        ABORT_STARTED = 7
    }
}
