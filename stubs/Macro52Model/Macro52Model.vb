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

    Private Function Run() As Integer
        If Not File.Exists("indump.tmp") Then Return Fail("indump.tmp not found in " & CurDir())
        ' Split on LF and drop the CR, so CRLF and LF files read alike.
        Dim lines() As String = File.ReadAllText("indump.tmp").Replace(vbCr, "").Split(CChar(vbLf))
        If lines.Length < 7 OrElse lines(1).Trim() <> "MACRO" Then Return Fail("indump.tmp does not start with the MACRO header")
        Dim runID As Integer
        If Not Integer.TryParse(lines(5).Trim(), runID) OrElse runID < 0 Then Return Fail("no run id on line 6 of indump.tmp")

        Dim startT, endT, interval As Long
        Dim haveTimes As Boolean = False
        Dim cols As New List(Of Single)
        Dim heads() As String = {" 19            ", " 20            ", " 21            ", " 22            "}
        Dim groups(3) As List(Of Single)
        Dim i As Integer = 0
        While i < lines.Length
            Dim line As String = lines(i)
            If line = "25    0" AndAlso i + 1 < lines.Length Then
                Dim v() As String = Fields(lines(i + 1))
                If v.Length < 3 OrElse Not Long.TryParse(v(0), startT) OrElse Not Long.TryParse(v(1), endT) _
                    OrElse Not Long.TryParse(v(2), interval) Then Return Fail("bad dates line after 25    0: " & lines(i + 1))
                haveTimes = True
                i += 1
            Else
                For g As Integer = 0 To 3
                    If line.StartsWith(heads(g), StringComparison.Ordinal) Then
                        Dim n As Integer
                        If Not Integer.TryParse(line.Substring(heads(g).Length).Trim(), n) OrElse n < 0 Then Return Fail("bad output count: " & line)
                        groups(g) = New List(Of Single)
                        ' Indexes follow the header, up to 8 per line.
                        While groups(g).Count < n
                            i += 1
                            If i >= lines.Length Then Return Fail("indump.tmp ends inside output list " & heads(g).Trim())
                            For Each s As String In Fields(lines(i))
                                Dim k As Integer
                                If Not Integer.TryParse(s, k) Then Return Fail("bad output index: " & lines(i))
                                groups(g).Add(k)
                            Next
                        End While
                        Exit For
                    End If
                Next
            End If
            i += 1
        End While

        If Not haveTimes Then Return Fail("no start, end and interval (record 25) in indump.tmp")
        If interval <= 0 OrElse endT < startT Then Return Fail("bad period: " & startT & " " & endT & " " & interval)
        For g As Integer = 0 To 3
            If groups(g) Is Nothing Then Return Fail("output list " & heads(g).Trim() & " missing in indump.tmp")
            cols.AddRange(groups(g))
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
