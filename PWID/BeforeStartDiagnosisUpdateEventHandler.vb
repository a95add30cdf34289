''' <summary>
''' Handler shape that receives the sender and the single IPACTwareProjectNode concerned, with no
''' separate args object.
''' </summary>
Public Delegate Sub BeforeStartDiagnosisUpdateEventHandler(sender As Object, projectNode As IPACTwareProjectNode)
