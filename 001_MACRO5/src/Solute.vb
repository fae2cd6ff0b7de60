' Holds the solute parameters for one simulation run and moves them between memory and the run's
' database tables. CSoluteParameters keeps scalar values that mirror columns of the Solute table,
' plus a collection of per-horizon values that mirror rows of the Solute() table. Both tables are
' keyed by the RunID of the owning simulation. LoadSolute replaces the in-memory state from the
' database. SaveSolute either updates the run's rows or appends new ones, and the Set helpers push
' one value into every horizon. CTillage holds tillage settings and writes them into a recordset
' row that the caller has already positioned.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
''' <summary>
''' Needs the owning simulation from the constructor before any load, save or Set helper runs,
''' because those use its Connection, RunID and Horizons.
''' </summary>
<Serializable()> Public Class CSoluteParameters
	
	Private m_Diff As Single
	Public Property Diff() As Single
		Get
			Diff = m_Diff
		End Get
		Set(ByVal Value As Single)
			m_Diff = Value
		End Set
	End Property
	
	Private m_Dv As Single
	Public Property Dv() As Single
		Get
			Dv = m_Dv
		End Get
		Set(ByVal Value As Single)
			m_Dv = Value
		End Set
	End Property
	
	Private m_Pmax As Single
	Public Property Pmax() As Single
		Get
			Pmax = m_Pmax
		End Get
		Set(ByVal Value As Single)
			m_Pmax = Value
		End Set
	End Property
	
	Private m_Fstar As Single
	Public Property Fstar() As Single
		Get
			Fstar = m_Fstar
		End Get
		Set(ByVal Value As Single)
			m_Fstar = Value
		End Set
	End Property
	
	Private m_Zmix As Single
	Public Property Zmix() As Single
		Get
			Zmix = m_Zmix
		End Get
		Set(ByVal Value As Single)
			m_Zmix = Value
		End Set
	End Property
	
	Private m_Conc As Single
	Public Property Conc() As Single
		Get
			Conc = m_Conc
		End Get
		Set(ByVal Value As Single)
			m_Conc = Value
		End Set
	End Property
	
	Private m_Genkd As Single
	Public Property Genkd() As Single
		Get
			Genkd = m_Genkd
		End Get
		Set(ByVal Value As Single)
			m_Genkd = Value
		End Set
	End Property
	
	Private m_Vref As Single
	Public Property Vref() As Single
		Get
			Vref = m_Vref
		End Get
		Set(ByVal Value As Single)
			m_Vref = Value
		End Set
	End Property
	
	Private m_Settle As Single
	Public Property Settle() As Single
		Get
			Settle = m_Settle
		End Get
		Set(ByVal Value As Single)
			m_Settle = Value
		End Set
	End Property
	
	Private m_Filtermi As Single
	Public Property Filtermi() As Single
		Get
			Filtermi = m_Filtermi
		End Get
		Set(ByVal Value As Single)
			m_Filtermi = Value
		End Set
	End Property
	
	Private m_Refilter As Single
	Public Property Refilter() As Single
		Get
			Refilter = m_Refilter
		End Get
		Set(ByVal Value As Single)
			m_Refilter = Value
		End Set
	End Property
	
	Private m_Replen As Single
	Public Property Replen() As Single
		Get
			Replen = m_Replen
		End Get
		Set(ByVal Value As Single)
			m_Replen = Value
		End Set
	End Property
	
	Private m_Pf1 As Single
	Public Property Pf1() As Single
		Get
			Pf1 = m_Pf1
		End Get
		Set(ByVal Value As Single)
			m_Pf1 = Value
		End Set
	End Property
	
	Private m_Pf2 As Single
	Public Property Pf2() As Single
		Get
			Pf2 = m_Pf2
		End Get
		Set(ByVal Value As Single)
			m_Pf2 = Value
		End Set
	End Property
	
	Private m_frack As Single
	Public Property frack() As Single
		Get
			frack = m_frack
		End Get
		Set(ByVal Value As Single)
			m_frack = Value
		End Set
	End Property
	
	Private m_gravit As Single
	Public Property gravit() As Single
		Get
			gravit = m_gravit
		End Get
		Set(ByVal Value As Single)
			m_gravit = Value
		End Set
	End Property
	
	Private m_Fracmac As Single
	Public Property Fracmac() As Single
		Get
			Fracmac = m_Fracmac
		End Get
		Set(ByVal Value As Single)
			m_Fracmac = Value
		End Set
	End Property
	
	Private m_Candeg As Single
	Public Property Candeg() As Single
		Get
			Candeg = m_Candeg
		End Get
		Set(ByVal Value As Single)
			m_Candeg = Value
		End Set
	End Property
	
	Private m_Fext As Single
	Public Property Fext() As Single
		Get
			Fext = m_Fext
		End Get
		Set(ByVal Value As Single)
			m_Fext = Value
		End Set
	End Property
	
	Private m_Zkdpc As Single
	Public Property Zkdpc() As Single
		Get
			Zkdpc = m_Zkdpc
		End Get
		Set(ByVal Value As Single)
			m_Zkdpc = Value
		End Set
	End Property
	
	Private m_Expb As Single
	Public Property Expb() As Single
		Get
			Expb = m_Expb
		End Get
		Set(ByVal Value As Single)
			m_Expb = Value
		End Set
	End Property
	
	Private m_Tresp As Single
	Public Property Tresp() As Single
		Get
			Tresp = m_Tresp
		End Get
		Set(ByVal Value As Single)
			m_Tresp = Value
		End Set
	End Property
	
	Private m_Tref As Single
	Public Property Tref() As Single
		Get
			Tref = m_Tref
		End Get
		Set(ByVal Value As Single)
			m_Tref = Value
		End Set
	End Property
	
	Private m_FConvert As Single
	Public Property FConvert() As Single
		Get
			FConvert = m_FConvert
		End Get
		Set(ByVal Value As Single)
			m_FConvert = Value
		End Set
	End Property
	
	Private m_FracEq As Single
	Public Property FracEq() As Single
		Get
			FracEq = m_FracEq
		End Get
		Set(ByVal Value As Single)
			m_FracEq = Value
		End Set
	End Property
	
	Private m_SorpRate As Single
	Public Property SorpRate() As Single
		Get
			SorpRate = m_SorpRate
		End Get
		Set(ByVal Value As Single)
			m_SorpRate = Value
		End Set
	End Property
	
	Private m_Freund As Single
	Public Property Freund() As Single
		Get
			Freund = m_Freund
		End Get
		Set(ByVal Value As Single)
			m_Freund = Value
		End Set
	End Property
	
	Private m_FPPesticide As Boolean
	
	Private m_PesticideName As String
	''' <summary>
	''' Converts a half-life into the first-order rate ln2/dt50 and writes that same rate into all
	''' four degradation fields of every horizon. For example, dt50 = 10 gives about 0.0693. The
	''' division is floating-point, so a dt50 of zero produces infinity rather than raising an
	''' error.
	''' </summary>
	Public Sub SetDegradationRates(ByVal dt50 As Single)
		
		Dim i As Integer
		For i = 1 To m_SoluteHorizons.Count
			m_SoluteHorizons.Item(i).Degmal = CSng(0.69314718 / dt50)
			m_SoluteHorizons.Item(i).Degmas = CSng(0.69314718 / dt50)
			m_SoluteHorizons.Item(i).Degmil = CSng(0.69314718 / dt50)
			m_SoluteHorizons.Item(i).Degmis = CSng(0.69314718 / dt50)
		Next i
		
	End Sub
	
	''' <summary>
	''' Sets each horizon's Zkd to koc times that horizon's organic carbon percentage divided by
	''' 100, pairing solute horizon i with simulation horizon i by index. For example, koc = 100 and
	''' orgc = 2 give Zkd = 2. The simulation must therefore have at least as many horizons as this
	''' collection.
	''' </summary>
	Public Overridable Sub SetSorptionCoefficient(ByVal koc As Single)
		
		Dim i As Integer
		For i = 1 To m_SoluteHorizons.Count
			m_SoluteHorizons.Item(i).Zkd = koc * m_MySimulation.Properties.Horizons.Item(i).orgc / 100
		Next i
		
	End Sub
	
	''' <summary>
	''' Writes the same exponent to every horizon; the class-level Freund property is left
	''' unchanged.
	''' </summary>
	Public Overridable Sub SetFreundlichCoefficient(ByVal freund As Single)
		
		Dim i As Integer
		For i = 1 To m_SoluteHorizons.Count
			m_SoluteHorizons.Item(i).Freund = freund
		Next i
		
	End Sub
	
	Public Property Name() As String
		Get
			Name = m_PesticideName
		End Get
		Set(ByVal Value As String)
			m_PesticideName = Value
		End Set
	End Property
	
	''' <summary>
	''' Starts empty. Horizon i here corresponds to the i-th row read from Solute() and to
	''' simulation horizon i.
	''' </summary>
	Friend m_SoluteHorizons As New collSoluteHorizons
	Public Property SoluteHorizons() As collSoluteHorizons
		Get
			SoluteHorizons = m_SoluteHorizons
		End Get
		Set(ByVal Value As collSoluteHorizons)
			m_SoluteHorizons = Value
		End Set
	End Property
	
	
	''' <summary>
	''' Assigned only in the constructor and not replaceable afterwards, because the property is
	''' read-only.
	''' </summary>
	Friend m_MySimulation As CMACROSimulation
	Public ReadOnly Property MySimulation() As CMACROSimulation
		Get
			MySimulation = m_MySimulation
		End Get
	End Property
	
	Public Sub New(ByVal sim As CMACROSimulation)
		m_MySimulation = sim
	End Sub
	
	Private m_VapourPressure As Single
	Public Property VapourPressure() As Single
		Get
			VapourPressure = m_VapourPressure
		End Get
		Set(ByVal Value As Single)
			m_VapourPressure = Value
		End Set
	End Property
	
	Private m_VpTemp As Single
	Public Property VpTemp() As Single
		Get
			VpTemp = m_VpTemp
		End Get
		Set(ByVal Value As Single)
			m_VpTemp = Value
		End Set
	End Property
	
	Private m_MolMass As Single
	Public Property MolMass() As Single
		Get
			MolMass = m_MolMass
		End Get
		Set(ByVal Value As Single)
			m_MolMass = Value
		End Set
	End Property
	
	Private m_WaterSolubility As Single
	Public Property WaterSolubility() As Single
		Get
			WaterSolubility = m_WaterSolubility
		End Get
		Set(ByVal Value As Single)
			m_WaterSolubility = Value
		End Set
	End Property
	
	Private m_WsTemp As Single
	Public Property WsTemp() As Single
		Get
			WsTemp = m_WsTemp
		End Get
		Set(ByVal Value As Single)
			m_WsTemp = Value
		End Set
	End Property
	
	Private m_Koc As Single
	Public Property Koc() As Single
		Get
			Koc = m_Koc
		End Get
		Set(ByVal Value As Single)
			m_Koc = Value
		End Set
	End Property
	
	''' <summary>
	''' Reads the scalar fields from the row the recordset is positioned on after opening the Solute
	''' query for this RunID, so a matching row is expected to exist. It then rebuilds the horizon
	''' collection from the Solute() rows for the same run.
	''' </summary>
	Public Overridable Sub LoadSolute()
		
		Dim rs As New ADODB.Recordset
		
		rs.Open("SELECT * FROM Solute WHERE R_ID=" & CStr(m_MySimulation.RunID), m_MySimulation.Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
		
		Diff = rs.Fields("Diff").Value
		Dv = rs.Fields("Dv").Value
		Pmax = rs.Fields("Pmax").Value
		Fstar = rs.Fields("Fstar").Value
		Zmix = rs.Fields("Zmix").Value
		Conc = rs.Fields("Conc").Value
		Genkd = rs.Fields("Genkd").Value
		Vref = rs.Fields("Vref").Value
		Settle = rs.Fields("Settle").Value
		Filtermi = rs.Fields("Filtermi").Value
		Refilter = rs.Fields("Refilter").Value
		Replen = rs.Fields("Replen").Value
		Pf1 = rs.Fields("Pf1").Value
		Pf2 = rs.Fields("Pf2").Value
		frack = rs.Fields("frack").Value
		gravit = rs.Fields("gravit").Value
		Fracmac = rs.Fields("Fracmac").Value
		Candeg = rs.Fields("Candeg").Value
		Fext = rs.Fields("Fext").Value
		Zkdpc = rs.Fields("Zkdpc").Value
		Expb = rs.Fields("Expb").Value
		Tresp = rs.Fields("Tresp").Value
		Tref = rs.Fields("Tref").Value
		FConvert = rs.Fields("FConvert").Value
		FracEq = rs.Fields("frac_eq").Value
		SorpRate = rs.Fields("sorp_rate").Value
		
		' If reading the "Pesticide name" column raises an error, execution jumps to AfterName and
		' the current Name is kept.
		On Error GoTo AfterName
		' A database Null name is replaced with the fixed default name instead of being assigned.
		If Not VB.IsDBNull(rs.Fields("Pesticide name").Value) Then
			Name = rs.Fields("Pesticide name").Value
		Else
			Name = "cyhalothrin"
		End If
AfterName: 
		' The scalar Freund value is not read from the Solute table; it is always reset to 1 here.
		' Per-horizon exponents come from the Solute() rows below.
		Freund = 1
		
		rs.Close()
		rs.Open("SELECT * FROM [Solute()] WHERE R_ID=" & CStr(m_MySimulation.RunID), m_MySimulation.Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
		Dim i, j As Short
		
		' Removing item 1 Count times empties the collection, because the For bound is evaluated
		' once before the removals shrink it.
		For j = 1 To m_SoluteHorizons.Count
			m_SoluteHorizons.Remove(1)
		Next j
		
		' Each row becomes the next horizon, so horizon numbering follows the order in which the
		' rows are returned. The empty last argument is passed as the key.
		Do While Not rs.EOF
			With m_SoluteHorizons
				.Add(rs.Fields("Fmobile").Value, rs.Fields("Aexc").Value, rs.Fields("Psexc").Value, rs.Fields("Alpha").Value, rs.Fields("Freund").Value, rs.Fields("Zkd").Value, rs.Fields("Degmil").Value, rs.Fields("Degmal").Value, rs.Fields("Degmis").Value, rs.Fields("Degmas").Value, "")
			End With
			
			rs.MoveNext()
		Loop 
		rs.Close()
		
	End Sub
	
	''' <summary>
	''' When SaveAs is true, the scalars and every horizon are appended as new rows under the
	''' current RunID. When it is false, the run's existing rows are overwritten in place. SaveAs is
	''' only read, even though it is passed ByRef.
	''' </summary>
	Public Overridable Sub SaveSolute(ByRef SaveAs As Boolean)

		Dim rs As New ADODB.Recordset

        If SaveAs Then
            rs.Open("select * from [Solute]", m_MySimulation.Connection, _
                 ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            ' In SaveAs mode the query is unfiltered, so AddNew creates a fresh row rather than
            ' reusing one from another run.
            rs.AddNew()
        Else
            rs.Open("select * from [Solute] where R_ID=" & _
                    CStr(m_MySimulation.RunID), m_MySimulation.Connection, _
             CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            rs.MoveFirst()
        End If

        ' R_ID is written in both modes so that an appended row is tied to the current run.
        rs.Fields("R_ID").Value = m_MySimulation.RunID
        rs.Fields("Diff").Value = m_Diff
        rs.Fields("Dv").Value = m_Dv
        rs.Fields("Pmax").Value = m_Pmax
        rs.Fields("Fstar").Value = m_Fstar
        rs.Fields("Zmix").Value = m_Zmix
        rs.Fields("Conc").Value = m_Conc
        rs.Fields("Genkd").Value = m_Genkd
        rs.Fields("Vref").Value = m_Vref
        rs.Fields("Settle").Value = m_Settle
        rs.Fields("Filtermi").Value = m_Filtermi
        rs.Fields("Refilter").Value = m_Refilter
        rs.Fields("Replen").Value = m_Replen
        rs.Fields("Pf1").Value = m_Pf1
        rs.Fields("Pf2").Value = m_Pf2
        rs.Fields("frack").Value = m_frack
        rs.Fields("gravit").Value = m_gravit
        rs.Fields("sorp_rate").Value = m_SorpRate
        rs.Fields("frac_eq").Value = m_FracEq
        rs.Fields("Fracmac").Value = m_Fracmac
        rs.Fields("Candeg").Value = m_Candeg
        rs.Fields("Fext").Value = m_Fext
        rs.Fields("Zkdpc").Value = m_Zkdpc
        rs.Fields("Expb").Value = m_Expb
        rs.Fields("Tresp").Value = m_Tresp
        rs.Fields("Tref").Value = m_Tref
        rs.Fields("FConvert").Value = m_FConvert
        rs.Update()
		rs.Close()
		
		' The horizon rows are saved after the scalar row, reusing the same recordset object.
		If SaveAs Then
            rs.Open("select * from [Solute()]", _
                         m_MySimulation.Connection, _
                         ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

		Else
			rs.Open("select * from [Solute()] where R_ID=" & _
                    CStr(m_MySimulation.RunID), m_MySimulation.Connection, _
                    CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
			If Not rs.EOF Then rs.MoveFirst()
		End If
		
		Dim nr, i, NoRecords As Short
		NoRecords = NumberOfRecords(rs)
		' Only in update mode are surplus stored rows deleted from the end. For example, 5 stored
		' rows and 3 horizons give nr = 2, so the last row is deleted twice. In SaveAs mode the
		' recordset spans every run, so nothing is trimmed there.
		If NoRecords > m_SoluteHorizons.Count And Not SaveAs Then
			rs.MoveLast()
			nr = NoRecords - m_SoluteHorizons.Count
			For i = 1 To nr
				rs.Delete(ADODB.AffectEnum.adAffectCurrent)
				rs.MoveLast()
			Next i
		End If
		
		If Not rs.EOF Then rs.MoveFirst()
		' Recounted after the deletions so that the loop below knows how many existing rows it can
		' overwrite.
		NoRecords = NumberOfRecords(rs)
		For i = 1 To m_SoluteHorizons.Count
			' In SaveAs mode every horizon gets a new row. In update mode existing rows are
			' overwritten in order, and only horizons past the stored count get new rows. For
			' example, with 2 stored rows and 4 horizons, horizons 1 and 2 overwrite and horizons
			' 3 and 4 are added.
			If SaveAs Or (i > NoRecords) Then
				rs.AddNew()
			End If
			' Hands the horizon the recordset positioned on its row, together with the run ID and
			' its 1-based position i.
			m_SoluteHorizons.Item(i).Save(rs, m_MySimulation.RunID, i)
			' Advancing happens only in update mode, moving to the next existing row. Once past
			' the end, the AddNew above supplies the row instead.
			If Not (SaveAs) Then
				rs.MoveNext()
			End If
		Next i
		rs.Close()
		
	End Sub
End Class
''' <summary>
''' Tillage settings for a run. Unlike the solute class, this class does not open its own recordset.
''' </summary>
<Serializable()> Public Class CTillage
	
	Private mvarTillDay As Short '  local copy
	Private mvarTillInt As Single '  local copy
	Private mvarTillLay As Short '  local copy
	Private mvarTAscale As Single '  local copy
	Private mvarTillCons As Single
	''' <summary>
	''' Writes into whichever row the caller has positioned or created with AddNew, then commits it
	''' with Update. The id argument is stored as R_ID; id and rs are only read, even though both
	''' are passed ByRef.
	''' </summary>
	Public Sub Save(ByRef rs As ADODB.Recordset, ByRef id As Short)
		rs.Fields("R_ID").Value = id
		rs.Fields("till_day").Value = mvarTillDay
		rs.Fields("till_int").Value = mvarTillInt
		rs.Fields("till_lay").Value = mvarTillLay
		rs.Fields("t_ascale").Value = mvarTAscale
		rs.Fields("TillCons").Value = mvarTillCons
		rs.Update()
	End Sub
	Public Property TillCons() As Single
		Get
			TillCons = mvarTillCons
		End Get
		Set(ByVal Value As Single)
			mvarTillCons = Value
		End Set
	End Property
	Public Property TAscale() As Single
		Get
			TAscale = mvarTAscale
		End Get
		Set(ByVal Value As Single)
			mvarTAscale = Value
		End Set
	End Property
	Public Property TillLay() As Short
		Get
			TillLay = mvarTillLay
		End Get
		Set(ByVal Value As Short)
			mvarTillLay = Value
		End Set
	End Property
	Public Property TillInt() As Single
		Get
			TillInt = mvarTillInt
		End Get
		Set(ByVal Value As Single)
			mvarTillInt = Value
		End Set
	End Property
	Public Property TillDay() As Short
		Get
			TillDay = mvarTillDay
		End Get
		Set(ByVal Value As Short)
			mvarTillDay = Value
		End Set
	End Property
End Class
