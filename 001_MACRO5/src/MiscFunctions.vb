Module MiscFunctions
    Public Function NumberOfRecords(ByRef rs As ADODB.Recordset) As Int16
        Dim cnt As Int16
        cnt = 0
        If rs.EOF = False Then
            ' Counting moves the cursor, so it is rewound afterwards; an empty recordset returns 0
            ' without moving.
            rs.MoveFirst()
            Do Until rs.EOF = True
                cnt = cnt + 1
                rs.MoveNext()
            Loop
            rs.MoveFirst()
        End If
        NumberOfRecords = cnt
    End Function
    '______________________________________________________________________
    'Name: JulianDate
    'Inputs:
    '       STRING [DTM]: This is the Date Time String as YYYYMMDD HH:NN:SS
    'Returns: Returns the Julian Number associated with the DTM
    'Description: This function takes in the DTM and determines the number
    'of minutes from the epoch that it is
    '_________________________________________________________________________
    Function JulianDate(ByVal dtm As String) As Int32
        Dim julDate As Int32 = 0
        Dim yr As Int32
        Dim mo As Int32
        Dim dy As Int32
        Dim hr As Int32
        Dim mn As Int32
        Dim yr_century As Int32
        Dim newMO As Int32
        Dim newYR As Int32
        Dim tmp As Int32


        dtm = Trim(dtm)
        ' Separators are removed so fixed positions work, e.g. "2024-03-05 14:30" becomes
        ' "202403051430"; any seconds after position 12 are ignored.
        dtm = Replace(dtm, " ", "", , , CompareMethod.Binary)
        dtm = Replace(dtm, ":", "", , , CompareMethod.Binary)
        dtm = Replace(dtm, "-", "", , , CompareMethod.Binary)
        dtm = Replace(dtm, "/", "", , , CompareMethod.Binary)
        yr = Val(Mid(dtm, 1, 4))
        mo = Val(Mid(dtm, 5, 2))
        dy = Val(Mid(dtm, 7, 2))
        hr = Val(Mid(dtm, 9, 2))
        mn = Val(Mid(dtm, 11, 2))
        If yr < 0 Then yr = yr + 1  'There is no YEAR 0
        ' January and February count as months 13 and 14 of the previous year, so the leap day
        ' falls at the end of the counted year.
        If mo > 2 Then
            newYR = yr
            newMO = mo + 1
        Else
            newYR = yr - 1
            newMO = mo + 13
        End If

        julDate = Int(365.25 * CDbl(newYR)) + Int(30.6001 * CDbl(newMO)) + CDbl(dy) + 1720995

        tmp = (dy + (31 * (mo + (12 * yr))))
        ' Dates after 15 Oct 1582, packed as day + 31*(month + 12*year), get the Gregorian century
        ' correction; earlier dates stay on the Julian calendar.
        If tmp > ((15 + (31 * (10 + 12 * 1582)))) Then
            yr_century = Int(0.01 * newYR)
            julDate = julDate + 2 - yr_century + Int(0.25 * yr_century)
        End If

        julDate = julDate - 1721424     'adjust for EPOCH
        'Add TimeValues
        'CONVERT DAYS TO MINUTES,HOUR TO MINUTES ADD THEM UP
        julDate = julDate * 24 * 60 + (CDbl(hr) * 60) + CDbl(mn)
        JulianDate = julDate

    End Function
End Module
