/*
 * Static tracing and error-reporting helpers shared by the component, whose state lives in static
 * fields. Initialize must run before the other methods are useful: it captures the kernel's error
 * handler and log, and it may create a COM tracer object. ShowData sends each line to that tracer
 * and to the kernel log. TraceIn and TraceOut wrap a method and move a shared nesting depth, and
 * ShowExeption reports failures, falling back to a message box. Dispose clears the state so that
 * Initialize can run again.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Reflection;
using System.Windows.Forms;

using PWID;
using PWUtil4;
using System.Threading;

namespace PWDiagnosisScanComponent
{
	public class modDebug
	{
		static private object m_TracObj=null;
		static bool m_Initialized=false;
		/// <summary>
		/// Nesting depth of TraceIn/TraceOut pairs, shared by all threads without a lock and shown
		/// as a two-digit prefix on each ShowData line.
		/// </summary>
		static int m_StackDepth=0;
		/// <summary>
		/// Taken from the assembly that calls Initialize and used as the tracer's source name and
		/// the message box caption.
		/// </summary>
		static string m_Name="";
        static clsDebug m_DebugClass = null;
        static IPACTwareErrorHandler m_PWBOError = null;
        static IPACTwareLog m_PWBOLog = null;

		[DllImport("user32.dll", CharSet=CharSet.Auto)]
		internal static extern IntPtr FindWindow(int lpClassName, string lpWindowName);

        static public void Dispose()
        {
            m_TracObj = null;
            m_Initialized = false;
            m_DebugClass = null;
            m_PWBOError = null;
            m_PWBOLog = null;
        }

		static public void Initialize(IPACTwareKernel pwbo)
		{
			// Later calls return at once, so the first kernel passed in is kept until Dispose
			// resets the flag.
			if (m_Initialized==true) return;
			Assembly	asm;
			string		dummyStr="";

            try
            {
                // Each cast throws if the kernel lacks that interface, and then both fields stay
                // null, which switches off kernel logging and error reporting.
                m_PWBOError = (IPACTwareErrorHandler)pwbo;
                m_PWBOLog = (IPACTwareLog)pwbo;
            }
            catch (Exception ex)
            {
                m_PWBOError = null;
                m_PWBOLog = null;
            }

			asm = Assembly.GetCallingAssembly();
			m_Name = asm.FullName; 
			m_Name = clsStringUtil.NextString(ref m_Name, ",", ref dummyStr, true);

            m_DebugClass = new clsDebug();
            m_Initialized = true;

            // The tracer object is created only on Windows NT when a window with this title
            // exists; if creation fails, it stays null.
            if (Environment.OSVersion.Platform == PlatformID.Win32NT && FindWindow(0, "SELBERO Debug Tracer")!=IntPtr.Zero)
            {
                //tracer found
                try
                {
                    m_TracObj = Activator.CreateInstance(Type.GetTypeFromProgID("FSDebugTrace.clsDebugTrace"));
                }
                catch (Exception ex)
                {
                }
            }
		}

		static public void ShowData(PROT typ, string datastr)
		{
			// The depth is padded to two digits, so depth 3 puts " [03] " before the text.
			object[] args ={m_Name, (int)typ, " ["+m_StackDepth.ToString().PadLeft(2, '0')+"] "+datastr};
			try
			{
                if (m_TracObj != null)
				    m_TracObj.GetType().InvokeMember("ShowData",
					    BindingFlags.DeclaredOnly | BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.InvokeMethod,
					    null,
                        m_TracObj, args);
			}
			catch (Exception Exp)
			{
			    // After one failed call the tracer is dropped for good, and later lines go only to
			    // the kernel log.
			    m_TracObj=null;
			}

            if (m_PWBOLog != null)
            {
                PWID.PACTwareEnumLogTyp logType;
                // ERROR and TRACE map to their own log types, and any other PROT value is logged
                // as debug.
                switch (typ)
                {
                    case PROT.ERROR:
                        logType = PWID.PACTwareEnumLogTyp.ID_LOG_ERROR;
                        break;
                    case PROT.TRACE:
                        logType = PWID.PACTwareEnumLogTyp.ID_LOG_TRACE;
                        break;
                    default:
                        logType = PWID.PACTwareEnumLogTyp.ID_LOG_DEBUG;
                        break;
                }

                m_PWBOLog.Add(m_DebugClass, logType, datastr);
            }
		}

        /// <summary>
        /// Reports an exception to the error handler or, if that fails, in a message box
        /// </summary>
        /// <param name="exp"></param>
		static public void ShowExeption(Exception exp)
		{
			try
			{
                // Frame 1 is the method that called ShowExeption, and the report names it.
                StackFrame frame = new StackFrame(1);

				MethodBase meth = frame.GetMethod();
                bool pwbobackreportworked = true;
                string indent = "";

                // One space per nesting level, so depth 2 gives two leading spaces.
                for (int i = 0; i < m_StackDepth; i++)
                {
                    indent += " ";
                }

                ShowData(PROT.ERROR, indent + "ERROR: " + exp.Message);

                if (m_PWBOError != null)
                {
                    try
                    {
                        m_PWBOError.Add(m_DebugClass, "!!!!! Unhandled PACTware Exception !!!!\r\n\r\n" +
                                            "METHOD: " + meth.ReflectedType.Name + "->" + meth.Name + "\r\n" +
                                            "ERROR : " + exp.ToString());
                    }
                    catch
                    {
                        pwbobackreportworked = false;
                    }
                }
                else
                {
                    pwbobackreportworked = false;
                }

                // Reached when no error handler was captured or its Add threw.
                if (pwbobackreportworked == false)
                {
                    MessageBox.Show("!!!!! Unhandled PACTware Exception !!!!\r\n\r\n" +
                                            "METHOD: " + meth.ReflectedType.Name + "->" + meth.Name + "\r\n" +
                                            "ERROR : " + exp.ToString(),
                                                m_Name,
                                                MessageBoxButtons.OK,
                                                MessageBoxIcon.Exclamation);
                }
			}
			catch
			{
			}
		}

		static public void TraceIn()
		{
			try
			{
                StackFrame frame = new StackFrame(1);

				MethodBase meth = frame.GetMethod();

				ShowData(PROT.TRACE, "+"+meth.ReflectedType.Name+"->"+meth.Name+"("+Thread.CurrentThread.ManagedThreadId+")");
				// Raised after writing, so the entry line shows the caller's outer depth.
				m_StackDepth++;
			}
			catch
			{
			}
		} 
		
		static public void TraceOut()
		{
			try
			{
                StackFrame frame = new StackFrame(1);

				// Lowered before writing, so the exit line shows the same depth as its matching
				// TraceIn line; an unmatched TraceOut stops at zero.
				m_StackDepth--;
                if (m_StackDepth < 0) m_StackDepth = 0;

				MethodBase meth = frame.GetMethod();
				String str="";

				str=meth.ReflectedType.Name+"->"+meth.Name+"("+Thread.CurrentThread.ManagedThreadId+")";

				ShowData(PROT.TRACE, "-"+str);
			}
			catch
			{
			}
		} 
	}
}
