// Stand-in for vendor DTMs (FDT 1.2 device drivers from device makers, which can't be had here).
// What a DTM's installer does: register each class of this assembly that has a ProgId the way COM registration
// looks on Windows (regasm), in HKCR and in HKLM\Software\Classes (separate stores in Mono's file registry;
// MONO_REGISTRY_PATH moves it): CLSID\{guid} (ProgID, InprocServer32 with CodeBase = this file and Class,
// Implemented Categories\{CATID} for the DTMs) and <ProgId>\CLSID.
using System;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using Microsoft.Win32;

namespace StandInDtms
{
    public static class Installer
    {
        public const string CatIdDtm = "{036D1490-387B-11D4-86E1-00E0987270B9}";
        public const string CatIdCommunication = "{036D1494-387B-11D4-86E1-00E0987270B9}";

        /// <summary>Writes the registration of all classes of this assembly; returns their ProgIds.</summary>
        public static string[] Register()
        {
            var asm = typeof(Installer).Assembly;
            var types = asm.GetTypes().Where(t => t.GetCustomAttribute<ProgIdAttribute>() != null).ToArray();
            using (var lmClasses = Registry.LocalMachine.CreateSubKey(@"Software\Classes"))
                foreach (var root in new[] { Registry.ClassesRoot, lmClasses })
                    foreach (var t in types)
                    {
                        string progId = t.GetCustomAttribute<ProgIdAttribute>().Value, clsid = t.GUID.ToString("B").ToUpper();
                        using (var k = root.CreateSubKey(@"CLSID\" + clsid))
                        {
                            k.SetValue("", t.FullName);
                            using (var s = k.CreateSubKey("ProgID")) s.SetValue("", progId);
                            using (var s = k.CreateSubKey("InprocServer32"))
                            {
                                s.SetValue("", "mscoree.dll"); s.SetValue("ThreadingModel", "Both"); s.SetValue("Class", t.FullName);
                                s.SetValue("Assembly", asm.FullName); s.SetValue("RuntimeVersion", asm.ImageRuntimeVersion); s.SetValue("CodeBase", asm.Location);
                            }
                            if (typeof(DtmBase).IsAssignableFrom(t)) k.CreateSubKey(@"Implemented Categories\" + CatIdDtm).Close();
                            if (t == typeof(HartModemDtm)) k.CreateSubKey(@"Implemented Categories\" + CatIdCommunication).Close();
                        }
                        using (var k = root.CreateSubKey(progId))
                        {
                            k.SetValue("", t.FullName);
                            using (var s = k.CreateSubKey("CLSID")) s.SetValue("", clsid);
                        }
                    }
            return types.Select(t => t.GetCustomAttribute<ProgIdAttribute>().Value).ToArray();
        }

        public static int Main()
        {
            foreach (var p in Register()) Console.WriteLine("registered " + p);
            return 0;
        }
    }
}
