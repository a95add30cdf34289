// Stand-in for the FDT 1.2 interop assembly (outside code that can't be had here): declarations only, as the callers use them.
// Persistence interfaces of a DTM (014 modAssemby.LoadDtm, modFDTCall.SaveRequest) and the property bag the frame hands it
// (014 clsComStream). The stream is the .NET System.Runtime.InteropServices.UCOMIStream, the error record the .NET EXCEPINFO.
using System.Runtime.InteropServices;

namespace Jigfdt.COMInterop
{
    public interface UCOMIPersistStreamInit
    {
        void InitNew();
        void Load(UCOMIStream stream);
        void Save(UCOMIStream stream, bool clearDirty);
    }
    public interface UCOMIPersistPropertyBag
    {
        void InitNew();
        void Load(UCOMIPropertyBag propertyBag, UCOMIErrorLog errorLog);
        void Save(UCOMIPropertyBag propertyBag, bool clearDirty, bool saveAllProperties);
    }
    public interface UCOMIPropertyBag
    {
        void Read(string propertyName, ref object value, UCOMIErrorLog errorLog);
        void Write(string propertyName, ref object value);
    }
    public interface UCOMIErrorLog { void AddError(string propertyName, EXCEPINFO excepInfo); }
}
