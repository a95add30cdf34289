' Extra catalogue node details: classifications, dataset formats, documents, device variants, a
' device bitmap and ProgId and SpecVersion strings. Every collection here has the same shape, a
' Count and an Item taking an Object index, and System.Drawing supplies the Bitmap type.
Imports System.Drawing

Public Interface IPACTwareCatalogueNodeInfo
    ReadOnly Property ClassificationDomain As String
    ReadOnly Property Classifications As IPACTwareClassificationCollection
    ReadOnly Property CurrentDatasetFormat As IPACTwareDatasetFormat
    ReadOnly Property DataSetFormats As IPACTwareDatasetFormatCollection
    ReadOnly Property DeviceBitmap As Bitmap
    ReadOnly Property Documents As IPACTwareDocumentCollection
    ReadOnly Property ProgId As String
    ReadOnly Property SpecVersion As String
    ReadOnly Property DeviceVariants As IPACTwareDeviceVariantCollection
End Interface
