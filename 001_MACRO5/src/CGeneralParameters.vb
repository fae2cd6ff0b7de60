' Holds a run's general profile settings, namely layer and horizon counts plus four text fields.
' It saves or loads them as a single row of the General table, chosen by the simulation's RunID.
' The CMACROSimulation passed to the constructor supplies the connection and the run ID for both
' SaveGeneral and LoadGeneral.
Option Strict Off
Option Explicit On
<Serializable()> Public Class CGeneralParameters
    Private mvarNLayer As Short
    Private mvarNHorizon As Short
    Private mvarLandusage As String
    Private mvarClassify As String
    Private mvarLocation As String
    Private mvarProfilnamn As String
    Public Property Profilnamn() As String
        Get
            Profilnamn = mvarProfilnamn
        End Get
        Set(ByVal Value As String)
            mvarProfilnamn = Value
        End Set
    End Property

    Public Property Location() As String
        Get
            Location = mvarLocation
        End Get
        Set(ByVal Value As String)
            mvarLocation = Value
        End Set
    End Property

    Public Property Classify() As String
        Get
            Classify = mvarClassify
        End Get
        Set(ByVal Value As String)
            mvarClassify = Value
        End Set
    End Property


    Public Property Landusage() As String
        Get
            Landusage = mvarLandusage
        End Get
        Set(ByVal Value As String)
            mvarLandusage = Value
        End Set
    End Property


    Public Property NHorizon() As Short
        Get
            NHorizon = mvarNHorizon
        End Get
        Set(ByVal Value As Short)
            mvarNHorizon = Value
        End Set
    End Property

    Public Property NLayer() As Short
        Get
            NLayer = mvarNLayer
        End Get

        Set(ByVal Value As Short)
            mvarNLayer = Value
        End Set
    End Property
    Private m_MySimulation As CMACROSimulation
    Public Sub New(ByVal sim As CMACROSimulation)
        m_MySimulation = sim
    End Sub
    ''' <summary>
    ''' With SaveAs a new row is appended. Otherwise the fields of the first row already stored for
    ''' this run are overwritten in place.
    ''' </summary>
    Public Sub SaveGeneral(ByRef SaveAs As Boolean)
        Dim rsrun As New ADODB.Recordset
        If SaveAs Then
            ' Opening the whole table is only needed to append.
            rsrun.Open("SELECT * FROM [General]", m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            rsrun.AddNew()
        Else
            rsrun.Open("SELECT * FROM [General] WHERE R_ID=" & m_MySimulation.RunID, m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        End If

        ' R_ID is written in both cases, so an appended row belongs to the current run ID.
        rsrun.Fields("R_ID").Value = m_MySimulation.RunID
        rsrun.Fields("Nlayer").Value = NLayer
        rsrun.Fields("NHorizon").Value = NHorizon
        rsrun.Fields("Profilnamn").Value = Profilnamn
        rsrun.Fields("Location").Value = Location
        rsrun.Fields("Landusage").Value = Landusage
        rsrun.Fields("Classify").Value = Classify
        rsrun.Update()
        rsrun.Close()
    End Sub
    ''' <summary>
    ''' Reads the first row stored for the current run ID into the properties.
    ''' </summary>
    Public Sub LoadGeneral()
        Dim rsrun As New ADODB.Recordset
        rsrun.Open("SELECT * FROM [General] WHERE R_ID=" & m_MySimulation.RunID, m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        NLayer = rsrun.Fields("Nlayer").Value
        NHorizon = rsrun.Fields("NHorizon").Value
        ' Appending an empty string turns a DBNull text field into an empty string, so the String
        ' properties are never given a null value.
        Profilnamn = rsrun.Fields("Profilnamn").Value & ""
        Location = rsrun.Fields("Location").Value & ""
        Landusage = rsrun.Fields("Landusage").Value & ""
        Classify = rsrun.Fields("Classify").Value & ""
        rsrun.Close()
    End Sub
End Class
