''' <summary>
''' Named integer bounds in one enum, such as 10 tillage events and 60 to 200 numerical layers.
''' </summary>
Module ConstantsAndEnums
    Public Enum MaxMin
        TillageEvents = 10
        MaxNumericalLayers = 200
        MinNumericalLayers = 60
        OutputLayers = 200
        IrrigationEvents = 100
        Horizons = 10
        Strata = 100
        SUFIInterval = 5
    End Enum

End Module
