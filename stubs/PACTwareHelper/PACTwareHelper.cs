// Stand-in for the VB6 ActiveX helper library (outside code that can't be had here), as its callers use it:
// the DTM factory the device object creates and releases (014 clsPWDO, clsFdtDtm; no member called), and the
// control container interfaces that 001 AxctrlControlContainer wraps. ActiveX hosting can't run under Mono:
// only the .NET UI path (DotNetUi) runs there.
using System.Runtime.InteropServices;

namespace PACTwareHelper
{
    [ComImport, Guid("5B0D2E3A-6C1F-4C7B-9E55-3A1A8F0C2D11"), CoClass(typeof(clsDtmFactoryClass))]
    public interface clsDtmFactory { }
    public class clsDtmFactoryClass : clsDtmFactory { }

    public interface _ctrlControlContainer
    {
        object DynControl { get; }
        int FixedWidth { set; }
        int FixedHeight { set; }
        string LastError { get; }
        void UpdateSizeableState();
        void SetSizeableState(bool flag);
        object SetControl(string clsname);
        void RemoveControl();
    }
    public interface __ctrlControlContainer { }
}
