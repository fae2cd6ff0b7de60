' Holds one simulation run's set of Short-valued switches and moves them between memory and the
' Options table through ADO recordsets. The constructor keeps the owning simulation, whose
' Connection and RunID pick the table row that both SaveOptions and LoadOptions work on. The
' properties only read and write their backing fields; nothing reaches the database until
' SaveOptions is called, and nothing is read until LoadOptions is called. SaveOptions either
' appends a new row or rewrites the row for the current RunID, and LoadOptions reads that row
' back, so a row for RunID must exist before a load or a non-SaveAs save. Several column names
' differ from the field names, and a few columns are written as fixed values rather than from a
' field.
Imports ADODB

<Serializable()>
Public Class COptions
    ''' <summary>
    ''' Each m_sw_ field backs the property of the same name and holds whatever number its column
    ''' stores; neither the setters nor LoadOptions check the range.
    ''' </summary>
    Private m_sw_solute As Short
    Private m_sw_irrigate As Short
    Private m_sw_averagex As Short
    Private m_sw_averaget As Short
    Private m_sw_outforn As Short
    Private m_sw_instate As Short
    Private m_sw_outstate As Short
    Private m_sw_drivpg As Short
    Private m_sw_lisallv As Short
    Private m_sw_chapar As Short
    Private m_sw_addsim As Short
    Private m_sw_validpg As Short
    Private m_sw_rainfall As Short
    Private m_sw_crop As Short
    Private m_sw_tiledrain As Short
    Private m_sw_boundary As Short
    Private m_sw_initial As Short
    Private m_sw_evaporate As Short
    Private m_sw_driving As Short
    Private m_sw_metabolite As Short
    Private m_sw_immobile As Short
    Private m_sw_massunits As Short
    Private m_sw_hydraulic As Short
    Private m_sw_degkin As Short
    Private m_sw_tempini As Short
    Private m_sw_vartension As Short
    Private m_sw_management As Short
    Private m_sw_crust As Short
    Private m_sw_kinetic As Short
    Private m_sw_specout As Short
    Private m_sw_hysteres As Short
    Private m_sw_landuse As Short
    Private m_sw_upstream As Short
    ''' <summary>
    ''' Set only by the constructor and used by both SaveOptions and LoadOptions for the Connection
    ''' and the RunID, so it must refer to a simulation with an open connection before either is
    ''' called.
    ''' </summary>
    Private m_MySimulation As CMACROSimulation
    Public Sub New(ByVal sim As CMACROSimulation)
        m_MySimulation = sim
    End Sub

    ''' <summary>
    ''' Stored in and read from the column named Nitrate, not a column named after this property.
    ''' </summary>
    Public Property sw_landuse() As Short
        Get
            Return m_sw_landuse
        End Get
        Set(ByVal Value As Short)
            m_sw_landuse = Value
        End Set
    End Property
    Public Property sw_upstream() As Short
        Get
            sw_upstream = m_sw_upstream
        End Get
        Set(ByVal Value As Short)
            m_sw_upstream = Value
        End Set
    End Property
    Public Property sw_specout() As Short
        Get
            sw_specout = m_sw_specout
        End Get
        Set(ByVal Value As Short)
            m_sw_specout = Value
        End Set
    End Property
    ''' <summary>
    ''' LoadOptions sets this to 1 without reading the table, and SaveOptions writes 1 to the
    ''' hysteres column whatever this holds, so a value set here lasts only until the next load and
    ''' is not stored.
    ''' </summary>
    Public Property sw_hysteres() As Short
        Get
            Return m_sw_hysteres
        End Get
        Set(ByVal Value As Short)
            m_sw_hysteres = Value
        End Set
    End Property
    Public Property sw_kinetic() As Short
        Get
            sw_kinetic = m_sw_kinetic
        End Get
        Set(ByVal Value As Short)
            m_sw_kinetic = Value
        End Set
    End Property
    Public Property sw_crust() As Short
        Get
            sw_crust = m_sw_crust
        End Get
        Set(ByVal Value As Short)
            m_sw_crust = Value
        End Set
    End Property
    Public Property sw_management() As Short
        Get
            sw_management = m_sw_management
        End Get
        Set(ByVal Value As Short)
            m_sw_management = Value
        End Set
    End Property
    Public Property sw_vartension() As Short
        Get
            sw_vartension = m_sw_vartension
        End Get
        Set(ByVal Value As Short)
            m_sw_vartension = Value
        End Set
    End Property
    Public Property sw_tempini() As Short
        Get
            sw_tempini = m_sw_tempini
        End Get
        Set(ByVal Value As Short)
            m_sw_tempini = Value
        End Set
    End Property
    Public Property sw_degkin() As Short
        Get
            sw_degkin = m_sw_degkin
        End Get
        Set(ByVal Value As Short)
            m_sw_degkin = Value
        End Set
    End Property
    Public Property sw_hydraulic() As Short
        Get
            sw_hydraulic = m_sw_hydraulic
        End Get
        Set(ByVal Value As Short)
            m_sw_hydraulic = Value
        End Set
    End Property
    Public Property sw_massunits() As Short
        Get
            sw_massunits = m_sw_massunits
        End Get
        Set(ByVal Value As Short)
            m_sw_massunits = Value
        End Set
    End Property
    Public Property sw_immobile() As Short
        Get
            sw_immobile = m_sw_immobile
        End Get
        Set(ByVal Value As Short)
            m_sw_immobile = Value
        End Set
    End Property
    Public Property sw_metabolite() As Short
        Get
            sw_metabolite = m_sw_metabolite
        End Get
        Set(ByVal Value As Short)
            m_sw_metabolite = Value
        End Set
    End Property
    Public Property sw_driving() As Short
        Get
            sw_driving = m_sw_driving
        End Get
        Set(ByVal Value As Short)
            m_sw_driving = Value
        End Set
    End Property
    Public Property sw_evaporate() As Short
        Get
            sw_evaporate = m_sw_evaporate
        End Get
        Set(ByVal Value As Short)
            m_sw_evaporate = Value
        End Set
    End Property
    Public Property sw_initial() As Short
        Get
            sw_initial = m_sw_initial
        End Get
        Set(ByVal Value As Short)
            m_sw_initial = Value
        End Set
    End Property

    Public Property sw_boundary() As Short
        Get
            sw_boundary = m_sw_boundary
        End Get
        Set(ByVal Value As Short)
            m_sw_boundary = Value
        End Set
    End Property
    Public Property sw_tiledrain() As Short
        Get
            sw_tiledrain = m_sw_tiledrain
        End Get
        Set(ByVal Value As Short)
            m_sw_tiledrain = Value
        End Set
    End Property
    Public Property sw_crop() As Short
        Get
            sw_crop = m_sw_crop
        End Get
        Set(ByVal Value As Short)
            m_sw_crop = Value
        End Set
    End Property
    Public Property sw_rainfall() As Short
        Get
            sw_rainfall = m_sw_rainfall
        End Get
        Set(ByVal Value As Short)
            m_sw_rainfall = Value
        End Set
    End Property
    Public Property sw_validpg() As Short
        Get
            sw_validpg = m_sw_validpg
        End Get
        Set(ByVal Value As Short)
            m_sw_validpg = Value
        End Set
    End Property
    Public Property sw_addsim() As Short
        Get
            sw_addsim = m_sw_addsim
        End Get
        Set(ByVal Value As Short)
            m_sw_addsim = Value
        End Set
    End Property
    Public Property sw_chapar() As Short
        Get
            sw_chapar = m_sw_chapar
        End Get
        Set(ByVal Value As Short)
            m_sw_chapar = Value
        End Set
    End Property
    Public Property sw_lisallv() As Short
        Get
            sw_lisallv = m_sw_lisallv
        End Get
        Set(ByVal Value As Short)
            m_sw_lisallv = Value
        End Set
    End Property
    Public Property sw_drivpg() As Short
        Get
            sw_drivpg = m_sw_drivpg
        End Get
        Set(ByVal Value As Short)
            m_sw_drivpg = Value
        End Set
    End Property
    Public Property sw_outstate() As Short
        Get
            sw_outstate = m_sw_outstate
        End Get
        Set(ByVal Value As Short)
            m_sw_outstate = Value
        End Set
    End Property
    Public Property sw_instate() As Short
        Get
            sw_instate = m_sw_instate
        End Get
        Set(ByVal Value As Short)
            m_sw_instate = Value
        End Set
    End Property
    Public Property sw_outforn() As Short
        Get
            sw_outforn = m_sw_outforn
        End Get
        Set(ByVal Value As Short)
            m_sw_outforn = Value
        End Set
    End Property
    Public Property sw_averaget() As Short
        Get
            sw_averaget = m_sw_averaget
        End Get
        Set(ByVal Value As Short)
            m_sw_averaget = Value
        End Set
    End Property
    Public Property sw_averagex() As Short
        Get
            sw_averagex = m_sw_averagex
        End Get
        Set(ByVal Value As Short)
            m_sw_averagex = Value
        End Set
    End Property
    Public Property sw_irrigate() As Short
        Get
            sw_irrigate = m_sw_irrigate
        End Get
        Set(ByVal Value As Short)
            m_sw_irrigate = Value
        End Set
    End Property
    Public Property sw_solute() As Short
        Get
            sw_solute = m_sw_solute
        End Get
        Set(ByVal Value As Short)
            m_sw_solute = Value
        End Set
    End Property


    ''' <summary>
    ''' Copies every field into one Options row and commits it with a single Update. With SaveAs
    ''' True a new row is appended under the current RunID, which yields a second row if one already
    ''' exists. With SaveAs False the existing row for RunID is rewritten.
    ''' </summary>
    Public Sub SaveOptions(ByRef SaveAs As Boolean)
        Dim rs As New ADODB.Recordset()
        If SaveAs Then
            ' Selecting the whole table only serves to get an updatable recordset to append to;
            ' the dynamic cursor with optimistic locking lets AddNew and Update run, and the row
            ' is locked only while Update executes.
            rs.Open("select * from Options", m_MySimulation.Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            rs.AddNew()
        Else
            ' The edit goes into the current record, which is the first row with this R_ID; if
            ' there is none the recordset is at EOF and the first field assignment below raises an
            ' error.
            rs.Open("select * from Options where R_ID=" & m_MySimulation.RunID, m_MySimulation.Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        End If
        ' Written in both branches: it keys the appended row, and for an existing row it rewrites
        ' the same value.
        rs.Fields("R_ID").Value = m_MySimulation.RunID
        rs.Fields("averagex").Value = m_sw_averagex
        rs.Fields("averaget").Value = m_sw_averaget
        ' averageg and averaged have no field in this class and are always stored as 0, as is
        ' colloid further down.
        rs.Fields("averageg").Value = 0
        rs.Fields("averaged").Value = 0
        rs.Fields("outforn").Value = m_sw_outforn
        rs.Fields("instate").Value = m_sw_instate
        rs.Fields("outstate").Value = m_sw_outstate
        rs.Fields("drivpg").Value = m_sw_drivpg
        rs.Fields("lisallv").Value = m_sw_lisallv
        rs.Fields("Chapar").Value = m_sw_chapar
        rs.Fields("addsim").Value = m_sw_addsim
        rs.Fields("validpg").Value = m_sw_validpg
        rs.Fields("Solute").Value = m_sw_solute
        rs.Fields("Rainfall").Value = m_sw_rainfall
        rs.Fields("nitrate").Value = m_sw_landuse
        rs.Fields("irrigate").Value = m_sw_irrigate
        rs.Fields("crop").Value = m_sw_crop
        rs.Fields("tiledrain").Value = m_sw_tiledrain
        rs.Fields("boundary").Value = m_sw_boundary
        rs.Fields("initial").Value = m_sw_initial
        rs.Fields("evaporate").Value = m_sw_evaporate
        rs.Fields("driving").Value = m_sw_driving
        ' Column names do not all match the fields: metabolite goes to metabolit, management to
        ' Managemen and vartension to varten, and LoadOptions reads them back from the same
        ' shortened names.
        rs.Fields("metabolit").Value = m_sw_metabolite
        rs.Fields("colloid").Value = 0
        rs.Fields("immobile").Value = m_sw_immobile
        rs.Fields("Massunits").Value = m_sw_massunits
        rs.Fields("hysteres").Value = 1
        rs.Fields("Hydraulic").Value = m_sw_hydraulic
        rs.Fields("Managemen").Value = m_sw_management
        rs.Fields("Kinetic").Value = m_sw_kinetic
        rs.Fields("crust").Value = m_sw_crust
        rs.Fields("upstream").Value = 0
        rs.Fields("specout").Value = m_sw_specout
        rs.Fields("degkin").Value = m_sw_degkin
        rs.Fields("tempini").Value = m_sw_tempini
        rs.Fields("varten").Value = m_sw_vartension
        ' The field assignments above only fill the recordset's edit buffer; this call is what
        ' writes the new or changed row to the table.
        rs.Update()
        rs.Close()

    End Sub
    ''' <summary>
    ''' Reads the Options row for the current RunID into the fields, overwriting what the setters
    ''' held; a row for RunID must exist, since reading a field value at EOF raises an ADO error.
    ''' </summary>
    Public Sub LoadOptions()
        Dim rs As New ADODB.Recordset()
        rs.Open("select * from Options where R_ID=" & m_MySimulation.RunID, m_MySimulation.Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        ' CShort raises an exception on a Null value, so every column read this way must hold a
        ' number; only specout and crust are checked for Null below. For example, a stored 2 in
        ' averagex becomes the Short 2.
        m_sw_averagex = CShort(rs.Fields("averagex").Value)
        m_sw_averaget = CShort(rs.Fields("averaget").Value)
        m_sw_outforn = CShort(rs.Fields("outforn").Value)
        m_sw_instate = CShort(rs.Fields("instate").Value)
        m_sw_outstate = CShort(rs.Fields("outstate").Value)
        m_sw_drivpg = CShort(rs.Fields("drivpg").Value)
        m_sw_lisallv = CShort(rs.Fields("lisallv").Value)
        m_sw_chapar = CShort(rs.Fields("Chapar").Value)
        m_sw_addsim = CShort(rs.Fields("addsim").Value)
        m_sw_validpg = CShort(rs.Fields("validpg").Value)
        m_sw_solute = CShort(rs.Fields("Solute").Value)
        m_sw_rainfall = CShort(rs.Fields("Rainfall").Value)
        m_sw_landuse = CShort(rs.Fields("Nitrate").Value)
        m_sw_irrigate = CShort(rs.Fields("irrigate").Value)
        m_sw_crop = CShort(rs.Fields("crop").Value)
        m_sw_tiledrain = CShort(rs.Fields("tiledrain").Value)
        m_sw_boundary = CShort(rs.Fields("boundary").Value)
        m_sw_initial = CShort(rs.Fields("initial").Value)
        m_sw_evaporate = CShort(rs.Fields("evaporate").Value)
        m_sw_driving = CShort(rs.Fields("driving").Value)
        m_sw_metabolite = CShort(rs.Fields("metabolit").Value)
        m_sw_immobile = CShort(rs.Fields("immobile").Value)
        m_sw_massunits = CShort(rs.Fields("Massunits").Value)
        ' Fixed at 1 on every load; the hysteres column is not read.
        m_sw_hysteres = 1
        m_sw_hydraulic = CShort(rs.Fields("Hydraulic").Value)
        m_sw_management = CShort(rs.Fields("Managemen").Value)
        m_sw_kinetic = CShort(rs.Fields("Kinetic").Value)
        m_sw_degkin = CShort(rs.Fields("degkin").Value)
        m_sw_tempini = CShort(rs.Fields("tempini").Value)
        m_sw_vartension = CShort(rs.Fields("varten").Value)
        m_sw_upstream = CShort(rs.Fields("upstream").Value)
        ' A Null specout or crust becomes 0 instead of raising an error, so a row without values
        ' in these two columns still loads.
        If Not IsDBNull(rs.Fields("specout").Value) Then
            m_sw_specout = CShort(rs.Fields("specout").Value)
        Else
            m_sw_specout = 0
        End If
        If Not IsDBNull(rs.Fields("crust").Value) Then
            m_sw_crust = CShort(rs.Fields("crust").Value)
        Else
            m_sw_crust = 0
        End If
        rs.Update()
        rs.Close()

    End Sub


End Class
