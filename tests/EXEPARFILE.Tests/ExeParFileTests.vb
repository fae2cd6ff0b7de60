Imports System.IO
Imports Xunit

''' <summary>
''' Runs EXEPARFILE.exe as a user does: sample.par copied beside the exe as sim.par, driving files
''' beside it, started from its folder under Mono. One class, so the tests sharing the folder run
''' one after another.
''' </summary>
Public Class ExeParFileTests
    Private Shared ReadOnly ExeDir As String = AppDomain.CurrentDomain.BaseDirectory
    ' JulianDate("2001-01-01 00:00") in minutes; sample.par runs daily to 2003-12-31 00:00.
    Private Const T2001 As Integer = 1051901280
    Private Const Days As Integer = 1095

    ' Deletes the named outputs and writes sim.par, met.bin and (unless noRain) rain.bin.
    Private Shared Sub Prepare(noRain As Boolean, ParamArray outputs() As String)
        For Each f In outputs.Concat({"rain.bin"})
            File.Delete(P(f))
        Next
        File.Copy(P("sample.par"), P("sim.par"), True)
        File.WriteAllText(P("met.bin"), "m")
        If Not noRain Then File.WriteAllText(P("rain.bin"), "r")
    End Sub

    Private Shared Function P(name As String) As String
        Return Path.Combine(ExeDir, name)
    End Function

    ' Runs an exe of the folder and returns the exit code's low byte (-1 shows as 255).
    Private Shared Function Run(exe As String, args As String) As Integer
        Dim psi As New ProcessStartInfo("mono", exe & " " & args)
        psi.WorkingDirectory = ExeDir
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using pr = Process.Start(psi)
            Assert.True(pr.WaitForExit(120000), exe & " did not finish")
            Return pr.ExitCode And &HFF
        End Using
    End Function

    <Fact>
    Public Sub FullRunThenConv()
        Prepare(False, "indump.tmp", "MACRO007.bin", "macro.sta", "sim.err", "MACRO007.csv")
        ' The rainfall file named in another folder is taken from beside the exe.
        File.WriteAllText(P("sim.par"), File.ReadAllText(P("sim.par")).Replace("RAINFALLFILE" & vbTab & "rain.bin", "RAINFALLFILE" & vbTab & "elsewhere/rain.bin"))
        Assert.Equal(0, Run("EXEPARFILE.exe", "sim.par"))
        Assert.Equal({"1    0", "MACRO"}, File.ReadLines(P("indump.tmp")).Take(2).ToArray())
        Assert.Contains(ExeDir.TrimEnd("/"c) & "\rain.bin", File.ReadAllLines(P("indump.tmp")))
        Assert.False(File.Exists(P("macro.sta")))
        Assert.False(File.Exists(P("sim.err")))
        ' Selected: THETA layers 1 and 3 (X 1, 3), RAIN (X 1201), TPRECIP (T 5), TEMP layer 2 (G 2);
        ' the stand-in writes each column's own index.
        Using r As New BinaryReader(File.OpenRead(P("MACRO007.bin")))
            Assert.Equal(Days, r.ReadInt32())
            Assert.Equal(24, r.ReadInt32())
            r.ReadBytes(16)
            For d = 0 To Days - 1
                Assert.Equal(T2001 + 1440 * d, r.ReadInt32())
                Assert.Equal({1.0F, 3, 1201, 5, 2}, {r.ReadSingle(), r.ReadSingle(), r.ReadSingle(), r.ReadSingle(), r.ReadSingle()})
            Next
            Assert.Equal(r.BaseStream.Length, r.BaseStream.Position)
        End Using
        Assert.Equal(1, Run("CONV.exe", "MACRO007.bin"))
        Assert.Equal({"Date,1,2,3,4,5", "2001-01-01 00:00,1,3,1201,5,2"}, File.ReadLines(P("MACRO007.csv")).Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub RunOptionOnlyWritesInput()
        Prepare(False, "indump.tmp", "MACRO007.bin", "run_time.txt", "sim.err")
        ' A parameter file named .txt, and an unknown option logged to sim.err, not into it.
        File.Copy(P("sim.par"), P("sim.txt"), True)
        Assert.Equal(0, Run("EXEPARFILE.exe", "sim.txt /R /X"))
        Assert.Equal(File.ReadAllText(P("sim.par")), File.ReadAllText(P("sim.txt")))
        Assert.EndsWith("Unknown argument: /X", File.ReadAllText(P("sim.err")).TrimEnd())
        Assert.True(File.Exists(P("indump.tmp")))
        Assert.False(File.Exists(P("MACRO007.bin")))
        Assert.False(File.Exists(P("run_time.txt")))
    End Sub

    <Fact>
    Public Sub MissingParameterFileFails()
        Prepare(False, "missing.err", "indump.tmp")
        Assert.Equal(255, Run("EXEPARFILE.exe", "missing.par"))
        Assert.EndsWith("EXEPARFILE.exe: Parameter file missing.", File.ReadAllText(P("missing.err")).TrimEnd())
        Assert.False(File.Exists(P("indump.tmp")))

        ' Without any argument the message goes to EXEPARFILE.err.
        File.Delete(P("EXEPARFILE.err"))
        Assert.Equal(255, Run("EXEPARFILE.exe", ""))
        Assert.EndsWith("EXEPARFILE.exe: Arguments missing", File.ReadAllText(P("EXEPARFILE.err")).TrimEnd())
    End Sub

    <Fact>
    Public Sub MissingRainfallFileFails()
        Prepare(True, "sim.err", "MACRO007.bin")
        Assert.Equal(255, Run("EXEPARFILE.exe", "sim.par"))
        Assert.EndsWith("EXEPARFILE.exe Rainfall file not found: rain.bin", File.ReadAllText(P("sim.err")).TrimEnd())
        Assert.False(File.Exists(P("MACRO007.bin")))
    End Sub

    <Fact>
    Public Sub ModelThatCannotStartFails()
        Prepare(False, "sim.err", "MACRO007.bin")
        File.Copy(P("Macro52Model.exe"), P("Macro52Model.bak"), True)
        Try
            File.WriteAllText(P("Macro52Model.exe"), "not a program")
            Assert.Equal(255, Run("EXEPARFILE.exe", "sim.par"))
            Assert.Contains("Failed to start the simulation", File.ReadAllText(P("sim.err")))
        Finally
            File.Copy(P("Macro52Model.bak"), P("Macro52Model.exe"), True)
        End Try
    End Sub
End Class
