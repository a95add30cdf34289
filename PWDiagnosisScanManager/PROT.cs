/*
 * Enumerates three output priority levels used to tag output: informational, error and trace.
 */
using System.Windows.Forms;
using System.Security.Principal;
using PWUtil4;
using System.Xml.XPath;

namespace PWDiagnosisScanManager
{
    /// <summary>
    /// 出力用優先度列挙
    /// </summary>
    public enum PROT
    {
        INFO,
        ERROR,
        TRACE
    };
}
