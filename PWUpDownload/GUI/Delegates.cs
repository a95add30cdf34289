namespace PWUpDownload.GUI
{
    /// <param name="onOff">onOff determines whether the form should be locked (true) or unlocked (false)</param>
    internal delegate void LockDuringExecutionDelegate(bool onOff);
}
