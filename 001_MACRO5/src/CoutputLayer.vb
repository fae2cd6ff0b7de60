''' <summary>
''' Records one layer's choice for an output: the output it belongs to by OutputID, the layer number
''' and a Short selection code, all stored without validation.
''' </summary>
<Serializable()>
Public Class COutputLayer
    Private mvarOutputID As Short
    Public Property OutputID() As Short
        Get
            OutputID = mvarOutputID
        End Get
        Set(ByVal Value As Short)
            mvarOutputID = Value
        End Set
    End Property
    Private mvarLayerNo As Short
    Public Property LayerNo() As Short
        Get
            LayerNo = mvarLayerNo
        End Get
        Set(ByVal Value As Short)
            mvarLayerNo = Value
        End Set
    End Property
    Private mvarSelected As Short
    Public Property Selected() As Short
        Get
            Selected = mvarSelected
        End Get
        Set(ByVal Value As Short)
            mvarSelected = Value
        End Set
    End Property
End Class
