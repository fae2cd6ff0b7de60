Imports System.Globalization
Imports System.IO
Imports MACRO5
Imports Xunit

' Parameter files, the model input file, Clone and the parameter rules, on tests/sample.par
' (2 horizons over 20 layers, 2 crops, 2 irrigation years of 2 irrigations, 2 tillage events, a
' selected layered output with layers).
Public Class ParameterFileTests
    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Every test starts from sample.par, read without a database connection.
    ''' </summary>
    Private Shared Function LoadSample() As CMACROSimulation
        Dim sim As New CMACROSimulation(Nothing)
        sim.LoadFromParameterFile(Path.Combine(Folder, "sample.par"))
        Return sim
    End Function

    <Fact>
    Public Sub SavedFileReadsBackWithTheSameValues()
        Dim copy As String = Path.Combine(Folder, "roundtrip.par")
        LoadSample().SaveToParameterFile(copy)
        ' Saving the loaded sample reproduces sample.par exactly, so reading followed by writing
        ' loses nothing in the text.
        Assert.Equal(File.ReadAllText(Path.Combine(Folder, "sample.par")), File.ReadAllText(copy))

        Dim back As New CMACROSimulation(Nothing)
        back.LoadFromParameterFile(copy)
        Assert.Equal(7, back.RunID)
        Assert.Equal(4.0F, back.PhysicalParameters.KSM(2))
        Assert.Equal(35.0F, back.Properties.Horizons(2).clay)
        Assert.Equal(1, back.Options.sw_tiledrain)
        Assert.Equal(0.48F, back.SoluteParameters.SoluteHorizons(2).Zkd)
        Assert.Equal(0.9F, back.CropParameters.Crops(2).Rootmax)
        Assert.Equal(12.0F, back.SiteParameters.Space_Renamed)
        Assert.Equal(200, back.Irrigation.IrrigationYears(2).Irrigations(2).Irrday)
        Assert.Equal(New Date(2003, 12, 31), back.Setup.EndDate)
        Assert.Equal(280, back.TillageParameters.TillageData(2).TillDay)
        Assert.Equal(0.3F, back.TillageParameters.TillageData(2).TillCons)
        Dim theta As COutput = back.Outputs.GetOutput("THETA")
        Assert.Equal(20, theta.OutputLayers.Count)
        ' Selected uses 0 and -1, the VB value of True.
        Assert.Equal({0, -1, 0, -1}, {theta.OutputLayers(2).Selected, theta.OutputLayers(3).Selected, back.Outputs.GetOutput("TSS").Selected, back.Outputs.GetOutput("RAIN").Selected})
        Assert.Equal(0.4F, back.IBConditions.ThetaIni(20))

        ' A path with a non-ASCII letter, in a file an editor saved without byte order mark, read
        ' into a simulation that already holds the years and tillage events.
        back.Setup.RainfallFile = "C:\Användare\rain.bin"
        back.SaveToParameterFile(copy)
        ' File.WriteAllText with no encoding writes UTF-8 without a byte order mark, so loading
        ' must still decode "ä" correctly.
        File.WriteAllText(copy, File.ReadAllText(copy))
        back.LoadFromParameterFile(copy)
        Assert.Equal("C:\Användare\rain.bin", back.Setup.RainfallFile)
        ' The counts stay 2 rather than 4, so loading replaces the existing years and tillage
        ' events instead of appending to them.
        Assert.Equal({2, 2}, {back.Irrigation.IrrigationYears.Count, back.TillageParameters.TillageData.Count})
    End Sub

    ''' <summary>
    ''' The count values that follow the line at index start, whitespace separated.
    ''' </summary>
    Private Shared Function Numbers(ByVal lines() As String, ByVal start As Integer, ByVal count As Integer) As Double()
        Dim result As New List(Of Double)
        ' Reading starts at the line after start and continues until at least count values are
        ' gathered. A line may hold several values, and all values on the last line read are kept.
        While result.Count < count
            start += 1
            For Each s As String In lines(start).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                result.Add(Double.Parse(s, CultureInfo.InvariantCulture))
            Next
        End While
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Index to value of every dated entry with the given count, e.g. "101 27".
    ''' </summary>
    Private Shared Function ChaparEntries(ByVal lines() As String, ByVal n As Integer) As List(Of Dictionary(Of Integer, Double))
        Dim entries As New List(Of Dictionary(Of Integer, Double))
        For i As Integer = 0 To lines.Length - 1
            ' The line must equal "101 n" exactly. Its values come from the next "102 n" line
            ' found from i onward.
            If lines(i) = "101 " & n Then
                Dim ind() As Double = Numbers(lines, i, n)
                Dim vals() As Double = Numbers(lines, Array.IndexOf(lines, "102 " & n, i), n)
                Dim entry As New Dictionary(Of Integer, Double)
                For k As Integer = 0 To n - 1
                    ' Each index maps to the value at the same position, so entry(index) gives the
                    ' value stored at that parameter position.
                    entry(CInt(ind(k))) = vals(k)
                Next
                entries.Add(entry)
            End If
        Next
        Return entries
    End Function

    <Fact>
    Public Sub IndumpIndexPointsAtTheValuesAndChaparEntriesCarryLaterCropsAndYears()
        Dim sim As CMACROSimulation = LoadSample()
        Dim file As String = Path.Combine(Folder, "indump_test.tmp")
        sim.WriteIndump(file)
        Dim lines() As String = IO.File.ReadAllLines(file)
        ' The first seven lines are fixed pairs of a number and its value.
        Assert.Equal({"1    0", "MACRO", "2    0", "5.2", "3    0", "7", "20"}, lines.Take(7).ToArray())

        Dim valuesAt As Integer = Array.FindIndex(lines, Function(l) l.StartsWith("7       "))
        ' The value count follows the eight characters of "7" and its spaces, so it is read from
        ' character 8 onward.
        Dim values() As Double = Numbers(lines, valuesAt, CInt(lines(valuesAt).Substring(8)))
        Dim index() As Double = Numbers(lines, Array.IndexOf(lines, "8       136"), 136)
        ' The last of the 136 index entries is one past the value count. This makes the entries
        ' 1-based start positions, and the final one marks the end.
        Assert.Equal(values.Length + 1, CInt(index(135)))
        Dim namesAt As Integer = Array.IndexOf(lines, " 9           135")
        Dim pos As New Dictionary(Of String, Integer)
        For k As Integer = 0 To 134
            ' Each of the 135 lines after the names header starts with a name, and pos maps that
            ' name to its 1-based start position.
            pos(lines(namesAt + 1 + k).Split(" "c)(0)) = CInt(index(k))
        Next
        ' value(name, offset) turns a 1-based start into a 0-based array index and then adds the
        ' offset. For example, value("KSM", 15) is the 16th KSM value, which is 4.
        Dim value = Function(name As String, offset As Integer) values(pos(name) - 1 + offset)

        ' Values are rounded to 4 digits because they were written from Singles.
        Assert.Equal({10, 4, 0.05, 180, 2, 280, -10, 12, 0.4}, {value("KSM", 0), value("KSM", 15), value("ROOTINIT", 0), value("IRRDAY", 1), value("NIRR", 0), value("TILLDAY", 1), value("BOTEN", 0), value("SPACE", 0), value("THETAINI", 19)}.Select(Function(v) Math.Round(v, 4)).ToArray())
        Assert.Equal(sim.Properties(19), value("Z", 19), 4)
        ' The StartIndex of the first crop and of the first irrigation must equal the positions
        ' the index gives for their first parameters.
        Assert.Equal(pos("ROOTINIT"), sim.CropParameters.Crops(1).StartIndex)
        Assert.Equal(pos("IRRDAY"), sim.Irrigation.IrrigationYears(1).Irrigations(1).StartIndex)

        ' Single throws unless exactly one 27-value entry exists, so the file must hold one crop
        ' entry and no more.
        Dim crop As Dictionary(Of Integer, Double) = ChaparEntries(lines, 27).Single()
        Assert.Equal({0.06, 240, 0.2, 120}, {crop(pos("ROOTINIT")), crop(pos("IHARV")), crop(pos("LAIMIN")), crop(pos("RI50"))}.Select(Function(v) Math.Round(v, 4)).ToArray())
        Dim years As List(Of Dictionary(Of Integer, Double)) = ChaparEntries(lines, 601)
        Assert.Equal(2, years.Count)
        ' years(1) is the second year: its second irrigation day is 200, and its NIRR is 2. The
        ' first year's entry carries NIRR 0.
        Assert.Equal({160, 200, 9, 0, 2}, {years(1)(pos("IRRDAY")), years(1)(pos("IRRDAY") + 1), years(1)(pos("AMIR")), years(0)(pos("NIRR")), years(1)(pos("NIRR"))})
    End Sub

    <Fact>
    Public Sub CloneIsAnEqualIndependentCopy()
        Dim sim As CMACROSimulation = LoadSample()
        ' Equal files prove the copy holds the same values. The changes below prove that crops,
        ' horizons and output layers are not shared with the original.
        Dim copy As CMACROSimulation = CType(sim.Clone(), CMACROSimulation)
        sim.SaveToParameterFile(Path.Combine(Folder, "original.par"))
        copy.SaveToParameterFile(Path.Combine(Folder, "clone.par"))
        Assert.Equal(File.ReadAllText(Path.Combine(Folder, "original.par")), File.ReadAllText(Path.Combine(Folder, "clone.par")))
        copy.CropParameters.Crops(1).Rootmax = 9
        copy.Properties.Horizons(1).clay = 1
        copy.Outputs.GetOutput("THETA").OutputLayers(2).Selected = -1
        Assert.Equal(1.0F, sim.CropParameters.Crops(1).Rootmax)
        Assert.Equal(25.0F, sim.Properties.Horizons(1).clay)
        Assert.Equal(0, sim.Outputs.GetOutput("THETA").OutputLayers(2).Selected)
    End Sub

    <Fact>
    Public Sub LayerThicknessesShareOutTheHorizons()
        ' Horizons 30 and 70 thick over 20 layers: the first gets at least 15 layers, four fixed
        ' top layers, and the rest of its depth round-robin; the last takes what is left.
        Dim p As CProperties = LoadSample().Properties
        Assert.Equal({15, 5}, {p.Horizons(1).NLayer, p.Horizons(2).NLayer})
        Dim z = Enumerable.Range(0, p.TotalLayers).Select(Function(i) Math.Round(p(i), 4)).ToArray()
        ' The first horizon leaves 30 - (0.3+0.4+0.6+0.7) = 28 for 11 layers. Shared in
        ' hundredths, this gives six layers of 2.55 and five of 2.54. The second horizon splits 70
        ' over 5 layers of 14.
        Assert.Equal({0.3, 0.4, 0.6, 0.7, 2.55, 2.54, 14}, {z(0), z(1), z(2), z(3), z(4), z(14), z(19)})
        Assert.Equal(100, z.Sum(), 3)

        ' A file read into a simulation with a crusted surface uses the file's switch (0).
        Dim sim As New CMACROSimulation(Nothing)
        sim.Options.sw_crust = 1
        sim.LoadFromParameterFile(Path.Combine(Folder, "sample.par"))
        ' sw_crust was set to 1 before loading, but the file's 0 replaces it, so the top layer is
        ' 0.3 and not 0.1.
        Assert.Equal(0.3, sim.Properties(0), 4)

        ' Crusted surface: three top layers of 0.1, the rest of the first horizon round-robin.
        p.CalculateLayerThickness(1)
        z = Enumerable.Range(0, p.TotalLayers).Select(Function(i) Math.Round(p(i), 4)).ToArray()
        ' With the crust, 30 - 0.3 = 29.7 is left for 12 layers, giving six layers of 2.48 and six
        ' of 2.47. The second horizon is unchanged at 14.
        Assert.Equal({0.1, 0.1, 0.1, 2.48, 2.47, 14}, {z(0), z(1), z(2), z(3), z(14), z(19)})
        Assert.Equal(100, z.Sum(), 3)
    End Sub

    <Theory>
    <InlineData(45, 30, 25, "clay")>
    <InlineData(45, 45, 10, "silty clay")>
    <InlineData(30, 50, 20, "clay loam")>
    <InlineData(30, 55, 15, "silty clay loam")>
    <InlineData(25, 10, 65, "sandy clay loam")>
    <InlineData(5, 85, 10, "silt")>
    <InlineData(15, 40, 45, "loam")>
    <InlineData(5, 10, 85, "loamy sand")>
    <InlineData(2, 3, 95, "sand")>
    Public Sub TextureClassFollowsTheFirstMatchingRule(clay As Single, silt As Single, sand As Single, expected As String)
        ' TextureClass is called on a CProperties with no simulation, using only its three
        ' arguments.
        Assert.Equal(expected, New CProperties(Nothing).TextureClass(clay, silt, sand))
    End Sub

    <Fact>
    Public Sub JulianDateCountsMinutesAcrossALeapDay()
        Dim sim As New CMACROSimulation(Nothing)
        Assert.Equal(1051374240, sim.JulianDate("2000-01-01 00:00"))
        ' 31 days of January plus 29 days of the leap February make 60 days, times 1440 minutes,
        ' and 12:30 adds 750 minutes.
        Assert.Equal(1051374240 + 60 * 1440 + 750, sim.JulianDate("2000-03-01 12:30"))
        ' A date decades later must still match the plain minute difference and fit in an Integer.
        Assert.Equal(1051374240 + CInt(DateDiff(DateInterval.Minute, #1/1/2000#, #6/1/2070#)), sim.JulianDate("2070-06-01 00:00"))
    End Sub

    <Fact>
    Public Sub SoluteSettersFillEveryHorizon()
        Dim s As CSoluteParameters = LoadSample().SoluteParameters
        s.SetDegradationRates(20)
        s.SetSorptionCoefficient(100)
        s.SetFreundlichCoefficient(0.7)
        For i As Integer = 1 To 2
            With s.SoluteHorizons(i)
                ' A rate of 0.034657 equals ln 2 / 20, and it is set on all four rates of every
                ' horizon.
                Assert.Equal({0.034657, 0.034657, 0.034657, 0.034657, 0.7}, {.Degmal, .Degmas, .Degmil, .Degmis, .Freund}.Select(Function(v) Math.Round(v, 6)).ToArray())
            End With
        Next
        ' The two horizons get different Zkd values, 2.5 and 0.8, from the same coefficient of
        ' 100, so Zkd is derived from each horizon's own data.
        Assert.Equal({2.5F, 0.8F}, {s.SoluteHorizons(1).Zkd, s.SoluteHorizons(2).Zkd})
    End Sub
End Class
