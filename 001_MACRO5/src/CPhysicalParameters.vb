' Holds one set of soil physical parameters per layer in parallel 1-based arrays, filled from the
' [Physical parameters] rows of the owning simulation's run and written back to that table.
' LoadPhysicalParameters (or RedimArrays) must run before NumberOfHorizons, SavePhysicalParameters
' or any indexed property is used, because the arrays start unallocated. Every array is sized
' together by RedimArrays, so a layer index means the same layer in each array. Load and save both
' go through the simulation's Connection and are filtered by its RunID, and the indexed properties
' read and write array slots directly without range checks.
Option Strict Off
Option Explicit On 
<Serializable()> Public Class CPhysicalParameters
    ''' <summary>
    ''' Layer numbers as read from the Layer_no column; SavePhysicalParameters does not write this
    ''' array back and renumbers layers 1..n instead.
    ''' </summary>
    Private m_PhysLayer() As Short
    ''' <summary>
    ''' Like the arrays below it, this is indexed by layer from 1, and slot 0 is left unused by
    ''' loading and saving.
    ''' </summary>
    Private m_Xmpor() As Single
    Private m_Tporv() As Single
    Private m_Wilt() As Single
    Private m_Gamma() As Single
    Private m_Resid() As Single
    Private m_Cten() As Single
    Private m_Alpha() As Single
    Private m_Ksm() As Single
    Private m_Ksatmin() As Single
    Private m_Zn() As Single
    ''' <summary>
    ''' m_N is stored in the Zlamb column and m_Alpha in the Scalevg column, so column and field
    ''' names differ for those two.
    ''' </summary>
    Private m_Zm() As Single
    Private m_Za() As Single
    Private m_Zp() As Single
    Private m_Ascale() As Single
    Private m_Scalepsi() As Single
    Private m_N() As Single
    Private m_Trapair() As Single
    ''' <summary>
    ''' Stone values are not persisted: loading sets them to 0 and saving never writes them.
    ''' </summary>
    Private m_Stone() As Single

    ''' <summary>
    ''' Supplies the Connection and RunID that every query in this class uses.
    ''' </summary>
    Private m_MySimulation As CMACROSimulation

    Public Sub New(ByVal sim As CMACROSimulation)
        MyBase.New()
        m_MySimulation = sim
    End Sub

    Public ReadOnly Property NumberOfHorizons() As Integer
        Get
            ' Because slot 0 is unused, the upper bound of m_Ascale equals the number of layers,
            ' for example 3 after loading three rows.
            NumberOfHorizons = UBound(m_Ascale)
        End Get
    End Property

    ''' <summary>
    ''' With SaveAs, one new row is appended per layer under the current RunID. Otherwise the run's
    ''' existing rows are reused in recordset order, the surplus is deleted and any shortfall is
    ''' appended.
    ''' </summary>
    Sub SavePhysicalParameters(ByRef SaveAs As Boolean)
        Dim i, j As Short
        Dim numHorizons As Short
        Dim numrec As Short
        Dim rs As New ADODB.Recordset

        ' The layer count is taken from m_Ascale, which assumes every array has the same bound.
        numHorizons = UBound(m_Ascale)
        If SaveAs Then
            rs.Open("select * from [Physical parameters]", m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        Else
            rs.Open("select * from [Physical parameters] where R_ID=" & m_MySimulation.RunID, m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If Not rs.EOF Then rs.MoveFirst()
        End If
        numrec = NumberOfRecords(rs)
        ' Trims surplus rows from the end: with 5 stored rows and 3 layers, two passes of Delete
        ' then MoveLast remove the last two rows.
        If numrec > numHorizons And Not SaveAs Then
            rs.MoveLast()
            i = numrec - numHorizons
            For j = 1 To i
                rs.Delete(ADODB.AffectEnum.adAffectCurrent)
                rs.MoveLast()
            Next j
        End If
        If Not rs.EOF Then rs.MoveFirst()
        ' The count is taken again after trimming, so the loop below knows where the overwritten
        ' rows stop and appended rows begin.
        numrec = NumberOfRecords(rs)
        For i = 1 To numHorizons
            ' Past the last existing row, a new row is added. With 2 stored rows and 3 layers,
            ' rows 1 and 2 are overwritten and layer 3 is appended.
            If SaveAs Or i > numrec Then
                rs.AddNew()
            End If
            ' R_ID and Layer_no are rewritten on every row, so reused rows end up numbered 1..n in
            ' the order they are visited.
            rs.Fields("R_ID").Value = m_MySimulation.RunID
            rs.Fields("Layer_no").Value = i
            rs.Fields("Xmpor").Value = m_Xmpor(i)
            rs.Fields("Tporv").Value = m_Tporv(i)
            rs.Fields("Wilt").Value = m_Wilt(i)
            rs.Fields("Gamma").Value = m_Gamma(i)
            rs.Fields("Resid").Value = m_Resid(i)
            rs.Fields("Cten").Value = m_Cten(i)
            rs.Fields("Zlamb").Value = m_N(i)
            rs.Fields("Ksatmin").Value = m_Ksatmin(i)
            rs.Fields("Ksm").Value = m_Ksm(i)
            rs.Fields("Zn").Value = m_Zn(i)
            rs.Fields("Zm").Value = m_Zm(i)
            rs.Fields("Zp").Value = m_Zp(i)
            rs.Fields("Za").Value = m_Za(i)
            rs.Fields("Ascale").Value = m_Ascale(i)
            rs.Fields("Scalepsi").Value = m_Scalepsi(i)
            rs.Fields("Scalevg").Value = m_Alpha(i)
            rs.Fields("trap_air").Value = m_Trapair(i)
            rs.Update()
            ' In SaveAs mode each AddNew row stays current, so there is no need to move on.
            If Not SaveAs Then rs.MoveNext()
        Next i
        rs.Close()
    End Sub


    ''' <summary>
    ''' Replaces all arrays with the run's rows in Layer_no order, so array slot i holds the i-th
    ''' stored layer whatever its Layer_no value.
    ''' </summary>
    Sub LoadPhysicalParameters()
        Dim i As Short
        Dim rs, rsProperty As New ADODB.Recordset

        rs.Open("SELECT * FROM [Physical parameters] WHERE R_ID=" & m_MySimulation.RunID & " ORDER BY Layer_no", m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        rsProperty.Open("SELECT * FROM [Properties] WHERE R_ID=" & m_MySimulation.RunID & " ORDER BY Horiz_no", m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        ' The first pass only counts rows so the arrays can be sized before filling, and the
        ' recordset is then rewound.
        i = 0
        While Not rs.EOF
            i = i + 1
            rs.MoveNext()
        End While
        rs.MoveFirst()
        ' The Properties recordset is advanced in step with the layer rows, but none of its fields
        ' are read here.
        If Not rsProperty.EOF Then rsProperty.MoveFirst()
        RedimArrays(i)
        i = 0
        While Not rs.EOF
            i = i + 1
            m_PhysLayer(i) = rs.Fields("Layer_no").Value
            m_Xmpor(i) = rs.Fields("Xmpor").Value
            m_Tporv(i) = rs.Fields("Tporv").Value
            m_Wilt(i) = rs.Fields("Wilt").Value
            m_Gamma(i) = rs.Fields("Gamma").Value
            m_Resid(i) = rs.Fields("Resid").Value
            m_Cten(i) = rs.Fields("Cten").Value
            m_N(i) = rs.Fields("Zlamb").Value
            m_Ksatmin(i) = rs.Fields("Ksatmin").Value
            m_Ksm(i) = rs.Fields("Ksm").Value
            m_Zn(i) = rs.Fields("Zn").Value
            m_Zm(i) = rs.Fields("Zm").Value
            m_Zp(i) = rs.Fields("Zp").Value
            m_Za(i) = rs.Fields("Za").Value
            m_Ascale(i) = rs.Fields("Ascale").Value
            m_Scalepsi(i) = rs.Fields("Scalepsi").Value
            ' The column is read here as lowercase scalevg, while saving writes Scalevg.
            m_Alpha(i) = rs.Fields("scalevg").Value
            m_Trapair(i) = rs.Fields("trap_air").Value
            m_Stone(i) = 0
            rs.MoveNext()
            If Not rsProperty.EOF Then rsProperty.MoveNext()
        End While
        rs.Close()
        rsProperty.Close()
    End Sub

    ''' <summary>
    ''' ReDim without Preserve clears every array. The upper bound is i, which gives slots 0..i, and
    ''' i itself is not changed even though it is passed ByRef.
    ''' </summary>
    Sub RedimArrays(ByRef i As Short)
        ReDim m_PhysLayer(i)
        ReDim m_Xmpor(i)
        ReDim m_Tporv(i)
        ReDim m_Wilt(i)
        ReDim m_Gamma(i)
        ReDim m_Resid(i)
        ReDim m_Cten(i)
        ReDim m_Alpha(i)
        ReDim m_Ksm(i)
        ReDim m_Ksatmin(i)
        ReDim m_Zn(i)
        ReDim m_Zm(i)
        ReDim m_Za(i)
        ReDim m_Zp(i)
        ReDim m_Ascale(i)
        ReDim m_Scalepsi(i)
        ReDim m_Trapair(i)
        ReDim m_N(i)
        ReDim m_Stone(i)
    End Sub

    ''' <summary>
    ''' As the Default property, it lets callers write obj(i) to mean Stone(i).
    ''' </summary>
    Default Public Property [Stone](ByVal i As Integer) As Single
        Get
            [Stone] = m_Stone(i)
        End Get
        Set(ByVal Value As Single)
            m_Stone(i) = Value
        End Set
    End Property

    Public Property [Trapair](ByVal i As Integer) As Single
        Get
            [Trapair] = m_Trapair(i)
        End Get
        Set(ByVal Value As Single)
            m_Trapair(i) = Value
        End Set
    End Property

    Public Property [Scalepsi](ByVal i As Integer) As Single
        Get
            [Scalepsi] = m_Scalepsi(i)
        End Get
        Set(ByVal Value As Single)
            m_Scalepsi(i) = Value
        End Set
    End Property

    Public Property [ASCALE](ByVal i As Integer) As Single
        Get
            [ASCALE] = m_Ascale(i)
        End Get
        Set(ByVal Value As Single)
            m_Ascale(i) = Value
        End Set
    End Property

    Public Property [Zp](ByVal i As Integer) As Single
        Get
            [Zp] = m_Zp(i)
        End Get
        Set(ByVal Value As Single)
            m_Zp(i) = Value
        End Set
    End Property

    Public Property [Za](ByVal i As Integer) As Single
        Get
            [Za] = m_Za(i)
        End Get
        Set(ByVal Value As Single)
            m_Za(i) = Value
        End Set
    End Property

    Public Property [Zm](ByVal i As Integer) As Single
        Get
            [Zm] = m_Zm(i)
        End Get
        Set(ByVal Value As Single)
            m_Zm(i) = Value
        End Set
    End Property

    Public Property [ZN](ByVal i As Integer) As Single
        Get
            [ZN] = m_Zn(i)
        End Get
        Set(ByVal Value As Single)
            m_Zn(i) = Value
        End Set
    End Property

    Public Property [KSATMIN](ByVal i As Integer) As Single
        Get
            [KSATMIN] = m_Ksatmin(i)
        End Get
        Set(ByVal Value As Single)
            m_Ksatmin(i) = Value
        End Set
    End Property

    Public Property [KSM](ByVal i As Integer) As Single
        Get
            [KSM] = m_Ksm(i)
        End Get
        Set(ByVal Value As Single)
            m_Ksm(i) = Value
        End Set
    End Property

    Public Property [Cten](ByVal i As Integer) As Single
        Get
            [Cten] = m_Cten(i)
        End Get
        Set(ByVal Value As Single)
            m_Cten(i) = Value
        End Set
    End Property

    Public Property [Resid](ByVal i As Integer) As Single
        Get
            [Resid] = m_Resid(i)
        End Get
        Set(ByVal Value As Single)
            m_Resid(i) = Value
        End Set
    End Property

    Public Property [Gamma](ByVal i As Integer) As Single
        Get
            [Gamma] = m_Gamma(i)
        End Get
        Set(ByVal Value As Single)
            m_Gamma(i) = Value
        End Set
    End Property

    Public Property [WILT](ByVal i As Integer) As Single
        Get
            [WILT] = m_Wilt(i)
        End Get
        Set(ByVal Value As Single)
            m_Wilt(i) = Value
        End Set
    End Property

    Public Property [TPORV](ByVal i As Integer) As Single
        Get
            [TPORV] = m_Tporv(i)
        End Get
        Set(ByVal Value As Single)
            m_Tporv(i) = Value
        End Set
    End Property

    Public Property [XMPOR](ByVal i As Integer) As Single
        Get
            [XMPOR] = m_Xmpor(i)
        End Get
        Set(ByVal Value As Single)
            m_Xmpor(i) = Value
        End Set
    End Property

    ''' <summary>
    ''' This is the only indexed property typed Short, matching m_PhysLayer.
    ''' </summary>
    Public Property [PhysLayer](ByVal i As Integer) As Short
        Get
            [PhysLayer] = m_PhysLayer(i)
        End Get
        Set(ByVal Value As Short)
            m_PhysLayer(i) = Value
        End Set
    End Property

    ''' <summary>
    ''' Alpha is the value that is saved to and loaded from the Scalevg column.
    ''' </summary>
    Public Property [Alpha](ByVal i As Integer) As Single
        Get
            Return m_Alpha(i)
        End Get
        Set(ByVal value As Single)
            m_Alpha(i) = value
        End Set
    End Property

    ''' <summary>
    ''' N is the value that is saved to and loaded from the Zlamb column.
    ''' </summary>
    Public Property [N](ByVal i As Integer) As Single
        Get
            Return m_N(i)
        End Get
        Set(ByVal value As Single)
            m_N(i) = value
        End Set
    End Property

End Class
