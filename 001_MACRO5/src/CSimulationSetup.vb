''' <summary>
''' Holds the settings of one simulation run (start and end dates, two output intervals, the output
''' file name, input file names with their period files, and layer counts) and moves them between
''' memory and two database tables through the ADO connection of the CMACROSimulation passed to the
''' constructor. SaveSetup writes the dates, intervals and output name to a [Set-up] row, and the
''' file names, layer counts and run name to a [Run_ID] row, both keyed by R_ID equal to the
''' simulation's RunID. LoadSetup reads them back from the same two rows. The simulation's RunID and
''' Connection must be set before either call. The [Run_ID] row must already exist, because neither
''' method creates it.
''' </summary>
<Serializable()> Public Class CSimulationSetup
    Private m_StartDate As Date
    Private m_EndDate As Date
    ''' <summary>
    ''' Held as Single but assigned only through the Integer-typed Outintd property, so it always
    ''' carries a whole number; m_outintm works the same way, and SaveSetup narrows both back with
    ''' CInt.
    ''' </summary>
    Private m_Outintd As Single
    Private m_outintm As Single
    Private m_MACROOutputFile As String
    Private m_ProjectID As Short
    Private m_RunName As String
    Private m_ModifiedDate As String
    Private m_RunDesc As String
    Private m_RainfallFile As String
    Private m_RainfallPeriod As String
    Private m_MetFile As String
    Private m_MetPeriod As String
    Private m_DateFile As String
    Private m_TensionFile As String
    Private m_DrivingFile As String
    Private m_DrivingPeriod As String
    Private m_TotPhysLayer As Short
    Private m_NNumericalLayers As Short
    Private m_PeriodFile10 As String
    ''' <summary>
    ''' Owning simulation; SaveSetup and LoadSetup read its Connection, RunID, Properties, RunName
    ''' and Description.
    ''' </summary>
    Private m_MySimulation As CMACROSimulation

    Sub New(ByVal sim As CMACROSimulation)
        MyBase.New()
        m_MySimulation = sim
    End Sub


#Region "Accessors"
    Public Property PeriodFile10() As String
        Get
            PeriodFile10 = m_PeriodFile10
        End Get
        Set(ByVal Value As String)
            m_PeriodFile10 = Value
        End Set
    End Property

    Public Property NNumericalLayers() As Short
        Get
            NNumericalLayers = m_NNumericalLayers
        End Get
        Set(ByVal Value As Short)
            m_NNumericalLayers = Value
        End Set
    End Property

    Public Property TotPhysLayer() As Short
        Get
            TotPhysLayer = m_TotPhysLayer
        End Get
        Set(ByVal Value As Short)
            m_TotPhysLayer = Value
        End Set
    End Property


    Public Property DrivingPeriod() As String
        Get
            DrivingPeriod = m_DrivingPeriod
        End Get
        Set(ByVal Value As String)
            m_DrivingPeriod = Value
        End Set
    End Property

    Public Property DrivingFile() As String
        Get
            DrivingFile = m_DrivingFile
        End Get
        Set(ByVal Value As String)
            m_DrivingFile = Value
        End Set
    End Property

    Public Property TensionFile() As String
        Get
            TensionFile = m_TensionFile
        End Get
        Set(ByVal Value As String)
            m_TensionFile = Value
        End Set
    End Property

    Public Property DateFile() As String
        Get
            DateFile = m_DateFile
        End Get
        Set(ByVal Value As String)
            m_DateFile = Value
        End Set
    End Property

    Public Property MetPeriod() As String
        Get
            MetPeriod = m_MetPeriod
        End Get
        Set(ByVal Value As String)
            m_MetPeriod = Value
        End Set
    End Property

    Public Property MetFile() As String
        Get
            MetFile = m_MetFile
        End Get
        Set(ByVal Value As String)
            m_MetFile = Value
        End Set
    End Property

    Public Property RainfallPeriod() As String
        Get
            RainfallPeriod = m_RainfallPeriod
        End Get
        Set(ByVal Value As String)
            m_RainfallPeriod = Value
        End Set
    End Property

    Public Property RainfallFile() As String
        Get
            RainfallFile = m_RainfallFile
        End Get
        Set(ByVal Value As String)
            m_RainfallFile = Value
        End Set
    End Property

    Public Property RunDesc() As String
        Get
            RunDesc = m_RunDesc
        End Get
        Set(ByVal Value As String)
            m_RunDesc = Value
        End Set
    End Property

    Public Property ModifiedDate() As String
        Get
            ModifiedDate = m_ModifiedDate
        End Get
        Set(ByVal Value As String)
            m_ModifiedDate = Value
        End Set
    End Property

    Public Property RunName() As String
        Get
            RunName = m_RunName
        End Get
        Set(ByVal Value As String)
            m_RunName = Value
        End Set
    End Property

    Public Property ProjectID() As Short
        Get
            ProjectID = m_ProjectID
        End Get
        Set(ByVal Value As Short)
            m_ProjectID = Value
        End Set
    End Property

    Public Property MACROOutputFile() As String
        Get
            MACROOutputFile = m_MACROOutputFile
        End Get
        Set(ByVal Value As String)
            m_MACROOutputFile = Value
        End Set
    End Property



    Public Property outintm() As Integer
        Get
            outintm = m_outintm
        End Get
        Set(ByVal Value As Integer)
            m_outintm = Value
        End Set
    End Property

    Public Property Outintd() As Integer
        Get
            Outintd = m_Outintd
        End Get
        Set(ByVal Value As Integer)
            m_Outintd = Value
        End Set
    End Property

    Public Property EndDate() As Date
        Get
            EndDate = m_EndDate
        End Get
        Set(ByVal Value As Date)
            m_EndDate = Value
        End Set
    End Property

    Public Property StartDate() As Date
        Get
            StartDate = m_StartDate
        End Get
        Set(ByVal Value As Date)
            m_StartDate = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Writes [Set-up] first and then [Run_ID]. With SaveAs True a new [Set-up] row is appended;
    ''' otherwise the existing row for RunID is overwritten. ADO errors are not caught, so a failure
    ''' on [Run_ID] leaves [Set-up] already updated.
    ''' </summary>
    Public Sub SaveSetup(ByRef SaveAs As Boolean)
        Dim rs As New ADODB.Recordset
        If SaveAs Then
            rs.Open("SELECT * FROM [Set-up]", m_MySimulation.Connection, _
                    ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            ' AddNew followed at once by Update commits a blank row first; that new row stays
            ' current, so the field writes below fill it and the second Update commits them.
            rs.AddNew()
            rs.Update()
        Else
            ' On this path the row for RunID must exist; an empty result leaves no current record,
            ' and the field assignments below raise an error.
            rs.Open("SELECT * FROM [Set-up] WHERE R_ID=" & m_MySimulation.RunID, m_MySimulation.Connection, _
                    ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        End If
        ' R_ID is written even on an existing row, so an appended row is tied to whatever RunID
        ' the simulation holds at call time.
        rs.Fields("R_ID").Value = m_MySimulation.RunID
        rs.Fields("startdat").Value = StartDate
        rs.Fields("enddat").Value = EndDate
        rs.Fields("OUTINTM").Value = CInt(m_outintm)
        rs.Fields("OUTINTD").Value = CInt(m_Outintd)
        rs.Fields("OutputFileName").Value = MACROOutputFile
        rs.Update()
        rs.Close()

        ' [Run_ID] is always opened by RunID, even after SaveAs appended a [Set-up] row, so the
        ' caller must have created this row beforehand.
        rs.Open("SELECT * FROM [Run_ID] WHERE R_ID=" & m_MySimulation.RunID, m_MySimulation.Connection, _
                ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        rs.MoveFirst()
        rs.Fields("Rainfall_file").Value = m_RainfallFile
        rs.Fields("Period_file1").Value = m_RainfallPeriod
        rs.Fields("Met_file").Value = m_MetFile
        rs.Fields("Period_file8").Value = m_MetPeriod
        ' period_file10 holds the date file; LoadSetup reads the same column back into m_DateFile.
        rs.Fields("period_file10").Value = m_DateFile
        rs.Fields("Driving_file").Value = m_DrivingFile
        rs.Fields("PeriodMetab").Value = m_DrivingPeriod
        ' The output directory is not kept as a setting: each save records the folder of the
        ' running application.
        rs.Fields("Outputfiledir").Value = My.Application.Info.DirectoryPath
        rs.Fields("TensionFile").Value = m_TensionFile
        ' Layer counts, run name and description come from the simulation object, not from
        ' m_TotPhysLayer, m_RunName or m_RunDesc, so values set through those properties here do
        ' not reach the table.
        rs.Fields("NumLayers").Value = m_MySimulation.Properties.TotalLayers
        rs.Fields("NHori").Value = m_MySimulation.Properties.NumberOfHorizons
        rs.Fields("Run_name").Value = m_MySimulation.RunName
        rs.Fields("Run_description").Value = m_MySimulation.Description
        rs.Update()
        rs.Close()
    End Sub

    ''' <summary>
    ''' Fills the setup from the [Set-up] and [Run_ID] rows for RunID. Both rows must exist, since
    ''' the fields are read without checking for an empty result.
    ''' </summary>
    Public Sub LoadSetup()
        Dim rs As New ADODB.Recordset

        rs.Open("SELECT * FROM [Set-up] WHERE R_ID=" & m_MySimulation.RunID, m_MySimulation.Connection, _
                ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        StartDate = rs.Fields("startdat").Value
        EndDate = rs.Fields("enddat").Value
        Outintd = rs.Fields("outintd").Value
        outintm = rs.Fields("outintm").Value
        Dim padding As String

        ' The output name is rebuilt from RunID, not read from OutputFileName, and zero-padded to
        ' three digits: RunID 7 gives MACRO007.bin, 42 gives MACRO042.bin, 123 gives MACRO123.bin,
        ' and 1234 stays MACRO1234.bin.
        If m_MySimulation.RunID < 10 Then
            padding = "00"
        ElseIf m_MySimulation.RunID < 100 Then
            padding = "0"
        Else
            padding = ""
        End If
        MACROOutputFile = "MACRO" & padding & m_MySimulation.RunID & ".bin"
        rs.Close()

        rs.Open("SELECT * FROM Run_ID where R_ID=" & m_MySimulation.RunID, m_MySimulation.Connection, _
                ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        ' The name, description and rainfall period are saved as null when left Nothing (a parameter
        ' file sets none of them), so & "" reads a null as "". A null in any other text column
        ' except period_file10 fails the conversion to String.
        m_ProjectID = rs.Fields("id_no").Value
        m_RunName = rs.Fields("Run_name").Value & ""
        m_ModifiedDate = rs.Fields("Modified_date").Value
        m_RunDesc = rs.Fields("Run_description").Value & ""
        m_RainfallFile = rs.Fields("Rainfall_file").Value
        m_RainfallPeriod = rs.Fields("Period_file1").Value & ""
        m_MetFile = rs.Fields("Met_file").Value
        m_MetPeriod = rs.Fields("Period_file8").Value
        ' A null is replaced by a one-character string holding a double-quote mark, not by an
        ' empty string.
        If Not IsDBNull(rs.Fields("period_file10").Value) Then
            m_DateFile = rs.Fields("period_file10").Value
        Else
            m_DateFile = """"
        End If
        m_TensionFile = rs.Fields("TensionFile").Value
        m_DrivingFile = rs.Fields("Driving_file").Value
        m_DrivingPeriod = rs.Fields("PeriodMetab").Value
        ' Numlayers and MaxNumLayers fill the physical and numerical layer counts. SaveSetup
        ' writes NumLayers from the simulation's properties and does not write MaxNumLayers.
        m_TotPhysLayer = rs.Fields("Numlayers").Value
        m_NNumericalLayers = rs.Fields("MaxNumLayers").Value

        rs.Close()
    End Sub


End Class
