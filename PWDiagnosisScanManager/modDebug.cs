using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Timers;
using System.Reflection;
using System.Diagnostics;
using System.Threading;

namespace PWDiagnosisScanManager
{
    /// <summary>
    /// Static trace and log helper shared by the whole plug-in; the nesting depth is one counter
    /// for all threads.
    /// </summary>
    public class modDebug
    {
        static object m_TracObj = null;
        static bool m_Initialized = false;
        static int m_StackDepth = 0;
        static string m_Name = "";
        static PWUtil4.clsDebug m_DebugClass = null;
        static PWID.IPACTwareErrorHandler m_PWBOError = null;
        static PWID.IPACTwareLog m_PWBOLog = null;
        [DllImport("user32.dll", CharSet = CharSet.Auto, EntryPoint = "FindWindow")]
        internal static extern IntPtr FindWindow(int lpClassName, String lpWindowName);
        /// <summary>
        /// Clears all references so Initialize can run again later; the depth counter and module
        /// name are kept.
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
            Assembly myass = null;
            string tmpstr = "";

            // Only the first call takes effect; later calls keep the first kernel and caller name.
            if (m_Initialized == true)
                return;

            // If the kernel lacks either interface both stay null, and errors then fall back to a
            // message box.
            try
            {
                m_PWBOError = (PWID.IPACTwareErrorHandler)pwbo;
                m_PWBOLog = (PWID.IPACTwareLog)pwbo;
            }
            catch
            {
                m_PWBOError = null;
                m_PWBOLog = null;
            }

            // The name comes from the assembly that called Initialize, and NextString keeps the
            // text before the first comma, i.e. the simple name without version.
            myass = Assembly.GetCallingAssembly();
            m_Name = myass.FullName;
            m_Name = PWUtil4.clsStringUtil.NextString(ref m_Name, ",", ref tmpstr, true);
            m_DebugClass = new PWUtil4.clsDebug();
            m_Initialized = true;
            // The external tracer is created only when its window is open; without it tracing
            // still goes to the PACTware log.
            if (Environment.OSVersion.Platform == PlatformID.Win32NT && modDebug.FindWindow(0, "SELBERO Debug Tracer") != System.IntPtr.Zero)
            {
                try
                {
                    // A missing or failing COM object is ignored and tracing goes on without it.
                    m_TracObj = Activator.CreateInstance(Type.GetTypeFromProgID("FSDebugTrace.clsDebugTrace"));
                }
                catch
                {
                }
            }
        }

        public static void ShowData(PROT typ, string datastr)
        {
            object[] myparam;
            PWID.PACTwareEnumLogTyp logressource;

            try
            {
                if (m_TracObj != null)
                {
                    // Depth is padded to two digits, so depth 3 shows as " [03] ".
                    myparam = new Object[] { m_Name, (int)typ, " [" + m_StackDepth.ToString().PadLeft(2, '0') + "] " + datastr };
                    m_TracObj.GetType().InvokeMember("ShowData",
                        BindingFlags.DeclaredOnly |
                        BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.InvokeMethod, null, m_TracObj, myparam);
                }
            }
            catch
            {
                // After one failed call the tracer is dropped for the rest of the session.
                m_TracObj = null;
            }

            if (m_PWBOLog != null)
            {
                switch (typ)
                {
                    case PROT.ERROR:
                        logressource = PWID.PACTwareEnumLogTyp.ID_LOG_ERROR;
                        break;
                    case PROT.TRACE:
                        logressource = PWID.PACTwareEnumLogTyp.ID_LOG_TRACE;
                        break;
                    // Every type other than ERROR and TRACE is logged as internal.
                    default:
                        logressource = PWID.PACTwareEnumLogTyp.ID_LOG_DEBUG;
                        break;
                }
                m_PWBOLog.Add(m_DebugClass, logressource, datastr);
            }
        }

        public static void ShowExeption(Exception exp)
        {
            try
            {
                // Frame 1 is the method that called ShowExeption, which is reported as the failing
                // method.
                StackFrame mysf = new StackFrame(1);
                MethodBase mymeth;
                bool boolok = true;
                string spostr = "";

                mymeth = mysf.GetMethod();

                // Indents the log line one space per open trace level.
                for (int i = 0; i < m_StackDepth; i++)
                {
                    spostr += " ";
                }

                ShowData(PROT.ERROR, spostr + "ERROR: " + exp.Message);
                if (m_PWBOError != null)
                {
                    try
                    {
						m_PWBOError.Add(m_DebugClass, "!!!!! Unhandled PACTware Exception !!!!\r\n\r\n" +
							"METHOD: " + mymeth.ReflectedType.Name + "->" + mymeth.Name + "\r\n" +
							"ERROR : " + exp.ToString());
					}
					catch
					{
						boolok = false;
					}
				}				
				else
				{
					boolok = false;
				}

				// A message box is shown only when the error handler is missing or its Add call
				// failed.
				if (boolok == false)
				{
					MessageBox.Show("!!!!! Unhandled PACTware Exception !!!!\r\n\r\n" +
						"METHOD: " + mymeth.ReflectedType.Name + "->" + mymeth.Name + "\r\n" +
						"ERROR : " + exp.ToString(), m_Name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				}
            }
            catch
            {
            }
        }

        /// <summary>
        /// Must be paired with TraceOut in the same method so depth stays balanced.
        /// </summary>
        public static void TraceIn()
        {
            try
            {
				StackFrame mystackframe = new StackFrame(1);
				MethodBase mymethbase = mystackframe.GetMethod();
				ShowData(PROT.TRACE, "+" + mymethbase.ReflectedType.Name + "->" + mymethbase.Name + 
					"(" + Thread.CurrentThread.ManagedThreadId+ ")"); 
				// Depth is raised after logging, so the entry line shows the outer level.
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
                StackFrame mystackframe = new StackFrame(1);
                m_StackDepth--;
                // Stops the depth going negative when TraceOut runs without a matching TraceIn.
                if (m_StackDepth < 0)
                    m_StackDepth = 0;
                MethodBase mymethbase = mystackframe.GetMethod();
                string sTraceName;
                sTraceName = mymethbase.ReflectedType.Name + "->" + mymethbase.Name+
					"(" + Thread.CurrentThread.ManagedThreadId+ ")";
                ShowData(PROT.TRACE, "-" + sTraceName);
            }
            catch
            {
            }
        }
    }
}
