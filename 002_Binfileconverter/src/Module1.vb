''' <summary>
''' Converts a binary data file, named by the first argument relative to the program's folder, into
''' a comma-separated .csv beside it. Problems are reported by appending timestamped lines to a
''' matching .err file, and the run returns 1 or -1. The number of arguments picks the path. One
''' argument writes every field through CBinFileTools.SaveAsTextFile. A second argument, a comma
''' list of column numbers, is filtered by CheckColumns against the file header. A third, a
''' comma-separated start,end pair of date-times, is turned by JulianDate into minute counts passed
''' as bounds to SaveColumnsAsTextFile.
''' </summary>
Module Module1

    Function Main(ByVal cmdArgs() As String) As Integer
        'returnCode = 1 is success 
        'returnCode = -1 is failure 
        Dim binFileName, cols() As String
        ' Stays 1 unless a branch below sets -1, so a run whose only messages are from
        ' CheckColumns still returns 1.
        Dim returnCode As Integer = 1

        ' The same -99 is passed literally for both bounds in the two-argument call.
        Dim startJulian As Long = -99
        Dim endJulian As Long = -99

        ' The name keeps its case, which a case-sensitive file system needs; the .csv and .err
        ' names take the place of its extension, whatever it is, so neither is the input file.
        Dim UnableToProcess As String = ""

        ' Without arguments the message goes to CONV.err.
        If cmdArgs.Length = 0 Then
            My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\CONV.err", Now() & " CONV.EXE Arguments missing." & vbNewLine, True)
            Return -1
        End If

        ' All three paths are built inside the program's own folder, so a name with a folder part
        ' is resolved below it.
        binFileName = My.Application.Info.DirectoryPath & "\" & cmdArgs(0)

        Dim csvFileName As String = My.Application.Info.DirectoryPath & "\" & IO.Path.ChangeExtension(cmdArgs(0), ".csv")
        Dim errFileName As String = My.Application.Info.DirectoryPath & "\" & IO.Path.ChangeExtension(cmdArgs(0), ".err")

        'test file and folder exists checks
        If Not My.Computer.FileSystem.FileExists(binFileName) Then
            My.Computer.FileSystem.WriteAllText(errFileName, Now() & " CONV.EXE File not found: " & binFileName & vbNewLine, True)
            Main = -1
            Exit Function
        End If

        'In case the file has not been re-created, remove the (stale) err file, if any
        If My.Computer.FileSystem.FileExists(errFileName) Then
            ' The delete runs only after the not-found check, so a missing input appends to any
            ' earlier .err instead of starting a fresh one.
            My.Computer.FileSystem.DeleteFile(errFileName)
        End If

        Try
            If cmdArgs.Length > 0 Then
                If My.Computer.FileSystem.FileExists(binFileName) Then
                    Dim fileTools As New CBinFileTools(binFileName)
                    If cmdArgs.Length = 1 Then
                        Try
                            fileTools.SaveAsTextFile(csvFileName, ",")
                            returnCode = 1
                        Catch ex As Exception
                            My.Computer.FileSystem.WriteAllText(errFileName, Now() & " CONV.EXE Failed to write file: " & ex.Message & vbNewLine, True)
                            returnCode = -1
                        End Try
                    End If

                    If cmdArgs.Length = 2 Then
                        ' CheckColumns logs invalid columns to the .err file and drops them; only
                        ' the kept ones reach the save.
                        cols = CheckColumns(binFileName, Split(cmdArgs(1), ","), errFileName)
                        Try
                            fileTools.SaveColumnsAsTextFile(csvFileName, cols, UnableToProcess, -99, -99, ",")

                            'add 20070327 email
                            If Len(UnableToProcess) > 0 Then
                                ' The text in UnableToProcess is appended after a completed save
                                ' and is not treated as a failure, so returnCode is still 1.
                                My.Computer.FileSystem.WriteAllText(errFileName, UnableToProcess & vbNewLine, True)
                            End If
                            returnCode = 1
                        Catch ex As Exception
                            My.Computer.FileSystem.WriteAllText(errFileName, Now() & " CONV.EXE Failed to write file: " & ex.Message & vbNewLine, True)
                            returnCode = -1
                        End Try
                    End If

                    If cmdArgs.Length = 3 Then
                        cols = CheckColumns(binFileName, Split(cmdArgs(1), ","), errFileName)

                        'deal with date-time params
                        Dim times() As String
                        ' Expects start,end; with only one value times(1) throws, and the outer
                        ' Catch reports it.
                        times = Split(cmdArgs(2), ",")
                        startJulian = JulianDate(Trim(times(0)))
                        endJulian = JulianDate(Trim(times(1)))

                        ' Both values are minute counts from JulianDate, so equal values pass this
                        ' check.
                        If endJulian < startJulian Then
                            My.Computer.FileSystem.WriteAllText(errFileName, Now() & " CONV.EXE Specified end date is before specified start date" & vbNewLine, True)
                            returnCode = -1
                        Else
                            Try
                                fileTools.SaveColumnsAsTextFile(csvFileName, cols, UnableToProcess, startJulian, endJulian, ",")

                                'add 20070327 email
                                If Len(UnableToProcess) > 0 Then
                                    My.Computer.FileSystem.WriteAllText(errFileName, UnableToProcess, True)
                                End If
                                returnCode = 1
                            Catch ex As Exception
                                My.Computer.FileSystem.WriteAllText(errFileName, Now() & " CONV.EXE Failed to write file: " & ex.Message & vbNewLine, True)
                                returnCode = -1
                            End Try
                        End If
                    End If
                Else
                    'file not found
                    My.Computer.FileSystem.WriteAllText(errFileName, Now() & " CONV.EXE File not found: " & binFileName & vbNewLine, True)
                End If
            Else
                'not enough arguments
                My.Computer.FileSystem.WriteAllText(errFileName, Now() & " CONV.EXE Arguments missing." & vbNewLine, True)
                returnCode = -1
            End If

        Catch ex As Exception
            ' Appended, as every other message of this run.
            My.Computer.FileSystem.WriteAllText(errFileName, Now() & " CONV.EXE An error occured: " & ex.Message & vbNewLine, True)
            returnCode = -1
        End Try
        Return returnCode
    End Function

    Private Function CheckColumns(ByVal filename As String, ByVal cols() As String, ByVal errfilename As String) As String()
        Dim numRecords, recordLength, fileNumber As Integer
        Dim ret() As String
        Dim i As Object
        Dim j As Integer = 0
        Dim c As Integer

        fileNumber = FreeFile()
        Try
            FileOpen(fileNumber, filename, OpenMode.Binary)
            ' Reads the header. The first 4-byte Integer is read at byte 1. The next one is read
            ' at position -1, meaning from the current position, and gives the record length in
            ' bytes.
            FileGet(fileNumber, numRecords, 1)
            FileGet(fileNumber, recordLength, -1)
            ' For example, a record length of 24 gives (24 / 4) - 1 = 5 columns.
            Dim numcols = CInt((recordLength / 4) - 1)

            For Each i In cols
                If IsNumeric(i) Then
                    ' -1 selects every column from 1 to numcols and returns at once, ignoring any
                    ' other entries in the list; with numcols 5 the result is 1,2,3,4,5.
                    If i = "-1" Then
                        For c = 1 To numcols
                            j = j + 1
                            ReDim Preserve ret(0 To j - 1)
                            ret(j - 1) = CStr(c)
                        Next c
                        FileClose()
                        Return ret
                    End If

                    ' Numeric strings outside 1..numcols are logged and skipped. If no entry
                    ' survives, ret is never dimensioned and Nothing is returned.
                    If Not (i > 0 And i <= numcols) Then
                        My.Computer.FileSystem.WriteAllText(errfilename, Now() & " " & "CONV.EXE" & " Invalid column: " & i & vbNewLine, True)
                    Else
                        j = j + 1
                        ReDim Preserve ret(0 To j - 1)
                        ret(j - 1) = i
                    End If
                Else
                    My.Computer.FileSystem.WriteAllText(errfilename, Now() & " " & "CONV.EXE" & " Invalid column: " & i & vbNewLine, True)
                End If
            Next i
        Catch
            ' A read failure is swallowed and the columns gathered so far are returned. FileClose
            ' with no arguments closes every file opened by FileOpen, so the second call at the
            ' end does no harm.
            FileClose()
        End Try
        FileClose()
        Return ret
    End Function

    Private Function JulianDate(ByVal dtm As String) As Long
        Dim yyyy, mm, dd, h, m As Integer
        Dim y, M2 As Integer
        Dim A, jd, jdm As Integer

        ' Strips spaces and the separators : - / so that input such as yyyy-mm-dd hh:mm becomes
        ' the digit string yyyymmddhhmm, which is then read by fixed position.
        dtm = Trim(dtm)
        dtm = Replace(dtm, " ", "")
        dtm = Replace(dtm, ":", "")
        dtm = Replace(dtm, "-", "")
        dtm = Replace(dtm, "/", "")

        ' With a shorter string, such as a date only, Mid returns empty text that Val turns into
        ' 0, so the hour and minute default to 0.
        yyyy = Val(Mid(dtm, 1, 4))
        mm = Val(Mid(dtm, 5, 2))
        dd = Val(Mid(dtm, 7, 2))
        h = Val(Mid(dtm, 9, 2))
        m = Val(Mid(dtm, 11, 2))

        If (yyyy < 0) Then yyyy += 1
        ' January and February count as months 13 and 14 of the previous year: mm = 2 gives y =
        ' yyyy - 1 and M2 = 15, while mm = 3 gives y = yyyy and M2 = 4.
        If (mm > 2) Then
            y = yyyy
            M2 = mm + 1
        Else
            y = yyyy - 1
            M2 = mm + 13
        End If

        jd = Int(365.25 * (y)) + Int(30.6001 * (M2)) + dd + 1720995

        jdm = dd + 31 * (mm + 12 * yyyy)
        ' jdm packs year, month and day into one increasing number; only above the threshold is
        ' the century correction A applied to the day count.
        If (jdm > 588829) Then
            A = Int(0.01 * y)
            jd = jd + 2 - A + Int(0.25 * A)
        End If
        jd = jd - 1721424
        ' Converts days to minutes: with h = 10 and m = 30 it adds 630 to jd * 1440. Main compares
        ' these minute values to check that start comes before end.
        jd = (jd * 24 * 60) + (h * 60) + m
        Return jd
    End Function

End Module
