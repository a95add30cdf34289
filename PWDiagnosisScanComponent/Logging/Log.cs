using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using PWID;

namespace PWDiagnosisScanComponent.Logging
{
    /// <summary>
    /// Appends formatted entries to one file shared by all scan components, serialized through a
    /// single lock.
    /// </summary>
    public static class Log
    {
        public static string LogFile { get; private set; }
        private static string mEndOfMessage;
        private static object mLockWriteAccess;

        /// <summary>
        /// initializes the log and determines the log file path.
        /// </summary>
        static Log()
        {
            mEndOfMessage = "--------------------------------------------------------------------------------------------------------------------------------";
            mLockWriteAccess = new object();
            //for some reason the clsPACTware is not static, but it only needs Path
            GlobalVariables.PWStandardFunctionality = new PWUtil4.clsPACTware();
            // The placeholder is replaced by the installation path plus "\App", e.g. "C:\PW" gives
            // "C:\PW\App\ScanComponents.log".
            LogFile = GlobalConstants.CLOGGING_FILE.Replace(
                GlobalConstants.CPACTWARE_PATH_PLACEHOLDER,
                GlobalVariables.PWStandardFunctionality.Path.TrimEnd('\\', '/') + @"\App").Replace('\\', Path.DirectorySeparatorChar);
        }


        /// <summary>
        /// writes information about FDT object
        /// </summary>
        /// <param name="associatedProjectNode">the current project node</param>
        /// <param name="message">the log message</param>
        /// <param name="details">more detailed information</param>
        /// <param name="scanComponent">calling DiagnosisScanComponent</param>
        public static void Info(IPACTwareProjectNode associatedProjectNode, string fdtCall, string message, string details, DiagnosisScanComponentBase scanComponent, StackTrace stackTrace)
        {
            Write(associatedProjectNode, fdtCall, message, details, LogType.INFO, scanComponent, stackTrace);
        }

        /// <summary>
        /// writes information about FDT object
        /// </summary>
        /// <param name="projectNode">the current project node</param>
        /// <param name="message">the log message</param>
        /// <param name="details">more detailed information</param>
        /// <param name="scanComponent">calling DiagnosisScanComponent</param>
        public static void Info(IPACTwareProjectNode projectNode, string fdtCall, string message, string details, DiagnosisScanComponentBase scanComponent)
        {
            Write(projectNode, fdtCall, message, details, LogType.INFO, scanComponent, null);
        }

        /// <summary>
        /// writes information about FDT object
        /// </summary>
        /// <param name="projectNode">the current project node</param>
        /// <param name="message">the log message</param>
        /// <param name="details">more detailed information</param>
        /// <param name="ex">the occured exception</param>
        /// <param name="scanComponent">calling DiagnosisScanComponent</param>
        public static void Exception(IPACTwareProjectNode projectNode, string fdtCall, string message, string details, Exception ex, DiagnosisScanComponentBase scanComponent)
        {
            if (ex != null)
            {
                // The exception text comes first, followed by a blank line and then the caller's
                // details.
                details = ex.ToString() + Environment.NewLine + Environment.NewLine + details;
            }
            Write(projectNode, fdtCall, message, details, LogType.EXCEPTION, scanComponent, null);
        }

        /// <summary>
        /// writes information about FDT object
        /// </summary>
        /// <param name="projectNode">the current project node</param>
        /// <param name="message">the log message</param>
        /// <param name="details">more detailed information</param>
        /// <param name="scanComponent">calling DiagnosisScanComponent</param>
        public static void Error(IPACTwareProjectNode projectNode, string fdtCall, string message, string details, DiagnosisScanComponentBase scanComponent)
        {
            Write(projectNode, fdtCall, message, details, LogType.ERROR, scanComponent, null);
        }

        /// <summary>
        /// writes FDT request to log.
        /// </summary>
        /// <param name="projectNode">the current project node</param>
        /// <param name="message">the message to use.</param>
        /// <param name="requestXml">the FDT request xml</param>
        /// <param name="scanComponent">calling DiagnosisScanComponent</param>
        public static void FdtRequest(IPACTwareProjectNode projectNode, string fdtCall, string message, string requestXml, DiagnosisScanComponentBase scanComponent)
        {
            Write(projectNode, fdtCall, message, requestXml, LogType.REQUEST, scanComponent, null);
        }

        /// <summary>
        /// Writes the FDT response to log.
        /// </summary>
        /// <param name="projectNode">the current project node</param>
        /// <param name="message">the message to use.</param>
        /// <param name="responseXml">the FDT response xml</param>
        /// <param name="scanComponent">calling DiagnosisScanComponent</param>
        public static void FdtResponse(IPACTwareProjectNode projectNode, string fdtCall, string message, string responseXml, DiagnosisScanComponentBase scanComponent)
        {
            Write(projectNode, fdtCall, message, responseXml, LogType.RESPONSE, scanComponent, null);
        }

        /// <summary>
        /// writes information about FDT object
        /// </summary>
        /// <param name="projectNode">the current project node</param>
        /// <param name="message">the log message</param>
        /// <param name="details">more detailed information</param>
        /// <param name="logType">the type of the log message</param>
        /// <param name="scanComponent">calling DiagnosisScanComponent</param>
        private static void Write(IPACTwareProjectNode projectNode, string fdtCall, string message, string details, LogType logType, DiagnosisScanComponentBase scanComponent, StackTrace stackTrace)
        {
            // The lock keeps entries from different threads from interleaving in the file.
            lock (mLockWriteAccess)
            {
                try
                {
                    if (GlobalConstants.IsLogEnabled)
                    {
                        // The file is opened and closed per entry, so it can be read or moved
                        // between writes.
                        using (StreamWriter writer = File.AppendText(LogFile))
                        {
                            StringBuilder stringBuilder = new StringBuilder();
                            // Millisecond timestamp so entries from fast request/response pairs
                            // can be ordered.
                            stringBuilder.Append(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"));

                            stringBuilder.Append(" " + logType.ToString());
                            if (!string.IsNullOrEmpty(fdtCall))
                            {
                                stringBuilder.Append(" ");
                                stringBuilder.Append(fdtCall);
                            }

                            if (projectNode != null)
                            {
                                stringBuilder.Append(" ");
                                stringBuilder.Append(projectNode.Caption);
                            }

                            if (stackTrace != null)
                            {
                                stringBuilder.Append(Environment.NewLine);
                                // At most six frame names are written, innermost first, joined
                                // with "<-".
                                var methodNames = GetMethodNames(stackTrace);
                                stringBuilder.Append("CallStack(ThreadId=" + Thread.CurrentThread.ManagedThreadId + "): ");
                                int i = 0;
                                foreach (string methodName in methodNames)
                                {
                                    stringBuilder.Append(methodName);
                                    if (++i < methodNames.Count)
                                    {
                                        stringBuilder.Append("<-");
                                    }
                                }
                            }
                            if (!string.IsNullOrEmpty(message))
                            {
                                stringBuilder.Append(Environment.NewLine);
                                stringBuilder.Append(message);
                            }
                            // scanComponent must not be null; a null throws here and ends in the
                            // catch, so nothing is written.
                            if (!string.IsNullOrEmpty(scanComponent.InstanceId))
                            {
                                stringBuilder.Append(Environment.NewLine);
                                stringBuilder.Append("ScanComponentId = ");
                                stringBuilder.Append(scanComponent.InstanceId);
                            }
                            if (!string.IsNullOrEmpty(details))
                            {
                                stringBuilder.Append(Environment.NewLine);
                                stringBuilder.Append(details);
                            }
                            stringBuilder.Append(Environment.NewLine);
                            stringBuilder.Append(mEndOfMessage);
                            stringBuilder.Append(Environment.NewLine);

                            writer.Write(stringBuilder.ToString());
                            writer.Flush();
                        }
                    }
                }
                catch (Exception ex)
                {
                    {
                        string extMessage = string.Format("Error occured while trying to log scan component.");
                        // Failures are reported to the host log instead of thrown, so logging can
                        // never break a scan; PWLog3 must be set by then or this throws out of
                        // Write.
                        GlobalVariables.PWLog3.Add((IPACTwareDescriptor)projectNode, null, PACTwareEnumLogTyp.ID_LOG_ERROR,
                            extMessage + Environment.NewLine + ex.ToString());
                    }
                }
            }
        }

        /// <summary>
        /// Getting the Methodnames for current Stacktrace
        /// </summary>
        /// <param name="stackTrace">the stackTrace to get methods for</param>
        /// <returns>the names of at most six methods of the stack trace</returns>
        private static List<string> GetMethodNames(StackTrace stackTrace)
        {
            List<string> methodNames = new List<string>();
            for (int i = 0; i < 6; i++)
            {
                // Stops early when the trace has fewer than six frames.
                if (i > stackTrace.FrameCount - 1)
                {
                    break;
                }
                MethodBase mb = stackTrace.GetFrame(i).GetMethod();
                methodNames.Add(mb.Name);
            }
            return methodNames;
        }
    }
}
