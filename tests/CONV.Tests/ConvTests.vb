Imports System.IO
Imports Xunit

''' <summary>
''' Runs CONV.exe as a user does: a .bin beside the exe, started from its folder under Mono.
''' </summary>
Public Class ConvTests
    ''' <summary>
    ''' ExeDir is the test assembly's folder. CONV.exe, its input files and its output files all
    ''' live here, and Conv starts the exe with this as its working directory so bare file names
    ''' resolve to it.
    ''' </summary>
    Private Shared ReadOnly ExeDir As String = AppDomain.CurrentDomain.BaseDirectory
    ' JulianDate("2000-01-01 00:00") in minutes.
    Private Const T2000 As Integer = 1051374240

    ' Removes what an earlier run left and writes name.bin (unless noBin): 3 columns, 4 hourly
    ' records from 2000-01-01 00:00, value of record r (0-based) in column c = r + c / 10.
    Private Shared Sub Prepare(name As String, Optional noBin As Boolean = False)
        ' Each run first clears old .bin, .csv and .err files, so that Out returning Nothing
        ' proves this run wrote no such file. File.Delete does nothing for a file that is absent.
        For Each ext In {".bin", ".csv", ".err"}
            File.Delete(Path.Combine(ExeDir, name & ext))
        Next
        If noBin Then Return
        Using w As New BinaryWriter(File.Create(Path.Combine(ExeDir, name & ".bin")))
            ' The header holds the record count 4, then 16, which equals the bytes each record
            ' below takes (one Integer plus three Singles), then an 8-byte zero Long.
            w.Write(4) : w.Write(16) : w.Write(0L)
            For r = 0 To 3
                ' Each record is 60 minutes after the previous one, so r = 2 gives 2000-01-01
                ' 02:00 in the CSV.
                w.Write(T2000 + 60 * r)
                For c = 1 To 3
                    ' In VB, / is floating division, so r = 2 and c = 3 store 2.3 as a 4-byte
                    ' Single. The CSV must print it back as 2.3.
                    w.Write(CSng(r + c / 10))
                Next
            Next
        End Using
    End Sub

    ' Runs CONV.exe with the arguments and returns the exit code's low byte (-1 shows as 255).
    Private Shared Function Conv(ParamArray args() As String) As Integer
        ' Every argument is wrapped in double quotes, so a period such as "2000-01-01
        ' 01:00,2000-01-01 02:00", which contains spaces, reaches CONV.exe as one argument.
        Dim psi As New ProcessStartInfo("mono", "CONV.exe " & String.Join(" ", args.Select(Function(a) """" & a & """")))
        psi.WorkingDirectory = ExeDir
        psi.UseShellExecute = False
        ' MONO_IOMAP=all makes Mono match paths regardless of letter case and backslashes.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(psi)
            ' The wait is capped at 60 seconds, so a hanging CONV.exe fails the test instead of
            ' blocking the run.
            Assert.True(p.WaitForExit(60000), "CONV.exe did not finish")
            Return p.ExitCode And &HFF
        End Using
    End Function

    ''' <summary>
    ''' Joining the lines with "|" lets a whole CSV be compared as one string. A missing file gives
    ''' Nothing, which Assert.Null checks.
    ''' </summary>
    Private Shared Function Out(name As String, ext As String) As String
        Dim f = Path.Combine(ExeDir, name & ext)
        Return If(File.Exists(f), String.Join("|", File.ReadAllLines(f)), Nothing)
    End Function

    <Fact>
    Public Sub WholeFile()
        Prepare("conv_all")
        ' For CONV.exe, exit code 1 marks success; the failing cases return 255.
        Assert.Equal(1, Conv("conv_all.bin"))
        Assert.Equal("Date,1,2,3|2000-01-01 00:00,0.1,0.2,0.3|2000-01-01 01:00,1.1,1.2,1.3|" &
                     "2000-01-01 02:00,2.1,2.2,2.3|2000-01-01 03:00,3.1,3.2,3.3", Out("conv_all", ".csv"))
        Assert.Null(Out("conv_all", ".err"))

        ' Another extension: the input stays and the names of the outputs replace it.
        Prepare("conv_dat")
        ' File.Move throws when the target exists, so a .dat left by an earlier run is removed
        ' first.
        File.Delete(Path.Combine(ExeDir, "conv_dat.dat"))
        File.Move(Path.Combine(ExeDir, "conv_dat.bin"), Path.Combine(ExeDir, "conv_dat.dat"))
        Assert.Equal(1, Conv("conv_dat.dat"))
        Assert.True(File.Exists(Path.Combine(ExeDir, "conv_dat.dat")))
        ' The CSV is compared with the conv_all output made earlier in this test, so the extension
        ' changes nothing in the content.
        Assert.Equal(Out("conv_all", ".csv"), Out("conv_dat", ".csv"))
    End Sub

    <Fact>
    Public Sub ChosenColumnsSkipInvalid()
        Prepare("conv_cols")
        ' Column 7 is beyond the three columns in the file. It is skipped and reported in .err
        ' while the run still exits with 1. The kept columns stay in the given order, 3 then 1.
        Assert.Equal(1, Conv("conv_cols.bin", "3,7,1"))
        Assert.Equal("Date,3,1|2000-01-01 00:00,0.3,0.1|2000-01-01 01:00,1.3,1.1|" &
                     "2000-01-01 02:00,2.3,2.1|2000-01-01 03:00,3.3,3.1", Out("conv_cols", ".csv"))
        Assert.Contains("Invalid column: 7", Out("conv_cols", ".err"))
    End Sub

    <Fact>
    Public Sub PeriodKeepsRecordsInside()
        Prepare("conv_period")
        ' Both bounds are inclusive: 01:00 and 02:00 are kept, while 00:00 and 03:00 are dropped.
        Assert.Equal(1, Conv("conv_period.bin", "2", "2000-01-01 01:00,2000-01-01 02:00"))
        Assert.Equal("Date,2|2000-01-01 01:00,1.2|2000-01-01 02:00,2.2", Out("conv_period", ".csv"))
        Assert.Null(Out("conv_period", ".err"))
    End Sub

    <Fact>
    Public Sub EndBeforeStartFails()
        Prepare("conv_back")
        ' An end before the start gives exit 255 and an .err file, and no CSV is written.
        Assert.Equal(255, Conv("conv_back.bin", "2", "2000-01-01 02:00,2000-01-01 01:00"))
        Assert.Contains("end date is before", Out("conv_back", ".err"))
        Assert.Null(Out("conv_back", ".csv"))
    End Sub

    <Fact>
    Public Sub MissingFileFails()
        ' With noBin, the input file does not exist; the .err file is still named after the input.
        Prepare("conv_missing", noBin:=True)
        Assert.Equal(255, Conv("conv_missing.bin"))
        Assert.Contains("File not found", Out("conv_missing", ".err"))
        Assert.Null(Out("conv_missing", ".csv"))

        ' With no arguments, the error file is named after the exe. It is deleted first so the
        ' assertion sees only this run's message.
        File.Delete(Path.Combine(ExeDir, "CONV.err"))
        Assert.Equal(255, Conv())
        Assert.Contains("Arguments missing", Out("CONV", ".err"))
    End Sub
End Class
