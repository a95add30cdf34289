''' <summary>
''' Reports a selected plant node, pairing with IPACTwareKernel3.SelectedPlantNode.
''' </summary>
Public Interface IPACTwareKernelEvents3
    Sub OnSelectPlantNode(node As IPACTwarePlantNode3)
End Interface
