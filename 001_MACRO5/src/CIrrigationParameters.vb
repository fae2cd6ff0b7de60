' Holds a run's irrigation settings and its irrigation events, which are grouped into years inside
' IrrigationYears. SaveIrrigation replaces the run's summary row in Irrigation and its event rows
' in [Irrigation()]. LoadIrrigation rebuilds the year collection from those tables. Both depend on
' m_MySimulation for RunID and Connection, so the constructor taking the simulation must be used.
Option Strict Off
Option Explicit On
Option Compare Binary
''' <summary>
''' Nirr and ApplicationMethod are kept only in memory: neither save nor load touches them.
''' </summary>
<Serializable()> Public Class CIrrigationParameters
    Private mvarIrryears As Short
    Private mvarNirr As Short
    Private mvarCritdef As Single
    Private mvarIrrsame As Boolean
    Private mvarIrrigationYears As collIrrigationYears
    Private m_MySimulation As CMACROSimulation
    Private m_AppMethod As String
    Public Property ApplicationMethod() As String
        Get
            ApplicationMethod = m_AppMethod
        End Get
        Set(ByVal Value As String)
            m_AppMethod = Value
        End Set
    End Property
    Public Sub New(ByVal sim As CMACROSimulation)
        mvarIrrigationYears = New collIrrigationYears
        m_MySimulation = sim
    End Sub
    Public Property IrrigationYears() As collIrrigationYears
        Get
            IrrigationYears = mvarIrrigationYears
        End Get
        Set(ByVal Value As collIrrigationYears)
            mvarIrrigationYears = Value
        End Set
    End Property

    Public Property Irrsame() As Boolean

        Get

            Irrsame = mvarIrrsame

        End Get

        Set(ByVal Value As Boolean)

            mvarIrrsame = Value

        End Set

    End Property

    Public Property Critdef() As Single
        Get
            Critdef = mvarCritdef
        End Get
        Set(ByVal Value As Single)
            mvarCritdef = Value
        End Set
    End Property

    Public Property Nirr() As Short

        Get

            Nirr = mvarNirr

        End Get

        Set(ByVal Value As Short)

            mvarNirr = Value

        End Set

    End Property

    Public Property Irryears() As Short

        Get

            Irryears = mvarIrryears

        End Get

        Set(ByVal Value As Short)

            mvarIrryears = Value

        End Set

    End Property

    ''' <summary>
    ''' Deletes before inserting, so saving twice leaves one summary row and one set of event rows
    ''' for the run.
    ''' </summary>
    Public Overridable Sub SaveIrrigation()
        Dim rs As ADODB.Recordset
        Dim i As Short
        Dim year As Short
        Dim nyears As Short
        Dim nirrigations As Short
        rs = New ADODB.Recordset
        rs.Open("SELECT * FROM Irrigation WHERE R_ID=" & CStr(m_MySimulation.RunID), m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        ' Only the first matching summary row is deleted. One summary row per run is assumed.
        If Not rs.EOF Then
            rs.Delete()
            rs.Close()
        Else
            rs.Close()
        End If

        'Open the recordset via the sql statement
        rs.Open("SELECT * FROM [Irrigation()] WHERE R_ID=" & CStr(m_MySimulation.RunID), m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        Do Until rs.EOF
            rs.Delete()
            rs.MoveNext()
        Loop
        rs.Close()

        'Open the recordsets to add the records
        rs.Open("SELECT * FROM Irrigation", m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        rs.AddNew()
        rs.Fields("R_ID").Value = m_MySimulation.RunID
        rs.Fields("critdef").Value = mvarCritdef
        ' IRRYEARS is taken from Irryears, not from the collection's Count. LoadIrrigation reads
        ' back only that many years, so the two must agree.
        rs.Fields("IRRYEARS").Value = mvarIrryears
        ' Irrsame is not saved: the column is always set to 0.
        rs.Fields("IRRSAME").Value = 0
        ' NIRR is the event count of the first year, 0 without years.
        rs.Fields("NIRR").Value = If(mvarIrrigationYears.Count() > 0, mvarIrrigationYears.Item(1).Irrigations.Count(), 0)

        rs.Update()
        rs.Close()

        nyears = mvarIrrigationYears.Count()

        ' This recordset is unfiltered because it is opened only to add rows.
        rs.Open("SELECT * FROM [Irrigation()]", m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        ' Each event row takes its irryear from its own IrrYear, not from the year's position.
        ' LoadIrrigation finds events by IRRYEAR = 1..IRRYEARS, so the two must match for a round
        ' trip.
        For year = 1 To nyears 'Save an Irrigation Year
            nirrigations = mvarIrrigationYears.Item(year).Irrigations.Count()
            For i = 1 To nirrigations 'Save each irrigation in each year
                rs.AddNew()
                ' AddNew creates the blank row, and CIrrigation.Save fills it and calls Update on
                ' it.
                mvarIrrigationYears.Item(year).Irrigations(i).Save(rs, m_MySimulation.RunID)
            Next i
        Next year
        rs.Close()


    End Sub

    ''' <summary>
    ''' Replaces IrrigationYears with a new collection, so any years held before the call are
    ''' dropped. Critdef, Irrsame and Irryears come from the first summary row for the run.
    ''' </summary>
    Public Overridable Sub LoadIrrigation()
        Dim rs As ADODB.Recordset
        Dim year As Short
        Dim irrigationYear As CIrrigationYear
        rs = New ADODB.Recordset
        rs.Open("SELECT * FROM [Irrigation] where R_ID=" & CStr(m_MySimulation.RunID), m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        mvarCritdef = rs.Fields("Critdef").Value
        mvarIrrsame = rs.Fields("irrsame").Value
        mvarIrryears = rs.Fields("IRRYEARS").Value
        mvarIrrigationYears = New collIrrigationYears
        rs.Close()

        ' Runs one query per year. With IRRYEARS = 2 it loads the events with IRRYEAR = 1 and then
        ' IRRYEAR = 2. Event rows whose IRRYEAR is outside 1 to IRRYEARS are never loaded. A year
        ' with no rows keeps an empty collection.
        For year = 1 To mvarIrryears
            irrigationYear = mvarIrrigationYears.Add("")
            irrigationYear.Irrigations = New collIrrigations
            'Open the recordset via the sql statement
            rs.Open("SELECT * FROM [Irrigation()] WHERE R_ID=" & CStr(m_MySimulation.RunID) & " AND IRRYEAR=" & CStr(year) & " ORDER BY Irrig_no", m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If Not rs.EOF Then
                rs.MoveFirst()
            End If
            Do Until rs.EOF
                irrigationYear.Irrigations.Add(rs.Fields("Irrig_no").Value, rs.Fields("IRRDAY").Value, rs.Fields("AMIR").Value, rs.Fields("IRRSTART").Value, rs.Fields("IRREND").Value, rs.Fields("ZFINT").Value, rs.Fields("CONCI").Value, rs.Fields("IRRYEAR").Value, "")
                rs.MoveNext()
            Loop 'Close recordsets
            rs.Close()
        Next year
    End Sub

End Class
