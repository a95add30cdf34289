// Stand-in for the FDT 1.2 interop assembly (outside code that can't be had here): declarations only, as the callers use them.
// Callers: 004 ScanManager, 012 scan components (C#), 014 device object (VB: clsFDTContainer, ctrlScanList implement, modFDTCall calls).
// Strings are XML documents, ids or tags as in FDT 1.2; channel collections count from 1.
using System.Collections;

namespace Jigfdt.Fdt100
{
    // DTM side: called by the frame.
    public interface IDtm
    {
        bool Config(string userInfo);
        bool Environment(string systemTag, IFdtContainer container);
        string GetFunctions(string operationState);
        bool InitNew(string deviceType);
        bool InvokeFunctionRequest(string invokeId, string functionCall);
        bool PrepareToDelete();
        bool PrepareToRelease();
        bool PrepareToReleaseCommunication();
        bool PrivateDialogEnabled(bool enabled);
        bool ReleaseCommunication();
        bool SetCommunication(IFdtCommunication communication);
        bool SetLanguage(int languageId);
    }
    /// <summary>
    /// Like every interface in this stub, IDtm2 lacks the ComImport and Guid attributes that an
    /// interface imported from the FDT type library carries, so it is a plain .NET interface
    /// without the FDT IID.
    /// </summary>
    public interface IDtm2
    {
        bool Environment2(string systemTag, IFdtContainer container, string frameInfo);
        bool SetSystemGuiLabel(string systemGuiLabel);
    }
    public interface IDtmInformation { string GetInformation(); }
    public interface IDtmInformation2 { string GetDeviceIdentificationInformation(string request, string protocolId); }
    public interface IDtmParameter
    {
        string GetParameters(string parameterPath);
        bool SetParameters(string parameterPath, string xmlDocument);
    }
    public interface IDtmOnlineParameter
    {
        bool UploadRequest(string invokeId, string parameterPath);
        bool DownloadRequest(string invokeId, string parameterPath);
        bool CancelAction(string invokeId);
    }
    public interface IDtmDocumentation { string GetDocumentation(string functionCall); }
    public interface IDtmSingleDeviceDataAccess
    {
        bool ItemListRequest(string invokeId);
        bool ReadRequest(string invokeId, string itemSelectionList);
        bool CancelRequest(string invokeId);
    }
    public interface IDtmActiveXInformation { string GetActiveXProgId(string functionCall); }
    public interface IDtmActiveXControl
    {
        bool Init(string invokeId, string functionCall, IDtm dtm);
        bool PrepareToRelease();
    }
    public interface IDtmApplication
    {
        bool StartApplication(string invokeId, string functionCall, string windowTitle);
        bool ExitApplication(string invokeId);
    }
    public interface IDtmChannel { IFdtChannelCollection GetChannels(); }
    public interface IFdtEvents { void OnChildParameterChanged(string childSystemTag); }

    // BTM side.
    public interface IBtm { bool Environment(string systemTag, IFdtContainer container); }
    public interface IBtmInformation { string GetInformation(); }
    public interface IBtmActiveXControl
    {
        bool Init(string invokeId, string functionCall, IDtm dtm);
        bool PrepareToRelease();
    }

    // Channels and communication.
    public interface IFdtChannelCollection : IEnumerable
    {
        int Count { get; }
        IFdtChannel Item(object index);
    }
    public interface IFdtChannel { string GetChannelPath(); }
    public interface IFdtChannelActiveXInformation
    {
        string GetChannelActiveXProgId(string functionCall);
        string GetChannelFunctions(string operationState);
    }
    public interface IFdtChannelActiveXControl
    {
        bool Init(string invokeId, IFdtChannel channel);
        bool PrepareToRelease();
    }
    public interface IFdtChannelActiveXControl2 { bool Init2(string invokeId, string functionCall, IFdtChannel channel); }
    public interface IFdtChannelSubTopology
    {
        bool ValidateAddChild(string childSystemTag);
        bool ValidateRemoveChild(string childSystemTag);
        void OnAddChild(string childSystemTag);
        void OnRemoveChild(string childSystemTag);
        bool ScanRequest(string invokeId);
    }
    public interface IFdtChannelSubTopology2 { string SetChildrenAdresses(string deviceList); }
    public interface IFdtCommunication
    {
        string GetSupportedProtocols();
        bool ConnectRequest(IFdtCommunicationEvents callback, string invokeId, string protocolId, string request);
        bool TransactionRequest(string invokeId, string request);
        bool DisconnectRequest(string invokeId, string request);
        void Abort(string communicationReference);
    }
    public interface IFdtCommunicationEvents
    {
        void OnAbort(string communicationReference);
        void OnConnectResponse(string invokeId, string response);
        void OnDisconnectResponse(string invokeId, string response);
        void OnTransactionResponse(string invokeId, string response);
    }

    // Frame side: implemented by the container (014 clsFDTContainer), called by the DTM.
    public interface IFdtContainer
    {
        string GetXmlSchemaPath();
        bool LockDataSet(string systemTag);
        bool UnlockDataSet(string systemTag);
        bool SaveRequest(string systemTag);
    }
    public interface IFdtDialog { string UserDialog(string systemTag, string userMessage); }
    public interface IFdtTopology
    {
        string CreateChild(string deviceType, string channelPath);
        bool DeleteChild(string systemTag, string channelPath);
        string GetChildNodes(string systemTag, string channelPath);
        string GetParentNodes(string systemTag);
        string GetDtmInfoList();
        IDtm GetDtmForSystemTag(string systemTag);
        bool ReleaseDtmForSystemTag(string systemTag);
        bool MoveChild(string systemTag, string destinationChannelPath);
    }
    public interface IFdtActiveX
    {
        bool OpenActiveXControlRequest(string systemTag, string functionCall);
        bool CloseActiveXControlRequest(string invokeId);
    }
    public interface IFdtActiveX2
    {
        bool OpenChannelActiveXControlRequest(string channelPath, string functionCall);
        bool CloseChannelActiveXControlRequest(string invokeId);
        bool OpenDialogActiveXControlRequest(string systemTag, string functionCall);
        bool OpenDialogChannelActiveXControlRequest(string channelPath, string functionCall);
    }
    public interface IDtmEvents
    {
        void OnApplicationClosed(string invokeId);
        void OnChannelFunctionChanged(string systemTag, string channelPath);
        void OnDownloadFinished(string invokeId, bool success);
        void OnErrorMessage(string systemTag, string errorMessage);
        void OnFunctionChanged(string systemTag);
        void OnInvokedFunctionFinished(string invokeId, bool success);
        void OnNavigation(string systemTag);
        void OnOnlineStateChanged(string systemTag, bool onlineState);
        void OnParameterChanged(string systemTag, string parameter);
        void OnPreparedToRelease(string systemTag);
        void OnPreparedToReleaseCommunication(string systemTag);
        void OnPrint(string systemTag, string functionCall);
        void OnProgress(string systemTag, string title, short percent, bool show);
        void OnScanResponse(string invokeId, string response);
        void OnUploadFinished(string invokeId, bool success);
    }
    public interface IDtmEvents2 { void OnStateChanged(string systemTag, string xmlDocument); }
    public interface IDtmScanEvents
    {
        void OnScanHardwareResponse(string invokeId, string response);
        void OnScanResponse(string invokeId, string response);
    }
    public interface IDtmSingleDeviceDataAccessEvents
    {
        void OnDeviceItemListChanged(string systemTag);
        void OnItemListResponse(string invokeId, string response);
        void OnReadResponse(string invokeId, string response);
        void OnWriteResponse(string invokeId, string response);
    }
    public interface IDtmSingleInstanceDataAccessEvents { void OnInstanceItemListChanged(string systemTag); }
    public interface IDtmAuditTrailEvents
    {
        void OnAuditTrailEvent(string systemTag, string logEntry);
        bool OnStartTransaction(string systemTag);
        bool OnEndTransaction(string systemTag);
    }
    public interface IDtmRedundancyEvents
    {
        bool OnAddedRedundantChild(string systemTag, string channelPath);
        bool OnRemovedRedundantChild(string systemTag, string channelPath);
    }

    // Operation phase of the frame, written into the GetFunctions request (014 clsFdtDtm.GetOperationPhaseXml).
    public enum FDTEnumOperationPhaseType { notSupported, engineering, commissioning, runtime }
}
