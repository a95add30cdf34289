' Describes one device type in the catalogue: its name, vendor, group, supported and required
' protocols, icon and the IPACTwareDevice object behind it. System.Drawing supplies the Icon type.
' Listeners attach through paired AddEventSink and RemoveEventSink calls taking
' IPACTwareCatalogueNodeEvents. Persistent string data is set and read per IPACTwareDescriptor
' passed in.
Imports System.Drawing

Public Interface IPACTwareCatalogueNode
    Function AddEventSink(sink As IPACTwareCatalogueNodeEvents) As Boolean
    Function RemoveEventSink(sink As IPACTwareCatalogueNodeEvents) As Boolean
    ReadOnly Property Name As String
    ReadOnly Property Description As String
    ReadOnly Property Vendor As String
    ReadOnly Property DeviceTypeid As String
    ReadOnly Property Group As String
    ReadOnly Property SupportedProtocols As IPACTwareProtocolCollection
    ReadOnly Property RequiredProtocols As IPACTwareProtocolCollection
    ReadOnly Property Icon As Icon
    Property Language As Integer
    ''' <summary>
    ''' Links the node to its device object, whose CreateNode and ExchangeProjectNode calls take
    ''' catalogue nodes as arguments.
    ''' </summary>
    ReadOnly Property DeviceObject As IPACTwareDevice
    Property Visible As Boolean
    ReadOnly Property PrivateNode As Boolean
    Function SetPersistentData(Descriptor As IPACTwareDescriptor, data As String) As Boolean
    Function GetPersistentData(Descriptor As IPACTwareDescriptor) As String
    Function UseCaseSupported(usecase As PACTwareEnumDeviceUseCase) As Boolean
End Interface
