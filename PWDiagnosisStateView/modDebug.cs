using System;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using PWID;

namespace PWDiagnosisStateView
{
    /// <summary>Trace of method entry/exit to the program's log and, when its window is open, to the external debug tracer.</summary>
    public static class modDebug
    {
        static object m_TracObj = null;
        static bool m_Initialized = false;
        static int m_StackDepth = 0;
        static string m_Name = "";
        static PWUtil4.clsDebug m_DebugClass = null;
        static IPACTwareLog m_PWBOLog = null;

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        internal static extern IntPtr FindWindow(int lpClassName, string lpWindowName);

        public static void Initialize(IPACTwareKernel pwbo)
        {
            if (m_Initialized) return;
            m_PWBOLog = pwbo as IPACTwareLog;
            m_Name = Assembly.GetCallingAssembly().GetName().Name;
            m_DebugClass = new PWUtil4.clsDebug();
            m_Initialized = true;
            // user32 exists on Windows only
            if (Environment.OSVersion.Platform == PlatformID.Win32NT && FindWindow(0, "SELBERO Debug Tracer") != IntPtr.Zero)
            {
                try { m_TracObj = Activator.CreateInstance(Type.GetTypeFromProgID("FSDebugTrace.clsDebugTrace")); } catch (Exception) { }
            }
        }

        /// <summary>Drops the kernel and tracer; Initialize may run again.</summary>
        public static void Dispose() { m_TracObj = null; m_PWBOLog = null; m_DebugClass = null; m_Initialized = false; }

        static void ShowData(string datastr)
        {
            try
            {
                if (m_TracObj != null)
                    m_TracObj.GetType().InvokeMember("ShowData", BindingFlags.Instance | BindingFlags.Public | BindingFlags.InvokeMethod, null, m_TracObj,
                                                     new object[] { m_Name, 2, " [" + m_StackDepth.ToString().PadLeft(2, '0') + "] " + datastr });
            }
            catch (Exception) { m_TracObj = null; }
            if (m_PWBOLog != null) m_PWBOLog.Add(m_DebugClass, PACTwareEnumLogTyp.ID_LOG_TRACE, datastr);
        }

        static string Caller() { MethodBase m = new StackFrame(2).GetMethod(); return m.ReflectedType.Name + "->" + m.Name + "(" + Thread.CurrentThread.ManagedThreadId + ")"; }

        public static void TraceIn()
        {
            try { ShowData("+" + Caller()); m_StackDepth++; } catch (Exception) { }
        }

        public static void TraceOut()
        {
            try { if (--m_StackDepth < 0) m_StackDepth = 0; ShowData("-" + Caller()); } catch (Exception) { }
        }
    }
}
