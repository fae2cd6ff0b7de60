' Holds one simulation run's tillage and surface-sealing parameters and moves them to and from the
' run's database through ADODB. Scalar settings are stored in the run's row of the Site table.
' Individual tillage events are stored in the [Site()] table, one row per event keyed by R_ID, and
' kept in memory in the tillage collection. SaveTillage writes the event rows first and then
' updates the Site row. LoadTillage reads the Site row and then rebuilds the collection from the
' event rows.
Imports ADODB
<Serializable()>
Public Class CTillageParameters
    Private mvarMacpCh As Single
    Public Property MacpCh() As Single
        Get
            MacpCh = mvarMacpCh
        End Get
        Set(ByVal Value As Single)
            mvarMacpCh = Value
        End Set
    End Property


    Private mvarMacdCh As Single
    Public Property MacdCh() As Single
        Get
            MacdCh = mvarMacdCh
        End Get
        Set(ByVal Value As Single)
            mvarMacdCh = Value
        End Set
    End Property
    Private mvarHalfRain As Single
    Public Property HalfRain() As Single
        Get
            Return mvarHalfRain
        End Get
        Set(ByVal Value As Single)
            mvarHalfRain = Value
        End Set
    End Property


    Private mvarHalfCrus As Single
    Public Property HalfCrus() As Single
        Get
            Return mvarHalfCrus
        End Get
        Set(ByVal Value As Single)
            mvarHalfCrus = Value
        End Set
    End Property


    Private mvarCrustSta As Single
    Public Property CrustSta() As Single
        Get
            Return mvarCrustSta
        End Get
        Set(ByVal Value As Single)
            mvarCrustSta = Value
        End Set
    End Property


    Private mvarKsmTille As Single
    Public Property KsmTille() As Single
        Get
            Return mvarKsmTille
        End Get
        Set(ByVal Value As Single)
            mvarKsmTille = Value
        End Set
    End Property


    Private mvarDummy As Single
    Public Property Dummy() As Single
        Get
            Return mvarDummy
        End Get
        Set(ByVal Value As Single)
            mvarDummy = Value
        End Set
    End Property

    ''' <summary>
    ''' Held as a Single although it counts events; SaveTillage compares it with the stored row
    ''' count to decide how many event rows to delete.
    ''' </summary>
    Private mvarNTill As Single
    Public Property NTill() As Single
        Get
            Return mvarNTill
        End Get
        Set(ByVal Value As Single)
            mvarNTill = Value
        End Set
    End Property


    ''' <summary>
    ''' Created along with the object, so SaveTillage and LoadTillage can use Count and Remove
    ''' before anything has been loaded.
    ''' </summary>
    Private mvarTillageData As New collTillage
    Public Property TillageData() As collTillage
        Get
            Return mvarTillageData
        End Get
        Set(ByVal Value As collTillage)
            mvarTillageData = Value
        End Set
    End Property


    Private mvarGammaTill As Single
    Public Property GammaTill() As Single
        Get
            Return mvarGammaTill
        End Get
        Set(ByVal Value As Single)
            mvarGammaTill = Value
        End Set
    End Property

    Private mvarGammaSeal As Single
    Public Property GammaSeal() As Single
        Get
            Return mvarGammaSeal
        End Get
        Set(ByVal Value As Single)
            mvarGammaSeal = Value
        End Set
    End Property

    Private mvarKsmSeal As Single
    Public Property KsmSeal() As Single
        Get
            Return mvarKsmSeal
        End Get
        Set(ByVal Value As Single)
            mvarKsmSeal = Value
        End Set
    End Property

    Private mvarXmporSeal As Single
    Public Property XmporSeal() As Single
        Get
            Return mvarXmporSeal
        End Get
        Set(ByVal Value As Single)
            mvarXmporSeal = Value
        End Set
    End Property

    Private mvarZnSeal As Single
    Public Property ZnSeal() As Single
        Get
            Return mvarZnSeal
        End Get
        Set(ByVal Value As Single)
            mvarZnSeal = Value
        End Set
    End Property

    ''' <summary>
    ''' The owning simulation; its Connection and RunID scope every query in SaveTillage and
    ''' LoadTillage.
    ''' </summary>
    Private m_MySimulation As CMACROSimulation

    ''' <summary>
    ''' The simulation must be supplied here, because both save and load read its connection and run
    ''' ID on every call.
    ''' </summary>
    Sub New(ByVal sim As CMACROSimulation)
        m_MySimulation = sim
    End Sub

    ''' <summary>
    ''' If the run has no event rows SaveAs is set True here; it is ByVal, so the caller's SaveAs,
    ''' which SaveOutput takes next, is left as it was.
    ''' </summary>
    Public Sub SaveTillage(ByVal SaveAs As Boolean)
        Dim I As Short
        Dim J As Short
        Dim Records As ADODB.Recordset = New ADODB.Recordset
        ' With SaveAs the query has no R_ID filter, so the count taken next covers the whole
        ' table, no rows are trimmed or overwritten, and every event is appended.
        If SaveAs Then
            Records.Open("select * from [Site()]", m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        Else
            Records.Open("select * from [Site()] where R_ID=" + CStr(m_MySimulation.RunID), m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic) ' Find first record for this run
            If Not Records.EOF Then Records.MoveFirst()
        End If

        J = NumberOfRecords(Records)
        ' When updating in place, rows beyond NTill are deleted from the end; for example, 5
        ' stored rows with NTill 3 removes the last 2. J is a Short and NTill a Single, so CShort
        ' rounds the difference.
        If J > mvarNTill And Not SaveAs Then
            Records.MoveLast()
            For I = 1 To CShort(J - NTill)
                Records.Delete(ADODB.AffectEnum.adAffectCurrent) ' Remove extra records
                Records.MoveLast()
            Next I
        End If

        If NumberOfRecords(Records) = 0 Then
            SaveAs = True
        Else
            Records.MoveFirst()
        End If

        ' The rows are recounted after the trim. When updating, events 1..J overwrite the existing
        ' rows in order and later events are appended; for example, 3 rows and 5 events give 3
        ' overwrites and 2 AddNew calls.
        J = NumberOfRecords(Records)
        For I = 1 To CShort(mvarTillageData.Count)
            If SaveAs Or I > J Then
                Records.AddNew() ' Add or Save the record
            End If
            ' Each event writes its own fields into the current row, tagged with this run's ID.
            TillageData.Item(I).Save(Records, m_MySimulation.RunID)
            If Not SaveAs Then
                Records.MoveNext()
            End If
        Next I
        Records.Close()
        ' SaveSite has already written this run's Site row, on both paths.
        Records.Open("select * from [Site] where R_ID=" + CStr(m_MySimulation.RunID), m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic) ' Find first record for this run
        ' Only the first Site row for the run receives the scalar tillage and sealing parameters.
        Records.MoveFirst()

        With Records
            .Fields("macptill").Value = MacpCh
            .Fields("macdtill").Value = MacdCh
            .Fields("HalfRain").Value = HalfRain
            .Fields("HalfCrus").Value = HalfCrus
            .Fields("CrustSta").Value = CrustSta
            .Fields("KsmTille").Value = KsmTille
            .Fields("Dummy").Value = Dummy
            .Fields("NTill").Value = NTill

            .Fields("ksmseal").Value = mvarKsmSeal
            .Fields("xmporseal").Value = mvarXmporSeal
            .Fields("znseal").Value = mvarZnSeal
            .Fields("gammaseal").Value = mvarGammaSeal
            .Fields("gammatill").Value = mvarGammaTill
            .Update()
            .Close()
        End With
    End Sub

    ''' <summary>
    ''' Reads the scalar parameters from the run's first Site row, then replaces the in-memory event
    ''' list with the run's [Site()] rows in recordset order.
    ''' </summary>
    Public Sub LoadTillage()
        Dim I, J As Short
        Dim Records As ADODB.Recordset = New ADODB.Recordset
        Records.Open("select * from Site where R_ID=" + CStr(m_MySimulation.RunID), m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic) ' Find first record for this run
        Records.MoveFirst()
        mvarMacpCh = CSng(Records.Fields("macptill").Value)
        mvarMacdCh = CSng(Records.Fields("MACDTILL").Value)
        mvarHalfRain = CSng(Records.Fields("halfrain").Value)
        mvarHalfCrus = CSng(Records.Fields("halfcrus").Value)
        mvarCrustSta = CSng(Records.Fields("cruststa").Value)
        mvarKsmTille = CSng(Records.Fields("ksmtille").Value)
        mvarDummy = CSng(Records.Fields("dummy").Value)
        mvarNTill = CSng(Records.Fields("NTILL").Value)

        mvarKsmSeal = CSng(Records.Fields("ksmseal").Value)
        mvarXmporSeal = CSng(Records.Fields("xmporseal").Value)
        mvarZnSeal = CSng(Records.Fields("znseal").Value)
        mvarGammaSeal = CSng(Records.Fields("gammaseal").Value)
        mvarGammaTill = CSng(Records.Fields("gammatill").Value)
        Records.Close()

        ' Removing index 1 Count times empties the collection, because the remaining items shift
        ' down after each removal.
        J = CShort(mvarTillageData.Count)
        For I = 1 To J
            mvarTillageData.Remove(1)
        Next I

        Records.Open("select * from [Site()] where R_ID=" + CStr(m_MySimulation.RunID), m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic) ' Find first record for tillage()
        ' With no event rows for this run, the collection is left empty.
        If Not Records.EOF Then
            Records.MoveFirst()
            While Not Records.EOF
                ' The till_day, till_int, till_lay, t_ascale and TillCons columns form one event;
                ' the last argument is an empty string.
                mvarTillageData.Add(Records.Fields("till_day").Value, Records.Fields("till_int").Value, Records.Fields("till_lay").Value, Records.Fields("t_ascale").Value, Records.Fields("TillCons").Value, "")
                Records.MoveNext()
            End While
        End If
        Records.Close()
    End Sub
End Class
