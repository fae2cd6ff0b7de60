''' <summary>
''' Describes one selectable output item: its name and group, Short-valued Selected and Enabled
''' codes, a first and last layer number, and the per-layer choices held in a collOutputLayers
''' collection. Every member is a plain stored value with no checks, so nothing here keeps
''' FirstLayer and LastLayer consistent with the layers in OutputLayers.
''' </summary>
<Serializable()>
Public Class COutput
    Private mvarOutputName As String
    Public Property OutputName() As String
        Get
            OutputName = mvarOutputName
        End Get
        Set(ByVal Value As String)
            mvarOutputName = Value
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
    Private mvarGroup As String
    Public Property Group() As String
        Get
            Group = mvarGroup
        End Get
        Set(ByVal Value As String)
            mvarGroup = Value
        End Set
    End Property
    Private mvarEnabled As Short
    Public Property Enabled() As Short
        Get
            Enabled = mvarEnabled
        End Get
        Set(ByVal Value As Short)
            mvarEnabled = Value
        End Set
    End Property
    Private mvarFirstLayer As Short
    Public Property FirstLayer() As Short
        Get
            FirstLayer = mvarFirstLayer
        End Get
        Set(ByVal Value As Short)
            mvarFirstLayer = Value
        End Set
    End Property
    Private mvarLastLayer As Short
    Public Property LastLayer() As Short
        Get
            LastLayer = mvarLastLayer
        End Get
        Set(ByVal Value As Short)
            mvarLastLayer = Value
        End Set
    End Property
    ''' <summary>
    ''' Stays Nothing until assigned; the setter stores the reference it is given, so callers share
    ''' the same collection object.
    ''' </summary>
    Private mvarOutputLayers As collOutputLayers
    Public Property OutputLayers() As collOutputLayers
        Get
            OutputLayers = mvarOutputLayers
        End Get
        Set(ByVal Value As collOutputLayers)
            mvarOutputLayers = Value
        End Set
    End Property
End Class
