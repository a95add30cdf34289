Option Strict Off
Option Explicit On

Imports PWID
Imports System.Resources

' The other half of clsLoadProjectPW2: the channels of a device converted from an old project.
Partial Friend Class clsLoadProjectPW2

    ''' <summary>
    ''' Gives the device node with this id one CHANNEL child per protocol its catalogue entry
    ''' supports (the blob layout the device object reads for channels), unless the device already
    ''' made its channels itself.
    ''' </summary>
    Private Sub CreateChannelNodes(ByVal id As String)
        Dim node As IPACTwareProjectNode = PWBO.Project.GetProjectNode(id)
        If node Is Nothing OrElse node.Childs.Count > 0 Then Exit Sub
        Dim prots As IPACTwareProtocolCollection = node.CatalogueObject.SupportedProtocols
        For i As Integer = 1 To prots.Count
            Using ms As New IO.MemoryStream
                Using xmlw As New ResXResourceWriter(ms)
                    xmlw.AddResource(CNODE_VERSION, "1")
                    xmlw.AddResource(CNODE_TYPE, CNODETYPE_CHANNEL)
                    xmlw.AddResource(CNODE_ID, PWUtil4.clsGuid.GetGuid)
                    xmlw.AddResource(CNODE_NAME, prots.Item(i).Name)
                    xmlw.AddResource(CNODE_SINGLECHANNEL, prots.Count = 1)
                    xmlw.AddResource(CNODE_PROTOCOLL & "1", prots.Item(i).Name)
                    xmlw.AddResource(CNODE_PROTOCOLLID & "1", prots.Item(i).Id)
                    xmlw.Generate()
                End Using
                CType(node.CatalogueObject.DeviceObject, IPACTwareDeviceInt).CreateNodeFromBlob(node, System.Text.Encoding.UTF8.GetString(ms.ToArray))
            End Using
        Next
    End Sub

End Class
