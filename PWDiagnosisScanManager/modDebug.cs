/*
 * Routes trace, debug and error output from the program to up to three sinks: an external COM
 * tracer, the kernel log, and the kernel error handler or a message box. Initialize must run
 * first. It takes the log and error interfaces from the kernel object and creates the tracer only
 * if a window titled "SELBERO Debug Tracer" is open. TraceIn and TraceOut bracket a method and
 * move a shared depth counter that ShowData puts in front of tracer lines. All state is static, so
 * every caller in the process shares one configuration until Dispose clears it.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Timers;
using System.Reflection;
using System.Diagnostics;
using System.Threading;

namespace PWDiagnosisScanManager
{
    public class modDebug
    {
        /// <summary>
        /// Late-bound tracer object; it stays null unless the tracer window was found, and it is
        /// dropped after its first failed call.
        /// </summary>
        static object m_TracObj = null;
        static bool m_Initialized = false;
        /// <summary>
        /// Nesting depth, kept at zero or above; ShowData pads it to two digits, so depth 3 gives
        /// the prefix " [03] ".
        /// </summary>
        static int m_StackDepth = 0;
        static string m_Name = "";
        static PWUtil4.clsDebug m_DebugClass = null;
        static PWID.IPACTwareErrorHandler m_PWBOError = null;
        static PWID.IPACTwareLog m_PWBOLog = null;
        /// <summary>
        /// Passing 0 as the class name makes FindWindow match on the window title alone.
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Auto, EntryPoint = "FindWindow")]
        internal static extern IntPtr FindWindow(int lpClassName, String lpWindowName);
        /// <summary>
        /// Clears the sinks so a later Initialize runs again; m_Name and m_StackDepth are kept.
        /// </summary>
        public static void Dispose()
        {
            m_TracObj = null;
            m_Initialized = false;
            m_DebugClass = null;
            m_PWBOError = null;
            m_PWBOLog = null;            
        }

        public static void Initialize(PWID.IPACTwareKernel pwbo)
        {
            Assembly callingAssembly = null;
            string separatorFound = "";

            // Repeated calls are ignored until Dispose resets the flag.
            if (m_Initialized == true)
                return;

            try
            {
                // Both casts share one catch, so if either interface is missing both sinks are
                // cleared and logging and error reporting stop together.
                m_PWBOError = (PWID.IPACTwareErrorHandler)pwbo;
                m_PWBOLog = (PWID.IPACTwareLog)pwbo;
            }
            catch
            {
                m_PWBOError = null;
                m_PWBOLog = null;
            }

            // This is the assembly of the method that called Initialize. Its full name starts with
            // the simple name followed by a comma, and NextString is given that text with the
            // comma separator.
            callingAssembly = Assembly.GetCallingAssembly();
            m_Name = callingAssembly.FullName;
            m_Name = PWUtil4.clsStringUtil.NextString(ref m_Name, ",", ref separatorFound, true);
            m_DebugClass = new PWUtil4.clsDebug();
            m_Initialized = true;
            // The tracer is tried only on NT platforms while its window is open; if creation
            // fails, the error is swallowed and m_TracObj stays null.
            if (Environment.OSVersion.Platform == PlatformID.Win32NT && modDebug.FindWindow(0, "SELBERO Debug Tracer") != System.IntPtr.Zero)
            {
                try
                {
                    m_TracObj = Activator.CreateInstance(Type.GetTypeFromProgID("FSDebugTrace.clsDebugTrace"));
                }
                catch
                {
                }
            }
        }

        public static void ShowData(PROT typ, string datastr)
        {
            object[] args;
            PWID.PACTwareEnumLogTyp logType;

            try
            {
                if (m_TracObj != null)
                {
                    // Arguments are the module name, the numeric PROT value and the text with its
                    // depth prefix, in that order.
                    args = new Object[] { m_Name, (int)typ, " [" + m_StackDepth.ToString().PadLeft(2, '0') + "] " + datastr };
                    m_TracObj.GetType().InvokeMember("ShowData",
                        BindingFlags.DeclaredOnly |
                        BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.InvokeMethod, null, m_TracObj, args);
                }
            }
            catch
            {
                // Any tracer failure turns the tracer off for good; nothing recreates it until
                // Dispose and Initialize run again.
                m_TracObj = null;
            }

            // The kernel log gets the plain text without the depth prefix.
            if (m_PWBOLog != null)
            {
                switch (typ)
                {
                    case PROT.ERROR:
                        logType = PWID.PACTwareEnumLogTyp.ID_LOG_ERROR;
                        break;
                    case PROT.TRACE:
                        logType = PWID.PACTwareEnumLogTyp.ID_LOG_TRACE;
                        break;
                    // Every type other than ERROR and TRACE is logged as debug.
                    default:
                        logType = PWID.PACTwareEnumLogTyp.ID_LOG_DEBUG;
                        break;
                }
                m_PWBOLog.Add(m_DebugClass, logType, datastr);
            }
        }

        public static void ShowExeption(Exception exp)
        {
            try
            {
                // Frame 1 is the method that called ShowExeption, so the report names the method
                // that caught the exception.
                StackFrame frame = new StackFrame(1);
                MethodBase method;
                bool reportedToErrorHandler = true;
                string indent = "";

                method = frame.GetMethod();

                // One space of indent per nesting level.
                for (int i = 0; i < m_StackDepth; i++)
                {
                    indent += " ";
                }

                ShowData(PROT.ERROR, indent + "ERROR: " + exp.Message);
                if (m_PWBOError != null)
                {
                    try
                    {
						// The error handler gets exp.ToString(), which includes the stack trace,
						// not only the message.
						m_PWBOError.Add(m_DebugClass, "!!!!! Unhandled PACTware Exception !!!!\r\n\r\n" +
							"METHOD: " + method.ReflectedType.Name + "->" + method.Name + "\r\n" +
							"ERROR : " + exp.ToString());
					}
					catch
					{
						reportedToErrorHandler = false;
					}
				}				
				else
				{
					reportedToErrorHandler = false;
				}

				// The message box is the fallback when there is no error handler or when the
				// handler threw; its caption is m_Name.
				if (reportedToErrorHandler == false)
				{
					MessageBox.Show("!!!!! Unhandled PACTware Exception !!!!\r\n\r\n" +
						"METHOD: " + method.ReflectedType.Name + "->" + method.Name + "\r\n" +
						"ERROR : " + exp.ToString(), m_Name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				}
            }
            catch
            {
            }
        }

        public static void TraceIn()
        {
            try
            {
				// Frame 1 is the method being entered, and the managed thread id is added so
				// traces from several threads can be told apart.
				StackFrame frame = new StackFrame(1);
				MethodBase method = frame.GetMethod();
				ShowData(PROT.TRACE, "+" + method.ReflectedType.Name + "->" + method.Name + 
					"(" + Thread.CurrentThread.ManagedThreadId+ ")"); 
				// The depth is raised after the trace line is written, so the "+" line shows the
				// caller's depth.
				m_StackDepth++;
            }
            catch
            {
            }
        }

        public static void TraceOut()
        {
            try
            {
                StackFrame frame = new StackFrame(1);
                // The depth is lowered before the line is written, so the "-" line matches its "+"
                // line: from depth 0, TraceIn prints [00] and raises it to 1, then TraceOut drops
                // it back to 0 and prints [00].
                m_StackDepth--;
                if (m_StackDepth < 0)
                    m_StackDepth = 0;
                MethodBase method = frame.GetMethod();
                string sTraceName;
                sTraceName = method.ReflectedType.Name + "->" + method.Name+
					"(" + Thread.CurrentThread.ManagedThreadId+ ")";
                ShowData(PROT.TRACE, "-" + sTraceName);
            }
            catch
            {
            }
        }
    }
}
