' Holds a run's initial and boundary settings: eight scalar values and three per-layer arrays
' (water content, temperature, solute). Each array is 1-based and index 0 is never read from or
' written to the database. LoadIB fills everything from two tables, and SaveIB replaces the run's
' rows in the same tables. Both find the run through m_MySimulation's RunID and Connection. The
' arrays are Nothing until RedimArrays or LoadIB sizes them, so any indexed property used before
' then throws.
Option Strict Off
Option Explicit On
Option Compare Binary
<Serializable()> Public Class CInitBoundaryParameters
    Private mvarBgrad As Single      'copy of local variable Bgrad
    Private mvarConcin As Single      'copy of local variable Concin
    Private mvarArea As Single      'copy of local variable Area
    Private mvarGwflux As Single      'copy of local variable Gwflux
    Private mvarBoten As Single      'copy of local variable Boten
    Private mvarPartinit As Single      'copy of local variable Partinit
    Private mvarConst_sta As Single      'copy of local variable Const_sta
    Private mvarI_Ascale As Single      'copy of local variable I_Ascale
    ''' <summary>
    ''' The three arrays are always resized together, so they share one upper bound, which is the
    ''' number of layers.
    ''' </summary>
    Private mvarTempIni() As Single
    Private mvarThetaIni() As Single
    Private mvarSolInit() As Single
    Private m_MySimulation As CMACROSimulation

    Public Sub New(ByVal sim As CMACROSimulation)
        m_MySimulation = sim
    End Sub
    ''' <summary>
    ''' ReDim(n) makes n + 1 elements, 0 to n, and layers use 1 to n. Without pres all values reset
    ''' to zero. With pres the values up to the new bound are kept, and new entries start at zero:
    ''' growing from 3 to 5 keeps layers 1 to 3 and sets 4 and 5 to 0.
    ''' </summary>
    Public Sub RedimArrays(ByVal n As Integer, Optional ByVal pres As Boolean = False)
        If Not pres Then
            ReDim mvarThetaIni(n)
            ReDim mvarTempIni(n)
            ReDim mvarSolInit(n)
        Else
            ReDim Preserve mvarThetaIni(n)
            ReDim Preserve mvarTempIni(n)
            ReDim Preserve mvarSolInit(n)
        End If
    End Sub


    ''' <summary>
    ''' Default property, so an instance indexed directly, as ib(i), returns the solute value for
    ''' layer i.
    ''' </summary>
    Default Public Property SolInit(ByVal i As Integer) As Single
        Get
            SolInit = mvarSolInit(i)
        End Get
        Set(ByVal Value As Single)
            mvarSolInit(i) = Value
        End Set
    End Property
    Public Property ThetaIni(ByVal i As Integer) As Single
        Get
            ThetaIni = mvarThetaIni(i)
        End Get
        Set(ByVal Value As Single)
            mvarThetaIni(i) = Value
        End Set
    End Property

    Public Property TempIni(ByVal i As Integer) As Single
        Get
            TempIni = mvarTempIni(i)
        End Get
        Set(ByVal Value As Single)
            mvarTempIni(i) = Value
        End Set
    End Property
    Public Property I_Ascale() As Single
        Get
            I_Ascale = mvarI_Ascale
        End Get
        Set(ByVal Value As Single)
            mvarI_Ascale = Value
        End Set
    End Property

    Public Property Const_sta() As Single
        Get
            Const_sta = mvarConst_sta
        End Get
        Set(ByVal Value As Single)
            mvarConst_sta = Value
        End Set
    End Property

    Public Property Partinit() As Single
        Get
            Partinit = mvarPartinit
        End Get
        Set(ByVal Value As Single)
            mvarPartinit = Value
        End Set
    End Property

    Public Property Boten() As Single
        Get
            Boten = mvarBoten
        End Get
        Set(ByVal Value As Single)
            mvarBoten = Value
        End Set
    End Property

    Public Property Gwflux() As Single
        Get
            Gwflux = mvarGwflux
        End Get
        Set(ByVal Value As Single)
            mvarGwflux = Value
        End Set
    End Property

    Public Property Area() As Single
        Get
            Area = mvarArea
        End Get
        Set(ByVal Value As Single)
            mvarArea = Value
        End Set
    End Property

    Public Property Concin() As Single
        Get
            Concin = mvarConcin
        End Get
        Set(ByVal Value As Single)
            mvarConcin = Value
        End Set
    End Property

    Public Property Bgrad() As Single
        Get
            Bgrad = mvarBgrad
        End Get
        Set(ByVal Value As Single)
            mvarBgrad = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads the scalar settings from the first row found for the run, then the per-layer rows. The
    ''' arrays are rebuilt from scratch, so values set earlier are lost.
    ''' </summary>
    Public Sub LoadIB()
        Dim rs As ADODB.Recordset
        Dim nRec As Short
        Dim i As Short

        rs = New ADODB.Recordset
        rs.Open("SELECT * FROM [IB Conditions] WHERE R_ID=" & CInt(m_MySimulation.RunID), m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        Bgrad = rs.Fields("Bgrad").Value
        Concin = rs.Fields("Concin").Value
        Area = rs.Fields("Area").Value
        Gwflux = rs.Fields("Gwflux").Value
        Boten = rs.Fields("Boten").Value
        Partinit = rs.Fields("Partinit").Value
        ' The database column is "cons_sta", not the property name.
        Const_sta = rs.Fields("cons_sta").Value
        I_Ascale = rs.Fields("I_Ascale").Value

        rs.Close()
        ' The per-layer query has no ORDER BY. Rows are stored at indices 1, 2, ... in the order
        ' the recordset returns them.
        rs.Open("SELECT * FROM [IB Conditions()] WHERE R_ID=" & CInt(m_MySimulation.RunID), m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If Not rs.EOF Then rs.MoveFirst()
        nRec = MiscFunctions.NumberOfRecords(rs)

        ' Arrays get upper bound nRec. With 3 layer rows, indices 1 to 3 are filled and index 0
        ' stays 0.
        ReDim mvarThetaIni(nRec)
        ReDim mvarTempIni(nRec)
        ReDim mvarSolInit(nRec)
        For i = 1 To nRec
            mvarThetaIni(i) = CSng(rs.Fields("thetaini").Value)
            mvarSolInit(i) = CSng(rs.Fields("solinit").Value)
            mvarTempIni(i) = CSng(rs.Fields("tempini").Value)
            rs.MoveNext()
        Next i
        rs.Close()


    End Sub
    ''' <summary>
    ''' Rewrites the run's data: it deletes every existing scalar row and layer row for RunID, then
    ''' inserts one scalar row and one row per layer. SaveAs is not read.
    ''' </summary>
    Public Sub SaveIB(ByRef SaveAs As Boolean)
        Dim rs As ADODB.Recordset
        Dim NRecords As Short
        Dim i As Short
        rs = New ADODB.Recordset

        rs.Open("SELECT * FROM [IB conditions] WHERE R_ID=" & CStr(m_MySimulation.RunID), m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        NRecords = MiscFunctions.NumberOfRecords(rs)
        If NRecords > 0 Then rs.MoveFirst()

        ' Deletes the NRecords rows counted above, moving forward after each one.
        For i = 1 To NRecords
            rs.Delete()
            rs.MoveNext()
        Next i
        rs.AddNew()
        rs.Fields("R_ID").Value = m_MySimulation.RunID
        rs.Fields("Bgrad").Value = Bgrad
        rs.Fields("Concin").Value = Concin
        rs.Fields("Area").Value = Area
        rs.Fields("Gwflux").Value = Gwflux
        rs.Fields("Boten").Value = Boten
        rs.Fields("Partinit").Value = Partinit
        rs.Fields("cons_sta").Value = Const_sta
        rs.Fields("I_Ascale").Value = I_Ascale
        rs.Update()
        rs.Close()
        rs.Open("SELECT * FROM [IB conditions()] WHERE R_ID=" & CStr(m_MySimulation.RunID), m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        NRecords = MiscFunctions.NumberOfRecords(rs)
        If NRecords > 0 Then rs.MoveFirst()

        For i = 1 To NRecords
            rs.Delete()
            rs.MoveNext()
        Next i

        ' The layer count comes from the simulation's IBConditions array, while the values come
        ' from this instance's properties. This instance's arrays must reach that bound or
        ' indexing throws. Layer_no is written as i, starting at 1.
        For i = 1 To UBound(m_MySimulation.IBConditions.mvarThetaIni)
            rs.AddNew()
            rs.Fields("R_ID").Value = m_MySimulation.RunID
            rs.Fields("Layer_no").Value = i
            rs.Fields("TempIni").Value = TempIni(i)
            rs.Fields("ThetaIni").Value = ThetaIni(i)
            rs.Fields("SolInit").Value = SolInit(i)
            rs.Update()
        Next i
        rs.Close()


    End Sub


End Class
