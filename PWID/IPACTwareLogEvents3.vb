''' <summary>
''' Single callback that passes the log-active flag.
''' </summary>
Public Interface IPACTwareLogEvents3
    Sub OnLogActive(logactive As Boolean)
End Interface
