' Groups the irrigation events of one year. Its constructor gives each instance its own empty
' collIrrigations, so a new year can take Add calls at once.
Option Strict Off
Option Explicit On
Option Compare Binary
<Serializable()> Public Class CIrrigationYear
    Private mvarIrrigations As collIrrigations

    Public Property Irrigations() As collIrrigations
        Get

            Irrigations = mvarIrrigations

        End Get

        Set(ByVal Value As collIrrigations)

            mvarIrrigations = Value

        End Set

    End Property

    Public Sub New()
        mvarIrrigations = New collIrrigations
    End Sub
End Class
