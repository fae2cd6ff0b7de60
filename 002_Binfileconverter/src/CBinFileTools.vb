''' <summary>
''' Reads a .bin output file (fixed-length little-endian records: record 1 holds the number of
''' data records and the record length; each data record an Int32 time in minutes on the scale of
''' Module1.JulianDate and one Single per column) and writes it as a text file.
''' </summary>
Public Class CBinFileTools
    ' JulianDate("2000-01-01 00:00"), the anchor for turning minutes back into dates.
    Private Const Minutes2000 As Long = 1051374240

    Private binFile As String
    Private numRecords, numCols As Integer

    Public Sub New(ByVal binFileName As String)
        binFile = binFileName
        Using r As New System.IO.BinaryReader(System.IO.File.OpenRead(binFile))
            numRecords = r.ReadInt32()
            numCols = r.ReadInt32() \ 4 - 1
        End Using
    End Sub

    ''' <summary>
    ''' Writes every column of every record.
    ''' </summary>
    Public Sub SaveAsTextFile(ByVal textFileName As String, ByVal separator As String)
        Dim cols(numCols - 1) As String
        For c As Integer = 1 To numCols
            cols(c - 1) = CStr(c)
        Next
        SaveColumnsAsTextFile(textFileName, cols, "", -99, -99, separator)
    End Sub

    ''' <summary>
    ''' Writes the given 1-based columns, in the order given, of the records whose time lies
    ''' between startJulian and endJulian inclusive (-99 for both: every record). A reason for
    ''' writing no records is returned in UnableToProcess.
    ''' </summary>
    Public Sub SaveColumnsAsTextFile(ByVal textFileName As String, ByVal cols() As String, ByRef UnableToProcess As String, ByVal startJulian As Long, ByVal endJulian As Long, ByVal separator As String)
        Dim inv As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim allTimes As Boolean = (startJulian = -99 And endJulian = -99)
        Dim found As Integer = 0

        If cols Is Nothing OrElse cols.Length = 0 Then
            UnableToProcess = Now() & " CONV.EXE No valid columns to convert"
            Exit Sub
        End If

        Dim line(cols.Length) As String
        line(0) = "Date"
        For c As Integer = 0 To cols.Length - 1
            line(c + 1) = CStr(CInt(cols(c)))
        Next

        Dim values(numCols) As Single
        Using r As New System.IO.BinaryReader(System.IO.File.OpenRead(binFile)), w As New System.IO.StreamWriter(textFileName, False)
            w.WriteLine(Join(line, separator))
            r.BaseStream.Position = 4 * (numCols + 1)
            For rec As Integer = 1 To numRecords
                Dim t As Long = r.ReadInt32()
                For c As Integer = 1 To numCols
                    values(c) = r.ReadSingle()
                Next
                If allTimes Or (t >= startJulian And t <= endJulian) Then
                    found += 1
                    line(0) = New DateTime(2000, 1, 1).AddMinutes(t - Minutes2000).ToString("yyyy-MM-dd HH:mm", inv)
                    For c As Integer = 0 To cols.Length - 1
                        line(c + 1) = values(CInt(cols(c))).ToString(inv)
                    Next
                    w.WriteLine(Join(line, separator))
                End If
            Next
        End Using

        If found = 0 And Not allTimes Then
            UnableToProcess = Now() & " CONV.EXE No records in the specified period in " & binFile
        End If
    End Sub

End Class
