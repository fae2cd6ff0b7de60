Option Strict Off
Option Explicit On
''' <summary>
''' Ordered list of items in a 1-based Collection. The subclasses' Add methods take an item's
''' fields in the order their callers pass them, then a key that is accepted for the callers' form:
''' items are found by position only, so keys that repeat (such as LoadProperties' macro1 values)
''' do no harm.
''' </summary>
<Serializable()> Public MustInherit Class CItemCollection(Of T)
    Implements IEnumerable
    ''' <summary>
    ''' Holds the items in the order they were added, at positions 1 to Count, as a Visual Basic
    ''' Collection does.
    ''' </summary>
    Private m_items As New Collection
    ''' <summary>
    ''' Returns the object it stored, so callers can keep filling it after adding it, as LoadOutputs
    ''' does with a layered output's layer list.
    ''' </summary>
    Protected Function AddItem(ByVal obj As T) As T
        m_items.Add(obj)
        AddItem = obj
    End Function
    ''' <summary>
    ''' Position i counts from 1. An index below 1 or above Count raises an error, so ParameterValue
    ''' checks Count before it reads event k.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal i As Integer) As T
        Get
            Item = m_items.Item(i)
        End Get
    End Property
    ''' <summary>
    ''' ParameterValue reads this to tell real tillage or irrigation events from zero padding, and
    ''' to give NIRR for the first irrigation year.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Count = m_items.Count
        End Get
    End Property
    ''' <summary>
    ''' Every item after position i moves down one place, so the event WriteParameterValues writes
    ''' into each later slot shifts as well.
    ''' </summary>
    Public Sub Remove(ByVal i As Integer)
        m_items.Remove(i)
    End Sub
    ''' <summary>
    ''' Enumerates in insertion order through the non-generic interface, so For Each gives each item
    ''' typed as Object.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        GetEnumerator = m_items.GetEnumerator()
    End Function
End Class

<Serializable()> Public Class collCrops
    Inherits CItemCollection(Of CCrop)
    ''' <summary>
    ''' Each argument goes to the field of the same name, with Year going to year_Renamed.
    ''' StartIndex keeps its default until WriteParameterValues sets it on the first crop.
    ''' </summary>
    Public Function Add(Optional ByVal Year As Short = 0, Optional ByVal Ncrop As Short = 0, Optional ByVal CropName As String = "", Optional ByVal Rootinit As Single = 0, Optional ByVal Rootmax As Single = 0, Optional ByVal Rootdep As Single = 0, Optional ByVal Cform As Single = 0, Optional ByVal Rpin As Single = 0, Optional ByVal Fawc As Single = 0, Optional ByVal Critair As Single = 0, Optional ByVal Beta As Single = 0, Optional ByVal Cancap As Single = 0, Optional ByVal Zalp As Single = 0, Optional ByVal Idstart As Short = 0, Optional ByVal Idmax As Short = 0, Optional ByVal Iharv As Short = 0, Optional ByVal Zhmin As Single = 0, Optional ByVal Laic As Single = 0, Optional ByVal Laimin As Single = 0, Optional ByVal Laimax As Single = 0, Optional ByVal Zdatemin As Single = 0, Optional ByVal Dform As Single = 0, Optional ByVal Laihar As Single = 0, Optional ByVal Hmax As Single = 0, Optional ByVal Rsmin As Single = 0, Optional ByVal Atten As Single = 0, Optional ByVal Hcrop As Single = 0, Optional ByVal Rsurf As Single = 0, Optional ByVal Waten As Single = 0, Optional ByVal Ri50 As Single = 0, Optional ByVal Vpd50 As Single = 0, Optional ByVal sKey As String = "") As CCrop
        Dim obj As New CCrop
        With obj
            .year_Renamed = Year : .Ncrop = Ncrop : .CropName = CropName : .Rootinit = Rootinit
            .Rootmax = Rootmax : .Rootdep = Rootdep : .Cform = Cform : .Rpin = Rpin : .Fawc = Fawc
            .Critair = Critair : .Beta = Beta : .Cancap = Cancap : .Zalp = Zalp : .Idstart = Idstart
            .Idmax = Idmax : .Iharv = Iharv : .Zhmin = Zhmin : .Laic = Laic : .Laimin = Laimin
            .Laimax = Laimax : .Zdatemin = Zdatemin : .Dform = Dform : .Laihar = Laihar : .Hmax = Hmax
            .Rsmin = Rsmin : .Atten = Atten : .Hcrop = Hcrop : .Rsurf = Rsurf : .Waten = Waten
            .Ri50 = Ri50 : .Vpd50 = Vpd50
        End With
        Add = AddItem(obj)
    End Function
End Class

<Serializable()> Public Class collHorizons
    Inherits CItemCollection(Of CHorizon)
    ''' <summary>
    ''' The order of adding numbers the horizons. HorizonOfLayer sums NLayer in this order: with
    ''' NLayer 3 and then 2, layers 1-3 belong to horizon 1 and layers 4-5 to horizon 2.
    ''' </summary>
    Public Function Add(Optional ByVal clay As Single = 0, Optional ByVal silt As Single = 0, Optional ByVal sand As Single = 0, Optional ByVal Designat As String = "", Optional ByVal NLayer As Short = 0, Optional ByVal Thickness As Single = 0, Optional ByVal HThick As Single = 0, Optional ByVal Structure_Renamed As String = "", Optional ByVal bulk As Single = 0, Optional ByVal orgc As Single = 0, Optional ByVal Texture As String = "", Optional ByVal pH As Single = 0, Optional ByVal sKey As String = "") As CHorizon
        Dim obj As New CHorizon
        With obj
            .clay = clay : .silt = silt : .sand = sand : .Designat = Designat : .NLayer = NLayer
            .Thickness = Thickness : .HThick = HThick : .Structure_Renamed = Structure_Renamed
            .bulk = bulk : .orgc = orgc : .Texture = Texture : .pH = pH
        End With
        Add = AddItem(obj)
    End Function
End Class

<Serializable()> Public Class collSoluteHorizons
    Inherits CItemCollection(Of CSoluteHorizon)
    ''' <summary>
    ''' For each layer, ParameterValue reads the solute horizon at the position HorizonOfLayer gives
    ''' for the soil horizons. This list therefore has to be added in the same order as the soil
    ''' horizons.
    ''' </summary>
    Public Function Add(Optional ByVal Fmobile As Single = 0, Optional ByVal Aexc As Single = 0, Optional ByVal Psexc As Single = 0, Optional ByVal alpha As Single = 0, Optional ByVal Freund As Single = 0, Optional ByVal Zkd As Single = 0, Optional ByVal Degmil As Single = 0, Optional ByVal Degmal As Single = 0, Optional ByVal Degmis As Single = 0, Optional ByVal Degmas As Single = 0, Optional ByVal sKey As String = "") As CSoluteHorizon
        Dim obj As New CSoluteHorizon
        With obj
            .Fmobile = Fmobile : .Aexc = Aexc : .Psexc = Psexc : .alpha = alpha : .Freund = Freund
            .Zkd = Zkd : .Degmil = Degmil : .Degmal = Degmal : .Degmis = Degmis : .Degmas = Degmas
        End With
        Add = AddItem(obj)
    End Function
End Class

<Serializable()> Public Class collTillage
    Inherits CItemCollection(Of CTillage)
    ''' <summary>
    ''' Event k fills slot k of the multi-slot tillage rows, in the order of adding. Slots past
    ''' Count are written as 0.
    ''' </summary>
    Public Function Add(Optional ByVal TillDay As Short = 0, Optional ByVal TillInt As Single = 0, Optional ByVal TillLay As Short = 0, Optional ByVal TAscale As Single = 0, Optional ByVal TillCons As Single = 0, Optional ByVal sKey As String = "") As CTillage
        Dim obj As New CTillage
        With obj
            .TillDay = TillDay : .TillInt = TillInt : .TillLay = TillLay : .TAscale = TAscale : .TillCons = TillCons
        End With
        Add = AddItem(obj)
    End Function
End Class

<Serializable()> Public Class collIrrigationYears
    Inherits CItemCollection(Of CIrrigationYear)
    ''' <summary>
    ''' Creates an empty year, and its irrigations are added afterwards through the returned object.
    ''' Only the first year's irrigations reach the parameter values.
    ''' </summary>
    Public Function Add(Optional ByVal sKey As String = "") As CIrrigationYear
        Add = AddItem(New CIrrigationYear)
    End Function
End Class

<Serializable()> Public Class collIrrigations
    Inherits CItemCollection(Of CIrrigation)
    ''' <summary>
    ''' IrrYear is stored on each event. The first year's Count is written as NIRR, and slots past
    ''' it are padded with 0.
    ''' </summary>
    Public Function Add(Optional ByVal Irrigno As Short = 0, Optional ByVal Irrday As Short = 0, Optional ByVal Amir As Single = 0, Optional ByVal Irrstart As Single = 0, Optional ByVal Irrend As Single = 0, Optional ByVal Zfint As Single = 0, Optional ByVal Conci As Single = 0, Optional ByVal IrrYear As Short = 0, Optional ByVal sKey As String = "") As CIrrigation
        Dim obj As New CIrrigation
        With obj
            .Irrigno = Irrigno : .Irrday = Irrday : .Amir = Amir : .Irrstart = Irrstart
            .Irrend = Irrend : .Zfint = Zfint : .Conci = Conci : .IrrYear = IrrYear
        End With
        Add = AddItem(obj)
    End Function
End Class

<Serializable()> Public Class collOutputs
    Inherits CItemCollection(Of COutput)
    ''' <summary>
    ''' The arguments come in a different order from the file's columns: LoadOutputs passes column 0
    ''' as the name, 2 as Selected, 3 as Group and 1 as Enabled. Single outputs leave OutputLayers
    ''' as Nothing, while each layered output gets its own list, filled after adding.
    ''' </summary>
    Public Function Add(Optional ByVal OutputName As String = "", Optional ByVal Selected As Short = 0, Optional ByVal Group As String = "", Optional ByVal Enabled As Short = 0, Optional ByVal FirstLayer As Short = 0, Optional ByVal LastLayer As Short = 0, Optional ByVal OutputLayers As collOutputLayers = Nothing, Optional ByVal sKey As String = "") As COutput
        Dim obj As New COutput
        With obj
            .OutputName = OutputName : .Selected = Selected : .Group = Group : .Enabled = Enabled
            .FirstLayer = FirstLayer : .LastLayer = LastLayer : .OutputLayers = OutputLayers
        End With
        Add = AddItem(obj)
    End Function
End Class

<Serializable()> Public Class collOutputLayers
    Inherits CItemCollection(Of COutputLayer)
    ''' <summary>
    ''' LoadOutputs passes column 2 of a layer row as OutputID, column 0 as LayerNo and column 1 as
    ''' Selected.
    ''' </summary>
    Public Function Add(Optional ByVal OutputID As Short = 0, Optional ByVal LayerNo As Short = 0, Optional ByVal Selected As Short = 0, Optional ByVal sKey As String = "") As COutputLayer
        Dim obj As New COutputLayer
        With obj
            .OutputID = OutputID : .LayerNo = LayerNo : .Selected = Selected
        End With
        Add = AddItem(obj)
    End Function
End Class
