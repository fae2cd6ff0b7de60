' Builds the MACRO model's input file from a parameter file named on the command line and, unless
' told not to, starts the model executable and reports its progress in the console. Main runs a
' fixed sequence: check that the model executable and parameter file exist, read the switches
' after the file name, load the parameter file into a CMACROSimulation, write indump.tmp, redirect
' the rainfall and met paths, write indump.tmp again, then launch the model. Each helper appends a
' timestamped line to the error file and returns False on failure, and Main then prints a pointer
' to that file and returns -1. While the model runs, a timer handler polls run_time.txt and prints
' the percentage whenever it changes, keeping the last printed value in the shared progress field.
Imports MACRO5
Imports System.Threading
Imports System.IO
Module MainExecuteMACROParameterFile

    Private Declare Function GetWindow Lib "user32" (ByVal hwnd As Integer, ByVal wCmd As Integer) As Integer
    Private Declare Function IsWindowVisible Lib "user32" (ByVal hwnd As Integer) As Integer
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hwnd As Integer, ByRef lpdwProcessId As Integer) As Integer
    Private Const GW_HWNDFIRST As Short = 0
    Private Const GW_HWNDNEXT As Short = 2

    ''' <summary>
    ''' Set from Shell: zero once a waited-for model has finished, or the process ID when /W makes
    ''' Shell return at once.
    ''' </summary>
    Public simid As Integer
    ''' <summary>
    ''' Last whole percentage printed by tick, kept between timer calls so each value is printed
    ''' once; starting at 0, a first reading such as 0.004 rounds to 0 and prints nothing.
    ''' </summary>
    Public progress As Integer = 0

    ''' <summary>
    ''' Returns -1 when arguments, files, parameters, the input file, driving data or the start of
    ''' the model fail. Every other path reaches End Function and returns 0.
    ''' </summary>
    Function Main(ByVal cmdArgs() As String) As Integer

        ' The model executable, the parameter file check and indump.tmp all resolve against the
        ' application directory, not the current working directory.
        Dim path As String = My.Application.Info.DirectoryPath
        ' Without a parameter file the errors go to EXEPARFILE.err.
        Dim errFileName As String = My.Application.Info.DirectoryPath & "\EXEPARFILE.err"
        ' True makes Shell block until the model exits; /W clears it, and /R clears bRunSim so
        ' only indump.tmp is written.
        Dim b_wait As Boolean = True
        Dim bRunSim As Boolean = True
        ' Elapsed is raised every 5000 ms on a thread-pool thread while Main may be blocked in
        ' Shell; AutoReset keeps it repeating and nothing stops it, so it runs until the process
        ' ends.
        Dim tickTime As New System.Timers.Timer
        tickTime.AutoReset = True
        tickTime.Interval = 5000
        AddHandler tickTime.Elapsed, AddressOf tick

        With My.Computer.FileSystem

            If cmdArgs.Length > 0 Then

                ' The extension is replaced, so "sim.par" logs to "sim.err" in the application
                ' directory, and no name logs into the parameter file itself.
                errFileName = My.Application.Info.DirectoryPath & "\" & IO.Path.ChangeExtension(cmdArgs(0), ".err")
                Dim errmsg As String = "An error occured. Please check " & errFileName & " for information." & vbCrLf

                '++Check for required files
                Console.WriteLine("Checking files..." & vbCrLf)
                ' The file checks come before the switches are read, so a missing file is reported
                ' even when the switches are also wrong.
                If Not CheckFiles(path, errFileName, cmdArgs) Then
                    Console.WriteLine(errmsg)
                    Return -1
                End If

                '++Convert arguments to parameters
                Console.WriteLine("Checking input arguments..." & vbCrLf)
                If Not SetInputArguments(cmdArgs, b_wait, errFileName, bRunSim) Then
                    Console.WriteLine(errmsg)
                    Return -1
                End If

                '++Open macro parameters
                Dim sim As New CMACROSimulation(Nothing)
                Console.WriteLine("Reading parameter file..." & vbCrLf)
                If Not LoadFromParameterFile(sim, cmdArgs(0), errFileName) Then
                    Console.WriteLine(errmsg)
                    Return -1
                End If

                '//----------------WRITE SIMULATION FILES-------------
                Try
                    Console.WriteLine("Writing MACRO input file..." & vbCrLf)
                    ' This first write happens before the driving data are checked, so with /R the
                    ' input file keeps the rainfall and met paths exactly as the parameter file
                    ' gave them.
                    sim.WriteIndump(path & "\indump.tmp")
                Catch ex As Exception
                    Console.WriteLine(errmsg)
                    .WriteAllText(errFileName, Now() & " EXEPARFILE.exe Failed to write MACRO input file: " & ex.Message & vbCrLf, True)
                    Return -1
                End Try

                ' With /R the whole run is skipped and Main falls through to the macro.sta
                ' cleanup, returning 0.
                If bRunSim = True Then

                    Try

                        Console.WriteLine("Checking driving data..." & vbCrLf)

                        '++check if driving data exist, and change path in parameter file
                        If Not CheckForDrivingData(sim, errFileName) Then
                            Console.WriteLine(errmsg)
                            Return -1
                        End If
                        ' Written again, so the model reads the driving data paths found above.
                        sim.WriteIndump(path & "\indump.tmp")

                        Console.WriteLine("Running simulation..." & vbCrLf)

                        '++Delete run_time.txt file if it exists, the simulation will write a new one
                        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\run_time.txt") Then
                            ' Removing the old file keeps tick from printing a previous run's
                            ' progress before the model writes its first value.
                            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\run_time.txt")
                        End If

                        '++Start tick handler for progress
                        tickTime.Start()

                        '++Start Macro52Model.exe
                        simid = Shell(path & "\Macro52Model.exe", AppWinStyle.Hide, b_wait)

                    Catch ex As Exception
                        Console.WriteLine(errmsg)
                        .WriteAllText(errFileName, Now() & " EXEPARFILE.exe Failed to start the simulation: " & ex.Message & vbCrLf, True)
                        Return -1
                    End Try

                    '++Delete .FOR and macro.log file
                    Try
                        ' Both files are deleted only when both exist; a failure here is logged
                        ' and printed but does not make Main return -1.
                        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\macro_log.txt") Then
                            If My.Computer.FileSystem.FileExists(sim.Setup.MACROOutputFile) Then
                                My.Computer.FileSystem.DeleteFile(sim.Setup.MACROOutputFile)
                                My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\macro_log.txt")
                            End If
                        End If
                    Catch ex As Exception
                        Console.WriteLine(errmsg)
                        .WriteAllText(errFileName, Now() & " EXEPARFILE.exe An error occured: " & ex.Message & vbCrLf, True)
                    End Try
                End If

            Else
                ' With no arguments there is no parameter file name, so the message goes to
                ' EXEPARFILE.err.
                .WriteAllText(errFileName, Now() & " EXEPARFILE.exe: " & "Arguments missing" & vbCrLf, True)
                Return -1
            End If
        End With

        'Delete macro.sta
        Try
            ' Reached on every successful path, including /R runs; any deletion error is swallowed
            ' so it cannot change the result.
            If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\macro.sta") Then
                My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\macro.sta")
            End If
        Catch
        End Try

    End Function

    ''' <summary>
    ''' Reads run_time.txt as a fraction of the run done, e.g. "0.237" gives CInt(23.7) = 24 and
    ''' prints "Progress:24 %"; the file is read up to three times per tick, and text that is not a
    ''' number raises a cast error that is caught and printed.
    ''' </summary>
    Private Sub tick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            '++write progress in console
            If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\run_time.txt") = True Then
                ' Zero or negative readings are never printed.
                If CType(My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\run_time.txt"), Single) > 0 Then
                    If CInt(CType(My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\run_time.txt"), Single) * 100) <> progress Then
                        progress = CInt(100 * CType(My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\run_time.txt"), Single))
                        Console.WriteLine("Progress:" & progress & " %")

                    End If
                End If
            End If

        Catch ex As Exception
            Console.WriteLine("An error occured: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only a fixed message is logged; the exception's own text is discarded.
    ''' </summary>
    Private Function LoadFromParameterFile(ByRef sim As CMACROSimulation, ByVal cmdarg As String, ByVal errfilename As String) As Boolean
        Try
            sim.LoadFromParameterFile(cmdarg)
        Catch
            My.Computer.FileSystem.WriteAllText(errfilename, Now() & " EXEPARFILE.exe: " & "Failed to load simulation from parameter file" & vbCrLf, True)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Switches start at index 1 and only their first two characters are compared,
    ''' case-insensitively, so "/w", "/W" and "/wait" all clear b_wait. Unknown switches are logged
    ''' but still let the function return True, and repeating a switch changes nothing.
    ''' </summary>
    Private Function SetInputArguments(ByRef cmdargs() As String, ByRef b_wait As Boolean, ByVal errfilename As String, ByRef bRunSim As Boolean) As Boolean
        Try
            For i As Integer = 1 To cmdargs.Length - 1
                Select Case UCase(Left(cmdargs(i), 2))
                    Case "/W"
                        b_wait = False
                    Case "/R"
                        bRunSim = False
                    Case Else
                        My.Computer.FileSystem.WriteAllText(errfilename, Now() & " EXEPARFILE.exe  Unknown argument: " & cmdargs(i) & vbCrLf, True)
                End Select
            Next
        Catch ex As Exception
            My.Computer.FileSystem.WriteAllText(errfilename, Now() & " EXEPARFILE.exe An error occured: " & ex.Message & vbCrLf, True)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Stops at the first missing file; the model executable is required even when /R means it will
    ''' not be started.
    ''' </summary>
    Private Function CheckFiles(ByVal path As String, ByRef errfilename As String, ByVal cmdargs() As String) As Boolean
        Try

            With My.Computer.FileSystem

                '++Macro52Model.exe exists ?
                If .FileExists(path & "\Macro52Model.exe") = False Then
                    .WriteAllText(errfilename, Now() & " EXEPARFILE.exe: " & "Macro52Model.exe is missing" & vbCrLf, True)
                    Return False
                End If

                '++Parameter file exists ?
                If .FileExists(path & "\" & cmdargs(0)) = False Then
                    .WriteAllText(errfilename, Now() & " EXEPARFILE.exe: " & "Parameter file missing." & vbCrLf, True)
                    Return False
                End If

            End With

        Catch ex As Exception
            My.Computer.FileSystem.WriteAllText(errfilename, Now() & " EXEPARFILE.exe " & ex.Message & vbCrLf, True)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' For each driving file, a file of the same name in the application directory wins and the
    ''' setup path is rewritten to it, e.g. a rainfall path ending in "rain.bin" becomes the
    ''' application directory plus "\rain.bin" when that file exists there. Otherwise the original
    ''' path must exist, or the function logs it and returns False. Rainfall is checked first, so a
    ''' missing rainfall file stops the check before the met file is looked at.
    ''' </summary>
    Private Function CheckForDrivingData(ByRef sim As CMACROSimulation, ByVal errfile As String) As Boolean
        Try
            With My.Computer.FileSystem

                '++Check for forcing file
                If .FileExists(My.Application.Info.DirectoryPath & "\" & Path.GetFileName(sim.Setup.RainfallFile)) Then
                    sim.Setup.RainfallFile = My.Application.Info.DirectoryPath & "\" & Path.GetFileName(sim.Setup.RainfallFile)
                ElseIf Not .FileExists(sim.Setup.RainfallFile) Then
                    .WriteAllText(errfile, Now() & " EXEPARFILE.exe Rainfall file not found: " & sim.Setup.RainfallFile & vbCrLf, True)
                    Return False
                End If

                If .FileExists(My.Application.Info.DirectoryPath & "\" & Path.GetFileName(sim.Setup.MetFile)) Then
                    sim.Setup.MetFile = My.Application.Info.DirectoryPath & "\" & Path.GetFileName(sim.Setup.MetFile)
                ElseIf Not .FileExists(sim.Setup.MetFile) Then
                    .WriteAllText(errfile, Now() & " EXEPARFILE.exe Met file file not found: " & sim.Setup.MetFile & vbCrLf, True)
                    Return False
                End If

                Return True

            End With

        Catch ex As Exception
            My.Computer.FileSystem.WriteAllText(errfile, Now() & " EXEPARFILE.exe Error checking for driving data: " & ex.Message & vbCrLf, True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Pads to three digits: 7 gives "007", 42 gives "042", 123 gives "123"; values above 999 are
    ''' returned unpadded through the implicit Integer-to-String conversion.
    ''' </summary>
    Private Function sta_string(ByVal i As Integer) As String
        If i <= 9 Then Return "00" & i
        If i <= 99 Then Return "0" & i
        Return i
    End Function

End Module
