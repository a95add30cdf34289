namespace PWDiagnosisScanManager
{
    /// <summary>
    /// 切断要求デリゲート
    /// </summary>
    /// <param name="id"></param>
    /// <returns></returns>
    internal delegate bool DisconnectDelegate(string id);
}
