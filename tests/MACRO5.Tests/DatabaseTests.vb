Imports System.IO
Imports MACRO5
Imports Mono.Data.Sqlite
Imports Xunit

' Save, Load and Delete of a run through the ADODB stand-in. Each test gets a fresh database file
' made from the shipped schema (001_MACRO5/src/MACRO5.sql) and fills it from tests/sample.par.
Public Class DatabaseTests
    ''' <summary>
    ''' Folder holds MACRO5.sql, sample.par, the per-test databases and the temporary .par files
    ''' written by Text.
    ''' </summary>
    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Tables lists every table whose rows carry R_ID. It is used to count one run's rows before
    ''' and after Save and Delete, and Array.IndexOf looks up positions in it, so its order must
    ''' match the counts taken from it.
    ''' </summary>
    Private Shared ReadOnly Tables() As String = {"Run_ID", "Set-up", "General", "Options", "Properties", "soil profile", "Physical parameters", "Crop", "Irrigation", "Irrigation()", "IB conditions", "IB conditions()", "Site", "Site()", "Solute", "Solute()", "Chapar", "Output", "Output()"}
    ''' <summary>
    ''' The GUID makes the file name unique per test instance. xUnit creates a new class instance
    ''' for each test, so no two tests share a database.
    ''' </summary>
    Private ReadOnly m_file As String = Path.Combine(Folder, "runs_" & Guid.NewGuid().ToString("N") & ".db")
    Private ReadOnly m_cn As New ADODB.Connection

    ''' <summary>
    ''' The order matters: Query creates the database file and its schema through its own
    ''' connection, and only then is m_cn opened on the filled file.
    ''' </summary>
    Public Sub New()
        ' The whole schema script runs as one command; the id 0 and the returned value are not
        ' used.
        Query(File.ReadAllText(Path.Combine(Folder, "MACRO5.sql")), 0)
        m_cn.Open("Data Source=" & m_file)
    End Sub

    Private Function Query(ByVal sql As String, ByVal id As Short) As Long
        Using db As New SqliteConnection("Data Source=" & m_file)
            db.Open()
            Using cmd As New SqliteCommand(sql, db)
                cmd.Parameters.AddWithValue("@id", id)
                Return CLng(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Private Function Rows(ByVal table As String, ByVal id As Short) As Long
        ' Brackets are needed because table names such as "soil profile" and "Output()" contain
        ' spaces and parentheses.
        Return Query("SELECT COUNT(*) FROM [" & table & "] WHERE R_ID=@id", id)
    End Function

    Private Function Sample() As CMACROSimulation
        ' The sample is read with no connection, and m_cn is attached afterwards so that Save and
        ' Delete can use it.
        Dim sim As New CMACROSimulation(Nothing)
        sim.LoadFromParameterFile(Path.Combine(Folder, "sample.par"))
        sim.Connection = m_cn
        Return sim
    End Function

    Private Function LoadRun(ByVal id As Short, Optional ByVal sim As CMACROSimulation = Nothing) As CMACROSimulation
        ' When a simulation is passed in, Load writes over its existing values. This lets a test
        ' prove that changed values come from the database and not from the object.
        If sim Is Nothing Then sim = New CMACROSimulation(m_cn)
        sim.RunID = id
        Assert.True(sim.Load())
        Return sim
    End Function

    ''' <summary>
    ''' The parameter file text less the rows the database does not keep: STONE and KOC have no
    ''' column, and Load names OUTPUTFILE after the RunID.
    ''' </summary>
    Private Shared Function Text(ByVal sim As CMACROSimulation) As String
        ' A GUID file name keeps the two sides of one comparison from overwriting each other.
        Dim file As String = Path.Combine(Folder, Guid.NewGuid().ToString("N") & ".par")
        sim.SaveToParameterFile(file)
        Return String.Join(vbLf, IO.File.ReadAllLines(file).Where(Function(l) Not (l.StartsWith("STONE") OrElse l.StartsWith("KOC") OrElse l.StartsWith("OUTPUTFILE"))))
    End Function

    <Fact>
    Public Sub SavedAsNewRunLoadsBackWithTheSameValues()
        Dim sim As CMACROSimulation = Sample()
        With sim.CropParameters.Crops(2)
            .Ncrop = 2 : .Idstart2 = 250 : .Idmax2 = 270 : .Iharv2 = 290 : .Zdatemin2 = 280
        End With
        sim.SoluteParameters.SoluteHorizons(1).alpha = 0.2
        ' With True, Save stores a new run and returns its id. The next line checks that the same
        ' id was set on sim.
        Dim id As Short = sim.Save(m_cn, 1, True)
        Assert.Equal(id, sim.RunID)
        Dim back As CMACROSimulation = LoadRun(id)
        Assert.Equal(Text(sim), Text(back))
        ' Compares the 20 values indexed on Properties, one per layer of the sample.
        Assert.Equal(Enumerable.Range(0, 20).Select(Function(k) sim.Properties(k)), Enumerable.Range(0, 20).Select(Function(k) back.Properties(k)))
        Assert.Equal({New Date(2001, 1, 1), New Date(2003, 12, 31)}, {back.Setup.StartDate, back.Setup.EndDate})
        Assert.Equal(2, back.Irrigation.IrrigationYears(2).Irrigations(2).IrrYear)
        Assert.Equal(1.1F, back.TillageParameters.GammaTill)
        Assert.Equal(14, back.Outputs.GetOutput("TEMP").OutputLayers(2).OutputID)
        Assert.Equal(1, back.Options.sw_tiledrain)
        Assert.Equal({0.2F, 0.9F}, {back.SoluteParameters.SoluteHorizons(1).alpha, back.SoluteParameters.SoluteHorizons(1).Freund})
    End Sub

    <Fact>
    Public Sub RunsMissingRowsOfAPartSaveOverAndLoad()
        ' The first saved run only occupies an id; the rows deleted below belong to the second
        ' run.
        Sample().Save(m_cn, 1, True)
        Dim sim As CMACROSimulation = Sample()
        Dim id As Short = sim.Save(m_cn, 1, True)
        ' Saved over without the rows of the lists and layers, and without irrigation years.
        For Each t As String In {"Crop", "Site()", "Physical parameters", "Properties", "soil profile", "Solute()"}
            ' Removing these rows means the next Save over the run must insert them again rather
            ' than only update existing rows.
            Query("DELETE FROM [" & t & "] WHERE R_ID=@id", id)
        Next
        sim.Irrigation.IrrigationYears = New collIrrigationYears
        sim.Irrigation.Irryears = 0
        ' With False, Save writes over the run with sim.RunID.
        sim.Save(m_cn, 1, False)
        ' Two rows for each two-item list and horizon, and 20 soil profile rows, one per layer.
        Assert.Equal({2L, 2L, 2L, 2L, 20L, 2L}, {Rows("Crop", id), Rows("Site()", id), Rows("Physical parameters", id), Rows("Properties", id), Rows("soil profile", id), Rows("Solute()", id)})

        ' Loaded without layer rows of the initial conditions, without the second horizon, without
        ' rows of two outputs that run 1 lists, and with two unreadable crop rows.
        For Each sql As String In {"DELETE FROM [IB conditions()] WHERE R_ID=@id", "DELETE FROM Properties WHERE R_ID=@id AND horiz_no=2",
                                   "DELETE FROM [soil profile] WHERE R_ID=@id AND Layer_no>15", "DELETE FROM [Output] WHERE R_ID=@id AND Var='RAIN'",
                                   "DELETE FROM [Output()] WHERE R_ID=@id AND Var='THETA'", "UPDATE Crop SET Rootmax=NULL WHERE R_ID=@id"}
            ' Each statement removes or nulls data that Load must get past; LoadRun still asserts
            ' that Load returns True.
            Query(sql, id)
        Next
        Dim back As CMACROSimulation = LoadRun(id)
        ' Irrigation years were saved as none, and deleting horizon 2 leaves a single horizon.
        Assert.Equal({0, 1}, {back.Irrigation.IrrigationYears.Count, back.Properties.Horizons.Count})
    End Sub

    <Fact>
    Public Sub SavedOverTheRunKeepsTheChangesWithoutDuplicatingRows()
        Dim sim As CMACROSimulation = Sample()
        Dim id As Short = sim.Save(m_cn, 1, True)
        ' Row counts per table are taken right after the first save, to compare with the counts
        ' after saving over.
        Dim before() As Long = Tables.Select(Function(t) Rows(t, id)).ToArray()
        sim.SiteParameters.Albedo = 0.3
        sim.Properties.Horizons(2).clay = 40
        sim.CropParameters.Crops.Remove(2)
        sim.Irrigation.IrrigationYears(2).Irrigations(1).Amir = 11
        sim.TillageParameters.TillageData.Remove(2)
        sim.TillageParameters.TillageData.Remove(1)
        ' NTill is reset to match the removal of both tillage events.
        sim.TillageParameters.NTill = 0
        sim.Outputs.GetOutput("THETA").OutputLayers(2).Selected = -1
        sim.Setup.StartDate = New Date(2002, 1, 1)
        sim.IBConditions.TempIni(3) = 5
        ' Saving over returns the same id instead of creating a new run.
        Assert.Equal(id, sim.Save(m_cn, 1, False))

        ' Loaded over the unchanged sample, so every changed value must come from the database.
        Dim back As CMACROSimulation = LoadRun(id, Sample())
        Assert.Equal(Text(sim), Text(back))
        Assert.Equal({0.3F, 40, 11, 5}, {back.SiteParameters.Albedo, back.Properties.Horizons(2).clay, back.Irrigation.IrrigationYears(2).Irrigations(1).Amir, back.IBConditions.TempIni(3)})
        Assert.Equal(-1, back.Outputs.GetOutput("THETA").OutputLayers(2).Selected)
        Assert.Equal(New Date(2002, 1, 1), back.Setup.StartDate)
        ' The expected changes are one Crop row fewer for the removed crop and two Site() rows
        ' fewer, as many as the tillage events removed. Every other table must keep its count.
        before(Array.IndexOf(Tables, "Crop")) -= 1
        before(Array.IndexOf(Tables, "Site()")) -= 2
        Assert.Equal(before, Tables.Select(Function(t) Rows(t, id)).ToArray())
        ' OutputLayers has no R_ID column, so its total of 40 rows shows that saving over added no
        ' duplicate layer rows; the id 0 is not used.
        Assert.Equal(40L, Query("SELECT COUNT(*) FROM OutputLayers", 0))
    End Sub

    <Fact>
    Public Sub DeleteRemovesEveryRowOfTheRunAndKeepsTheOtherRun()
        ' Run 1 stays: LoadOutput takes the output names from it.
        Dim otherId As Short = Sample().Save(m_cn, 1, True)
        Dim second As CMACROSimulation = Sample()
        ' A second run is saved so that Delete has a neighbour it must leave alone.
        Dim id As Short = second.Save(m_cn, 1, True)
        Dim other As String = Text(LoadRun(otherId))
        second.Delete(m_cn)
        ' Every table in Tables must hold no rows for the deleted run.
        Assert.All(Tables, Sub(t) Assert.Equal(0L, Rows(t, id)))
        ' OutputLayers rows have no R_ID, so leftovers are found as rows whose [Output()ID] no
        ' longer exists in [Output()].
        Assert.Equal(0L, Query("SELECT COUNT(*) FROM OutputLayers WHERE [Output()ID] NOT IN (SELECT [Output()ID] FROM [Output()])", 0))
        ' The other run reloads to exactly the text it had before the deletion.
        Assert.Equal(other, Text(LoadRun(otherId)))
    End Sub

    <Fact>
    Public Sub LoadWithoutAConnectionReturnsFalse()
        Dim sim As New CMACROSimulation(m_cn)
        sim.RunID = Sample().Save(m_cn, 1, True)
        ' The connection is dropped after saving, so Load has a valid RunID but nothing to read
        ' from. It must return False and leave Loaded False.
        sim.Connection = Nothing
        Assert.False(sim.Load())
        Assert.False(sim.Loaded)
    End Sub
End Class
