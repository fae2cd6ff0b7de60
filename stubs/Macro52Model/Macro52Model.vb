' Stand-in for the simulation model executable (Macro52Model.exe) that EXEPARFILE
' starts. It does no physics: it reads indump.tmp from the working directory and writes what
' EXEPARFILE and CONV use: MACROnnn.bin (one record per output step, each selected output's
' column holds its own index), run_time.txt (fraction done) and macro.sta. Errors go to
' macro_log.txt with a non-zero exit code.
Imports System.Globalization
Imports System.IO

Module Macro52Model

    Function Main() As Integer
        Try
            Return Run()
        Catch ex As Exception
            Return Fail("Macro52Model: " & ex.Message)
        End Try
    End Function

    Private Function Fail(ByVal reason As String) As Integer
        Try
            File.WriteAllText("macro_log.txt", Now() & " " & reason & vbCrLf)
        Catch
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Any input it cannot parse throws, and Main logs the reason.
    ''' </summary>
    Private Function Run() As Integer
        If Not File.Exists("indump.tmp") Then Return Fail("indump.tmp not found in " & CurDir())
        ' Split on LF and drop the CR, so CRLF and LF files read alike.
        Dim lines() As String = File.ReadAllText("indump.tmp").Replace(vbCr, "").Split(CChar(vbLf))
        Dim runID As Integer = Integer.Parse(lines(5).Trim())
        Dim v() As String = Fields(lines(Array.IndexOf(lines, "25    0") + 1))
        Dim startT As Long = Long.Parse(v(0)), endT As Long = Long.Parse(v(1)), interval As Long = Long.Parse(v(2))
        If interval <= 0 OrElse endT < startT Then Return Fail("bad period: " & startT & " " & endT & " " & interval)

        ' The selected outputs of X, T, G and D: a header with the count, then up to 8 indexes a line.
        Dim cols As New List(Of Single)
        For Each head As String In {" 19            ", " 20            ", " 21            ", " 22            "}
            Dim i As Integer = Array.FindIndex(lines, Function(l) l.StartsWith(head, StringComparison.Ordinal))
            Dim last As Integer = cols.Count + Integer.Parse(lines(i).Substring(head.Length).Trim())
            While cols.Count < last
                i += 1
                For Each s As String In Fields(lines(i))
                    cols.Add(Integer.Parse(s))
                Next
            End While
        Next
        If cols.Count = 0 Then Return Fail("no outputs selected in indump.tmp")

        Dim ncols As Integer = cols.Count
        Dim rl As Integer = 4 * (ncols + 1)
        Dim nrec As Long = (endT - startT) \ interval + 1
        Dim binName As String = "MACRO" & runID.ToString("000") & ".bin"
        Dim simulated As Long = 0
        Using w As New BinaryWriter(File.Create(binName))
            w.Write(CInt(nrec))
            w.Write(rl)
            w.Write(New Byte(rl - 9) {})
            Dim t As Long = startT
            While t <= endT
                w.Write(CInt(t))
                For Each c As Single In cols
                    w.Write(c)
                Next
                ' Pace a few milliseconds per simulated day so callers see progress.
                simulated += interval
                If simulated >= 1440 Then
                    Threading.Thread.Sleep(CInt(5 * (simulated \ 1440)))
                    simulated = simulated Mod 1440
                    WriteProgress((t - startT) / Math.Max(1, endT - startT))
                End If
                t += interval
            End While
        End Using
        WriteProgress(1)
        File.WriteAllText("macro.sta", "finished" & vbCrLf)
        Return 0
    End Function

    Private Function Fields(ByVal line As String) As String()
        Return line.Split(New Char() {" "c, CChar(vbTab)}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Sub WriteProgress(ByVal fraction As Double)
        Try
            File.WriteAllText("run_time.txt", Math.Min(1, fraction).ToString("0.####", CultureInfo.InvariantCulture))
        Catch ex As IOException
            ' The caller may be reading the file right now; the next step writes it again.
        End Try
    End Sub

End Module
