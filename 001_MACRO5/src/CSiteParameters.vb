''' <summary>
''' Holds fourteen single-precision site parameters of one run and copies them one-to-one to and
''' from the matching columns of the SITE table, through the connection of the CMACROSimulation
''' passed to the constructor. SaveSite either appends a new SITE row or overwrites the row whose
''' R_ID equals the simulation's RunID. LoadSite reads that row back into the fields. Both methods
''' are Overridable, so a subclass can replace how the values are stored while the accessors stay
''' the same.
''' </summary>
<Serializable()> Public Class CSiteParameters


    Private m_Annamp As Single
    Private m_Anntav As Single
    Private m_Rainco As Single
    Private m_Snowco As Single
    Private m_Snowmf As Single
    Private m_Dwrl As Single
    Private m_Albedo As Single
    Private m_Zmet As Single
    Private m_Rgwflow As Single
    Private m_Rinten As Single
    Private m_Layerd As Single
    Private m_Draindep As Single
    Private m_Space As Single
    Private m_Phi As Single

    ''' <summary>
    ''' Owning simulation, read for its Connection and RunID at each save and load, so it must point
    ''' to a live simulation before either call.
    ''' </summary>
    Private m_MySimulation As CMACROSimulation

    Sub New(ByVal sim As CMACROSimulation)
        MyBase.New()
        m_MySimulation = sim
    End Sub

    ''' <summary>
    ''' With SaveAs True every SITE row is selected only to get an updatable recordset, and AddNew
    ''' appends a blank row that the single Update below commits with all values. Otherwise the
    ''' RunID row is overwritten in place, and it must exist, because an empty result leaves no
    ''' current record to write to.
    ''' </summary>
    Public Overridable Sub SaveSite(ByRef SaveAs As Boolean)
        Dim rs As New ADODB.Recordset
        If SaveAs Then
            rs.Open("SELECT * FROM SITE", m_mysimulation.Connection, _
                     ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            rs.AddNew()
        Else
            rs.Open("SELECT * FROM [SITE] WHERE R_ID=" & m_mysimulation.RunID, m_Mysimulation.Connection, _
                    ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        End If
        ' R_ID is taken from the simulation at call time, so RunID must already identify the run
        ' before a SaveAs appends its row.
        rs.Fields("R_ID").Value = m_mysimulation.RunID
        rs.Fields("Annamp").Value = m_Annamp
        rs.Fields("Anntav").Value = m_Anntav
        rs.Fields("Rainco").Value = m_Rainco
        rs.Fields("Snowco").Value = m_Snowco
        rs.Fields("Snowmf").Value = m_Snowmf
        rs.Fields("Dwrl").Value = m_Dwrl
        rs.Fields("Albedo").Value = m_Albedo
        rs.Fields("Zmet").Value = m_Zmet
        rs.Fields("Rgwflow").Value = m_Rgwflow
        rs.Fields("Rinten").Value = m_Rinten
        rs.Fields("Layerd").Value = m_Layerd
        rs.Fields("Draindep").Value = m_Draindep
        rs.Fields("Space").Value = m_Space
        rs.Fields("Phi").Value = m_Phi
        rs.Update()
        rs.Close()
    End Sub

    ''' <summary>
    ''' Reads the first row whose R_ID matches RunID. If there is none, the field reads raise an
    ''' error, and a null in any column fails its conversion to Single.
    ''' </summary>
    Public Overridable Sub LoadSite()
        Dim rs As New ADODB.Recordset
        rs.Open("select * from SITE where R_ID=" & m_mysimulation.RunID, m_mysimulation.Connection, _
                ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        m_Annamp = rs.Fields("Annamp").Value
        m_Anntav = rs.Fields("Anntav").Value
        m_Rainco = rs.Fields("Rainco").Value
        m_Snowco = rs.Fields("Snowco").Value
        m_Snowmf = rs.Fields("Snowmf").Value
        m_Dwrl = rs.Fields("Dwrl").Value
        m_Albedo = rs.Fields("Albedo").Value
        m_Zmet = rs.Fields("Zmet").Value
        m_Rgwflow = rs.Fields("Rgwflow").Value
        m_Rinten = rs.Fields("Rinten").Value
        m_Layerd = rs.Fields("Layerd").Value
        m_Draindep = rs.Fields("Draindep").Value
        ' The Space column is exposed through the Space_Renamed property, not through a property
        ' named Space.
        m_Space = rs.Fields("Space").Value
        m_Phi = rs.Fields("Phi").Value
        rs.Close()
    End Sub

#Region " Accessors "
    Public Property Phi() As Single
        Get
            Phi = m_Phi
        End Get
        Set(ByVal Value As Single)
            m_Phi = Value
        End Set
    End Property

    Public Property Space_Renamed() As Single
        Get
            Space_Renamed = m_Space
        End Get
        Set(ByVal Value As Single)
            m_Space = Value
        End Set
    End Property

    Public Property Draindep() As Single
        Get
            Draindep = m_Draindep
        End Get
        Set(ByVal Value As Single)
            m_Draindep = Value
        End Set
    End Property

    Public Property Layerd() As Single
        Get
            Layerd = m_Layerd
        End Get
        Set(ByVal Value As Single)
            m_Layerd = Value
        End Set
    End Property

    Public Property Rinten() As Single
        Get
            Rinten = m_Rinten
        End Get
        Set(ByVal Value As Single)
            m_Rinten = Value
        End Set
    End Property

    Public Property Rgwflow() As Single
        Get
            Rgwflow = m_Rgwflow
        End Get
        Set(ByVal Value As Single)
            m_Rgwflow = Value
        End Set
    End Property

    Public Property Zmet() As Single
        Get
            Zmet = m_Zmet
        End Get
        Set(ByVal Value As Single)
            m_Zmet = Value
        End Set
    End Property

    Public Property Albedo() As Single
        Get
            Albedo = m_Albedo
        End Get
        Set(ByVal Value As Single)
            m_Albedo = Value
        End Set
    End Property


    Public Property Dwrl() As Single
        Get
            Dwrl = m_Dwrl
        End Get
        Set(ByVal Value As Single)
            m_Dwrl = Value
        End Set
    End Property

    Public Property Snowmf() As Single
        Get
            Snowmf = m_Snowmf
        End Get
        Set(ByVal Value As Single)
            m_Snowmf = Value
        End Set
    End Property

    Public Property Snowco() As Single
        Get
            Snowco = m_Snowco
        End Get
        Set(ByVal Value As Single)
            m_Snowco = Value
        End Set
    End Property

    Public Property Rainco() As Single
        Get
            Rainco = m_Rainco
        End Get
        Set(ByVal Value As Single)
            m_Rainco = Value
        End Set
    End Property


    Public Property Anntav() As Single
        Get
            Anntav = m_Anntav
        End Get
        Set(ByVal Value As Single)
            m_Anntav = Value
        End Set
    End Property

    Public Property Annamp() As Single
        Get
            Annamp = m_Annamp
        End Get
        Set(ByVal Value As Single)
            m_Annamp = Value
        End Set
    End Property

#End Region

End Class
