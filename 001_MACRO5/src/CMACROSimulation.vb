' Holds one MACRO simulation run as a set of parameter parts, each created with a reference back
' to this run. It moves that run between three places: a database reached through a shared ADODB
' connection, a parameter file, and a fixed-layout text file. Load and Save walk the parts in a
' fixed order, keyed by RunID, and Delete removes the run's rows table by table. WriteIndump
' builds the text file from eight sections in order; the last section holds dated change records
' for irrigation years and crops, sorted by the minute timestamps that JulianDate produces and
' formatted with the shared array writers. Clone makes a deep copy through binary serialization,
' which leaves the connection out.
Imports ADODB
Imports ADODB.CursorTypeEnum
Imports ADODB.LockTypeEnum

<Serializable()> _
Partial Public Class CMACROSimulation : Implements ICloneable

    ''' <summary>
    ''' Identifies the run in the database; Save sets it from the Run_ID table, and Delete and
    ''' WriteHeader read it.
    ''' </summary>
    Protected m_RunID As Short
    Protected m_Description As String
    Protected m_RunName As String
    ''' <summary>
    ''' Its TotalLayers sizes several things: the per-layer parameter blocks in the index, the gaps
    ''' between crop target positions, and the layer count written in the header.
    ''' </summary>
    Protected m_Properties As CProperties
    Protected m_Options As COptions
    Protected m_Outputs As COutputs
    Protected m_Setup As CSimulationSetup
    Protected m_CropParameters As CCropParameters
    Protected m_Irrigation As CIrrigationParameters
    Protected m_PhysicalParameters As CPhysicalParameters
    Protected m_SiteParameters As CSiteParameters
    Protected m_SoluteParameters As CSoluteParameters
    Protected m_TillageParameters As CTillageParameters
    Protected m_GeneralParameters As CGeneralParameters
    ''' <summary>
    ''' Excluded from serialization, so a copy made by Clone comes back with Nothing here;
    ''' deserialization does not run the As New initializer, so Load on such a copy returns False
    ''' until Connection is assigned.
    ''' </summary>
    <NonSerialized()> Protected m_DatabaseConnection As New ADODB.Connection

    Protected m_IBConditions As CInitBoundaryParameters

    Protected LinePos As Short

    Protected m_Modified As Boolean

    Protected m_Loaded As Boolean

    Private C_IDTSTARTINDEX As Integer
    Private C_HARVESTDAYINDEX As Integer
    Public m_pname() As String
    Public m_firstpos() As Short
    ''' <summary>
    ''' Running harvest day carried between passes of the crop loop in CreateCropChaparEntries. It
    ''' starts as the first crop's Iharv, and once each crop's change date is placed it takes that
    ''' crop's Iharv for the next pass.
    ''' </summary>
    Private m_Harvestday As Integer


    ''' <summary>
    ''' Replaces the connection made by the field initializer with the caller's cn, then creates
    ''' every parameter part with a reference to this run so the parts can reach it; the run counts
    ''' as not loaded until Load succeeds.
    ''' </summary>
    Public Sub New(ByVal cn As ADODB.Connection)
        m_DatabaseConnection = cn
        m_Properties = New CProperties(Me)
        m_Options = New COptions(Me)
        m_Outputs = New COutputs(Me)
        m_Setup = New CSimulationSetup(Me)
        m_CropParameters = New CCropParameters(Me)
        m_Irrigation = New CIrrigationParameters(Me)
        m_PhysicalParameters = New CPhysicalParameters(Me)
        m_SiteParameters = New CSiteParameters(Me)
        m_SoluteParameters = New CSoluteParameters(Me)
        m_TillageParameters = New CTillageParameters(Me)
        m_GeneralParameters = New CGeneralParameters(Me)
        m_IBConditions = New CInitBoundaryParameters(Me)
        m_Loaded = False
    End Sub

    ''' <summary>
    ''' Hands this run to a CParameterFile, which does the writing; the method below reads a file
    ''' back through the same class.
    ''' </summary>
    Public Sub SaveToParameterFile(ByVal filename As String)
        Dim parfile As New CParameterFile(Me)
        parfile.WriteParameterFile(filename)

    End Sub

    Public Sub LoadFromParameterFile(ByVal filename As String)
        Dim parfile As New CParameterFile(Me)
        parfile.ReadParameterFile(filename)

    End Sub

    ''' <summary>
    ''' Load sets this True only when all of its part loads finish; a failed Load leaves the old
    ''' value in place.
    ''' </summary>
    Public Property Loaded() As Boolean
        Get
            Loaded = m_Loaded
        End Get
        Set(ByVal Value As Boolean)
            m_Loaded = Value
        End Set
    End Property

    Public Property IBConditions() As CInitBoundaryParameters
        Get
            IBConditions = m_IBConditions
        End Get
        Set(ByVal Value As CInitBoundaryParameters)
            m_IBConditions = Value
        End Set
    End Property


    Public Property GeneralParameters() As CGeneralParameters
        Get
            GeneralParameters = m_GeneralParameters
        End Get
        Set(ByVal Value As CGeneralParameters)
            m_GeneralParameters = Value
        End Set
    End Property

    Public Property TillageParameters() As CTillageParameters
        Get
            TillageParameters = m_TillageParameters
        End Get
        Set(ByVal Value As CTillageParameters)
            m_TillageParameters = Value
        End Set
    End Property


    Public Property SoluteParameters() As CSoluteParameters
        Get
            SoluteParameters = m_SoluteParameters
        End Get
        Set(ByVal Value As CSoluteParameters)
            m_SoluteParameters = Value
        End Set
    End Property

    Public Property SiteParameters() As CSiteParameters
        Get
            SiteParameters = m_SiteParameters
        End Get
        Set(ByVal Value As CSiteParameters)
            m_SiteParameters = Value
        End Set
    End Property


    Public Property PhysicalParameters() As CPhysicalParameters
        Get
            PhysicalParameters = m_PhysicalParameters
        End Get
        Set(ByVal Value As CPhysicalParameters)
            m_PhysicalParameters = Value
        End Set
    End Property

    Public Property Irrigation() As CIrrigationParameters
        Get
            Irrigation = m_Irrigation
        End Get
        Set(ByVal Value As CIrrigationParameters)
            m_Irrigation = Value
        End Set
    End Property

    Public Property CropParameters() As CCropParameters
        Get

            CropParameters = m_CropParameters
        End Get
        Set(ByVal Value As CCropParameters)
            m_CropParameters = Value
        End Set
    End Property

    Public Property Setup() As CSimulationSetup
        Get
            Setup = m_Setup
        End Get
        Set(ByVal Value As CSimulationSetup)
            m_Setup = Value
        End Set
    End Property

    Public Property Outputs() As COutputs
        Get
            Outputs = m_Outputs
        End Get
        Set(ByVal Value As COutputs)
            m_Outputs = Value
        End Set
    End Property

    Public Property Options() As COptions
        Get
            Options = m_Options
        End Get
        Set(ByVal Value As COptions)
            m_Options = Value
        End Set
    End Property


    ''' <summary>
    ''' Simulation properties (soil, layers etc.)
    ''' </summary>
    ''' <value>CProperties object</value>
    ''' <returns>CProperties object</returns>
    ''' <remarks>Simulation properties (soil, layers etc.)</remarks>
    Public Overridable Property Properties() As CProperties
        Get
            Properties = m_Properties
        End Get
        Set(ByVal Value As CProperties)
            m_Properties = Value
        End Set
    End Property

    Public Property RunName() As String
        Get
            RunName = m_RunName
        End Get
        Set(ByVal Value As String)
            m_RunName = Value
        End Set
    End Property


    Public Property Description() As String
        Get
            Description = m_Description
        End Get
        Set(ByVal Value As String)
            m_Description = Value
        End Set
    End Property

    Public Property RunID() As Short
        Get
            RunID = m_RunID
        End Get
        Set(ByVal Value As Short)
            m_RunID = Value
        End Set
    End Property

    Public Property Connection() As ADODB.Connection
        Get
            Connection = m_DatabaseConnection
        End Get
        Set(ByVal Value As ADODB.Connection)
            m_DatabaseConnection = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads every part from the database in a fixed order and returns True only if none of them
    ''' throws. The exception is swallowed, and parts loaded before it keep their new data, so a
    ''' False result can leave the run half filled.
    ''' </summary>
    Public Overridable Function Load() As Boolean
        ' Without a connection no part can load, so this returns early without touching m_Loaded.
        If IsNothing(Connection) Then
            Load = False
            Exit Function
        End If

        Try

            m_Options.LoadOptions()
            m_IBConditions.LoadIB()
            m_CropParameters.LoadCrops()
            m_PhysicalParameters.LoadPhysicalParameters()
            m_Properties.LoadProperties()
            m_Setup.LoadSetup()
            m_GeneralParameters.LoadGeneral()
            m_SoluteParameters.LoadSolute()
            m_SiteParameters.LoadSite()
            m_Irrigation.LoadIrrigation()
            m_TillageParameters.LoadTillage()
            m_Outputs.LoadOutput()
            ' Reached only after the last part load has succeeded.
            m_Loaded = True
            Load = True
        Catch ex As Exception
            Load = False
        End Try


    End Function

    Public Overridable Sub Execute()

    End Sub

    ''' <summary>
    ''' Builds the text file section by section. The first write creates or overwrites the file and
    ''' every later write appends, so the call order here is the section order in the file.
    ''' Encoding.ASCII turns any character outside that range, in names or file paths, into a
    ''' question mark.
    ''' </summary>
    Public Overridable Sub WriteIndump(ByRef filename As String)
        My.Computer.FileSystem.WriteAllText(filename, WriteHeader(), False, System.Text.Encoding.ASCII)
        My.Computer.FileSystem.WriteAllText(filename, WriteParameterValues(), True, System.Text.Encoding.ASCII)
        My.Computer.FileSystem.WriteAllText(filename, WriteParameterIndex(), True, System.Text.Encoding.ASCII)
        My.Computer.FileSystem.WriteAllText(filename, WriteParameterNamesAndGroup(), True, System.Text.Encoding.ASCII)

        My.Computer.FileSystem.WriteAllText(filename, WriteOutput(), True, System.Text.Encoding.ASCII)
        My.Computer.FileSystem.WriteAllText(filename, WriteSwitches(), True, System.Text.Encoding.ASCII)
        My.Computer.FileSystem.WriteAllText(filename, WriteStuffAtTheEnd(), True, System.Text.Encoding.ASCII)
        My.Computer.FileSystem.WriteAllText(filename, WriteCHAPAR(), True, System.Text.Encoding.ASCII)

    End Sub

    ''' <summary>
    ''' Turns a date-time string into whole minutes on one continuous scale, so timestamps from
    ''' different calls can be compared and sorted directly.
    ''' </summary>
    Function JulianDate(ByVal dtm As String) As Integer
        Dim J, K2, IG, IA, IM, id, year, hour, min As Integer
        Dim jd As Integer = 0
        Dim idate As Integer

        dtm = Trim(dtm)
        dtm = Replace(dtm, " ", "")
        dtm = Replace(dtm, ":", "")
        dtm = Replace(dtm, "-", "")
        dtm = Replace(dtm, "/", "")
        ' After spaces, colons, hyphens and slashes are stripped, characters 1-4, 5-6, 7-8, 9-10
        ' and 11-12 are read as year, month, day, hour and minute. Val gives 0 for an empty piece,
        ' so a plain yyyyMMdd string reads as midnight.
        year = CInt(Val(Mid(dtm, 1, 4)))
        IM = CInt(Val(Mid(dtm, 5, 2)))
        id = CInt(Val(Mid(dtm, 7, 2)))
        hour = CInt(Val(Mid(dtm, 9, 2)))
        min = CInt(Val(Mid(dtm, 11, 2)))

        If year < 0 Then
            year = year + 1
        End If

        ' January and February count as months 13 and 14 of the previous year, so the 30.6001
        ' month factor works on a year that begins in March; for 2000-01-01 this gives IA = 1999
        ' and IG = 14.
        If IM > 2 Then
            IA = year
            IG = IM + 1
        Else
            IA = year - 1
            IG = IM + 13
        End If
        ' Day number before the Gregorian correction. For 2000-01-01, Int(365.25*1999) = 730134
        ' and Int(30.6001*14) = 428, giving 730134 + 428 + 1 + 1720995 = 2451558.
        K2 = CInt(Int(365.25 * IA) + Int(30.6001 * IG) + id + 1720995.0#)
        idate = id + 31 * (IM + 12 * year)
        ' idate packs the date as day + 31*(month + 12*year), and 15 October 1582 gives exactly
        ' 588829, so only later dates get the century correction. For 2000-01-01, idate is 744032,
        ' J is 19, and K2 becomes 2451558 + 2 - 19 + 4 = 2451545.
        If idate > 588829 Then
            J = CInt(Int(0.01 * IA))
            K2 = CInt(K2 + 2 - J + Int(0.25 * J))
        End If
        ' After the offset is taken off, the day count is scaled to minutes and the hour and
        ' minute are added: 2000-01-01 00:00 gives 730121 * 1440 = 1051374240. The Integer result
        ' overflows once the day count passes about 1491308.
        K2 = K2 - 1721424
        K2 = K2 * 24 * 60 + hour * 60 + min
        JulianDate = K2

    End Function

    ''' <summary>
    ''' Builds two dated change records for each irrigation year after the first that has events.
    ''' Every record targets the same 601 positions, taken from the first year's first irrigation
    ''' StartIndex. Its value array is six blocks of MaxMin.IrrigationEvents entries (day, amount,
    ''' start, end, Zfint, Conci), each padded with zeros after the real events, followed by the
    ''' event count.
    ''' </summary>
    Private Sub CreateIrrigationChaparEntries(ByRef entries As CChaparEntries)
        Dim d As Date

        Dim YearIndex As Short
        Dim count1 As Integer

        Dim IIU, IRR As Short
        Dim NYR As Integer
        Dim I, J As Short
        Dim ITEMINW() As Short
        Dim PAR() As Single
        Dim OLDPAR As Single
        ReDim ITEMINW(600)
        ReDim PAR(601)
        Dim strIndump As String = ""
        Dim LastIrr As CChaparEntry

        ' YearIndex is the calendar year of the first year handled, one after the start year. It
        ' advances only when a year produces records, so a year without events does not move it.
        NYR = m_Irrigation.IrrigationYears.Count
        YearIndex = m_Setup.StartDate.Year + 1
        count1 = 0

        ' ITEMINW takes 100 consecutive positions from the base StartIndex, skips the next three,
        ' takes 500 more and ends with one at base + 611. With base 1000 that is 1000-1099,
        ' 1103-1602 and 1611: 601 entries in slots 0 to 600.
        For IIU = m_Irrigation.IrrigationYears.Item(1).Irrigations(1).StartIndex To m_Irrigation.IrrigationYears.Item(1).Irrigations(1).StartIndex + 99
            ITEMINW(count1) = IIU
            count1 = count1 + 1
        Next
        For IIU = m_Irrigation.IrrigationYears.Item(1).Irrigations(1).StartIndex + 99 + 4 To m_Irrigation.IrrigationYears.Item(1).Irrigations(1).StartIndex + 99 + 4 + 499
            ITEMINW(count1) = IIU
            count1 = count1 + 1
        Next

        ITEMINW(count1) = m_Irrigation.IrrigationYears.Item(1).Irrigations(1).StartIndex + 99 + 4 + 499 + 9

        ' Years are numbered from 1 in IrrigationYears; year 1 supplies only the base position
        ' used above and gets no records of its own.
        For IRR = 2 To NYR
            J = 0
            If Irrigation.IrrigationYears.Item(IRR).Irrigations.Count > 0 Then
                For I = 1 To m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Count
                    AddValue(m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Item(I).Irrday, PAR, J)
                Next
                ' Zero padding keeps each block exactly MaxMin.IrrigationEvents long, so a value's
                ' slot depends only on its block and its event number, and one position list fits
                ' every year.
                For I = 1 To MaxMin.IrrigationEvents - (m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Count)
                    AddValue(0.0!, PAR, J)
                Next

                For I = 1 To m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Count
                    AddValue(m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Item(I).Amir, PAR, J)
                Next
                For I = 1 To MaxMin.IrrigationEvents - (m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Count)
                    AddValue(0.0!, PAR, J)
                Next

                For I = 1 To m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Count
                    AddValue(m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Item(I).Irrstart, PAR, J)
                Next
                For I = 1 To MaxMin.IrrigationEvents - (m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Count)
                    AddValue(0.0!, PAR, J)
                Next

                For I = 1 To m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Count
                    AddValue(m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Item(I).Irrend, PAR, J)
                Next
                For I = 1 To MaxMin.IrrigationEvents - (m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Count)
                    AddValue(0.0!, PAR, J)
                Next
                For I = 1 To m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Count
                    AddValue(m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Item(I).Zfint, PAR, J)
                Next
                For I = 1 To MaxMin.IrrigationEvents - (m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Count)
                    AddValue(0.0!, PAR, J)
                Next
                For I = 1 To m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Count
                    AddValue(m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Item(I).Conci, PAR, J)
                Next
                For I = 1 To MaxMin.IrrigationEvents - (m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Count)
                    AddValue(0.0!, PAR, J)
                Next
                ' When MaxMin.IrrigationEvents is 100, the six blocks fill slots 0 to 599 and this
                ' count lands in slot 600, the last slot WriteParameterArray writes for a 602-slot
                ' array.
                AddValue(m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Count, PAR, J)

                'first irrigation is entered
                LastIrr = New CChaparEntry

                ' First record of the year: one minute after midnight on 1 January of YearIndex,
                ' since the yyyy0101 string reads as midnight and 1 is added.
                LastIrr.JulianDate = JulianDate(CStr(YearIndex) & "0101") + 1
                ' A record is a header line, the minute timestamp indented two spaces, then the
                ' position block and the value block, each headed by its count of 601.
                strIndump = strIndump & "23 1" & vbCrLf
                strIndump = strIndump & "  " & LastIrr.JulianDate & vbCrLf
                strIndump = strIndump & "101 601" & vbCrLf
                strIndump = strIndump & WriteIntegerArray(10, ITEMINW)
                strIndump = strIndump & "102 601" & vbCrLf
                ' The first record goes out with slot 600 (UBound - 1) set to zero, and the saved
                ' value is put back afterwards, so only the second record carries the real value
                ' from that slot.
                OLDPAR = PAR(UBound(PAR) - 1)
                PAR(UBound(PAR) - 1) = 0.0!

                strIndump = strIndump & WriteParameterArray(10, PAR, "0.0000E+00")
                LastIrr.IndumpString = strIndump
                entries.Add(LastIrr)

                ' Cleared so the second record's text does not repeat the first one's.
                strIndump = ""

                PAR(UBound(PAR) - 1) = OLDPAR

                'then we add the end irrigation point
                d = New Date(YearIndex, 1, 1)

                LastIrr = New CChaparEntry

                ' Second record, dated from the year's first event. d plus Irrday - 2 days is the
                ' day before day-of-year Irrday, and 1441 minutes moves it to 00:01 on that day.
                ' With YearIndex 2001 and Irrday 100, d becomes 9 April and the record falls at
                ' 00:01 on 10 April, day 100.
                LastIrr.JulianDate = JulianDate(d.AddDays(CInt(m_Irrigation.IrrigationYears.Item(IRR).Irrigations.Item(1).Irrday - 2)).ToString("yyyyMMdd")) + 1441
                YearIndex = YearIndex + 1

                strIndump = strIndump & "23 1" & vbCrLf
                strIndump = strIndump & "  " & LastIrr.JulianDate & vbCrLf
                strIndump = strIndump & "101 601" & vbCrLf
                strIndump = strIndump & WriteIntegerArray(10, ITEMINW)
                strIndump = strIndump & "102 601" & vbCrLf

                strIndump = strIndump & WriteParameterArray(10, PAR, "0.0000E+00")
                LastIrr.IndumpString = strIndump
                entries.Add(LastIrr)
                strIndump = ""
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gathers irrigation records first and crop records second, orders them by minute timestamp
    ''' and joins their text in that order; with no records the section is an empty string.
    ''' </summary>
    Protected Overridable Function WriteCHAPAR() As String
        Dim ent As CChaparEntries
        Dim i As Integer
        Dim strChapar As String = ""

        ent = New CChaparEntries

        CreateIrrigationChaparEntries(ent)
        CreateCropChaparEntries(ent)
        ' SortByDate reads Item(1) without checking, so it is only called when at least one record
        ' exists.
        If ent.Count > 0 Then

            SortByDate(ent)
        End If
        For i = 1 To ent.Count

            strChapar = strChapar & ent.Item(i).IndumpString
        Next
        WriteCHAPAR = strChapar
    End Function

    ''' <summary>
    ''' Insertion sort into a fresh collection. Each entry after the first is handed to Add together
    ''' with the position of the first sorted entry whose timestamp is strictly later, or added
    ''' plainly when none is later. An equal timestamp is not "less", so the scan moves on past
    ''' entries with the same time. Work grows with the square of the count.
    ''' </summary>
    Public Sub SortByDate(ByRef chaparentries As CChaparEntries)
        Dim ID As Short
        Dim added As Boolean
        Dim bb As Integer
        Dim SortedEntries As CChaparEntries
        Dim MaxID As Integer

        SortedEntries = New CChaparEntries
        'first entry goes into the new collection as its only member
        MaxID = chaparentries.Count
        With chaparentries
            'Check all entries except the first:

            SortedEntries.Add(.Item(1))

            For ID = 2 To MaxID
                'Indicates whether the current entry has been inserted into the sorted collection
                added = False
                'search for the first value greater than current entry
                For bb = 1 To SortedEntries.Count

                    If .Item(ID).JulianDate < SortedEntries.Item(bb).JulianDate Then
                        'current entry is less than some value already in the array

                        SortedEntries.Add(.Item(ID), CStr(bb))
                        added = True
                        Exit For
                    End If
                Next
                If added = False Then
                    'value is greater than item already in SortedEntries--puts at end of array
                    SortedEntries.Add(.Item(ID))
                End If

            Next
        End With
        ' ByRef lets the sorted collection replace the caller's reference; the old collection
        ' object itself is not reordered.
        chaparentries = SortedEntries

    End Sub

    ''' <summary>
    ''' Writes npars consecutive positions, starting at start, into varindex from slot ind,
    ''' advancing ind. It then moves start past those positions and gap more: start 500 with npars
    ''' 10 and gap 106 fills 500-509 and leaves start at 616.
    ''' </summary>
    Private Sub SetIndex(ByRef start As Integer, ByVal npars As Integer, ByVal gap As Integer, ByRef ind As Integer, ByRef varindex() As Short)
        Dim a As Integer
        For a = start To start - 1 + npars
            varindex(ind) = a
            ind = ind + 1
        Next
        start = start + npars - 1 + gap + 1
    End Sub

    ''' <summary>
    ''' Builds one dated change record for each crop after the first. Each record lists 27 target
    ''' positions, worked out from the first crop's StartIndex and the layer count, and 27 values
    ''' from that crop in the same order.
    ''' </summary>
    Private Sub CreateCropChaparEntries(ByRef entries As CChaparEntries)
        Dim D, NCRP As Integer
        Dim id, J As Short
        Dim PAR() As Single
        Dim strChapar As String = ""
        Dim cropEntry As CChaparEntry
        Dim ITEMCRP() As Short
        ReDim ITEMCRP(26)
        ReDim PAR(27)
        Dim dd As Date 'used to generate dates
        Dim NHOR As Integer 'number of compartment
        Dim tempdate As Date
        Dim ICASHF As Integer


        ' NHOR sizes some of the gaps between position groups, so the target positions change with
        ' the current layer count.
        NCRP = m_CropParameters.Crops.Count
        NHOR = m_Properties.TotalLayers


        tempdate = New Date(m_Setup.StartDate.Year, m_Setup.StartDate.Month, m_Setup.StartDate.Day)
        tempdate = tempdate.AddHours(m_Setup.StartDate.Hour)
        tempdate = tempdate.AddMinutes(m_Setup.StartDate.Minute)
        ' D is the run start in JulianDate minutes plus one, used below as the earliest time a
        ' crop record may take.
        D = JulianDate(tempdate.ToString("yyyy-MM-dd HH:mm")) + 1
        ' dd starts at 1 January of the start year, so crop 2 is dated in that year and each later
        ' crop in the year after the previous record's date.
        dd = New Date(m_Setup.StartDate.Year, 1, 1)

        m_Harvestday = m_CropParameters.Crops.Item(1).Iharv



        'now the rest of them
        For id = 2 To NCRP
            With m_CropParameters
                ' The date for crop id comes from the previous crop's harvest day. dd advances by
                ' that day plus 1, and by one day more when this crop's Iharv is below its Idstart
                ' but not below the previous crop's Iharv. With a previous Iharv of 250, a start
                ' year of 2000 and the condition false, dd becomes 8 September 2000.
                If (.Crops.Item(id).Iharv < .Crops.Item(id).Idstart) And (.Crops.Item(id).Iharv >= .Crops.Item(id - 1).Iharv) Then
                    m_Harvestday = m_Harvestday + 1
                End If
                dd = dd.AddDays(m_Harvestday + 1)
                m_Harvestday = .Crops.Item(id).Iharv
            End With
            cropEntry = New CChaparEntry

            ' JulianDate strips the colons and spaces, so this gives midnight of dd in minutes.
            cropEntry.JulianDate = JulianDate(dd.ToString("yyyy:MM:dd HH:mm"))
            ' A crop record cannot come before the run start; anything earlier is placed at D + 1,
            ' two minutes after the start minute.
            If cropEntry.JulianDate < D Then cropEntry.JulianDate = D + 1

            ' ICASHF restarts at 0 so each record rewrites ITEMCRP from slot 0, and J is about to
            ' be reused as the running position for SetIndex.
            J = 0
            ICASHF = 0

            strChapar = strChapar & "23 1" & vbCrLf
            strChapar = strChapar & "  " & cropEntry.JulianDate & vbCrLf

            strChapar = strChapar & "101 27" & vbCrLf

            With m_CropParameters
                ' Positions always start from the first crop's StartIndex, so every crop record
                ' targets the same positions. The eight calls take 10+3+5+2+1+2+2+2 = 27
                ' positions, filling ITEMCRP slots 0 to 26.
                J = .Crops.Item(1).StartIndex

                SetIndex(J, 10, 1 + NHOR + 100, ICASHF, ITEMCRP)  'note that we skip to root density location
                SetIndex(J, 3, 500 + 3, ICASHF, ITEMCRP) 'cover
                SetIndex(J, 5, 1, ICASHF, ITEMCRP) 'skip lid
                SetIndex(J, 2, 1 + NHOR, ICASHF, ITEMCRP) 'solute parameters, etc.
                SetIndex(J, 1, 2, ICASHF, ITEMCRP)
                SetIndex(J, 2, 1, ICASHF, ITEMCRP)
                SetIndex(J, 2, 86 + 7 * NHOR, ICASHF, ITEMCRP) 'jump over main crop parameters
                SetIndex(J, 2, 0, ICASHF, ITEMCRP)

            End With

            ' With 27 slots, WriteIntegerArray writes two lines of 10 and one of 7.
            strChapar = strChapar & WriteIntegerArray(10, ITEMCRP)
            strChapar = strChapar & "102 27" & vbCrLf


            'note:  horizon dependent lists are with horizon as inner index

            J = 0

            ' J was reset to 0, so PAR slots 0 to 26 get these 27 values in the order of the 27
            ' positions built above; the first ten values go to the first ten positions, and so
            ' on.
            AddValue(m_CropParameters.Crops.Item(id).Rootinit, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Rootmax, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Rootdep, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Cform, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Rpin, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Waten, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Critair, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Beta, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Cancap, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Zalp, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Idstart, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Idmax, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Iharv, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Zhmin, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Laic, PAR, J) 'never had a value originally; assume set to zero
            AddValue(m_CropParameters.Crops.Item(id).Laimin, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Laimax, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Zdatemin, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Dform, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Laihar, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Hmax, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Rsmin, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Atten, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Hcrop, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Rsurf, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Ri50, PAR, J)
            AddValue(m_CropParameters.Crops.Item(id).Vpd50, PAR, J)


            ' PAR has 28 slots, but WriteParameterArray writes one fewer than the array holds, so
            ' exactly slots 0 to 26 go out: two lines of 10 and one of 7.
            strChapar = strChapar & WriteParameterArray(10, PAR, "0.0000E+00")
            cropEntry.IndumpString = strChapar
            entries.Add(cropEntry)
            strChapar = ""
            ' The next crop's date is counted from 1 January of the year after this record's date.
            dd = New Date(dd.Year + 1, 1, 1)
        Next
    End Sub

    ''' <summary>
    ''' Writes the fixed trailing records. These are the simulation period and output interval in
    ''' JulianDate minutes, then each configured input file name after a record line that ends in
    ''' its length, plus fixed names for the other files.
    ''' </summary>
    Protected Function WriteStuffAtTheEnd() As String
        Dim outputInterval, startMinutes, endMinutes As Integer
        Dim strEnd As String = ""
        strEnd = strEnd & "24   1" & vbCrLf
        strEnd = strEnd & vbCrLf
        strEnd = strEnd & "26   0" & vbCrLf
        strEnd = strEnd & "            0" & vbCrLf
        strEnd = strEnd & "25    0" & vbCrLf
        startMinutes = JulianDate(m_Setup.StartDate.ToString("yyyy-MM-dd HH:mm"))
        endMinutes = JulianDate(m_Setup.EndDate.ToString("yyyy-MM-dd HH:mm"))
        ' Output interval in minutes is outintm plus Outintd whole days of 1440 minutes, so
        ' Outintd = 1 and outintm = 30 gives 1470.
        outputInterval = m_Setup.outintm + m_Setup.Outintd * 1440
        ' Len of an Integer returns its storage size, 4, not its digit count, so the gaps here are
        ' always 9 and 16 spaces whatever the values are.
        strEnd = strEnd & "  " & startMinutes & Space(13 - Len(startMinutes)) & endMinutes & Space(20 - Len(endMinutes)) & outputInterval & vbCrLf
        ' Str puts a leading space before a non-negative number, so a 12-character name gives "31
        ' 12"; the CStr used for record 39 adds no such space.
        strEnd = strEnd & "31 " & Str(Len(m_Setup.RainfallFile)) & vbCrLf
        strEnd = strEnd & m_Setup.RainfallFile & vbCrLf
        strEnd = strEnd & "32 11" & vbCrLf
        strEnd = strEnd & "TESTING.PAR" & vbCrLf
        strEnd = strEnd & "33  9" & vbCrLf
        strEnd = strEnd & "MACRO.TRA" & vbCrLf
        strEnd = strEnd & "34  9" & vbCrLf
        strEnd = strEnd & "MACRO.INI" & vbCrLf
        strEnd = strEnd & "35  9" & vbCrLf
        strEnd = strEnd & "MACRO.FIN" & vbCrLf
        strEnd = strEnd & "36  0" & vbCrLf
        strEnd = strEnd & "37  0" & vbCrLf
        strEnd = strEnd & "38 " & Str(Len(m_Setup.MetFile)) & vbCrLf
        strEnd = strEnd & m_Setup.MetFile & vbCrLf
        strEnd = strEnd & "39 " & CStr(Len(m_Setup.DateFile)) & vbCrLf
        strEnd = strEnd & m_Setup.DateFile & vbCrLf
        strEnd = strEnd & "40 " & Str(Len(m_Setup.DrivingFile)) & vbCrLf
        strEnd = strEnd & m_Setup.DrivingFile & vbCrLf
        strEnd = strEnd & "41 " & Str(Len(m_Setup.TensionFile)) & vbCrLf
        strEnd = strEnd & m_Setup.TensionFile & vbCrLf
        strEnd = strEnd & "50  0" & vbCrLf
        strEnd = strEnd & vbCrLf
        strEnd = strEnd & "60  0" & vbCrLf
        strEnd = strEnd & "      -15303" & vbCrLf
        strEnd = strEnd & "61  0" & vbCrLf
        strEnd = strEnd & "           0" & vbCrLf
        WriteStuffAtTheEnd = strEnd

    End Function

    ''' <summary>
    ''' Writes 35 switch values, then the 35 switch names. Entries 2, 3, 14 and 26 are always 1 and
    ''' entry 23 is always 0, whatever Options holds; every other entry copies its Options field.
    ''' </summary>
    Protected Function WriteSwitches() As String
        Dim strSwitch As String
        Dim values(35) As Short
        Dim names(35) As String

        strSwitch = ""

        names(0) = "Averagex"
        names(1) = "Averaget"
        names(2) = "Averageg"
        names(3) = "Averaged"
        names(4) = "Outforn"
        names(5) = "Instate"
        names(6) = "Outstate"
        names(7) = "Drivpg"
        names(8) = "Lisallv"
        names(9) = "Chapar"
        names(10) = "Addsim"
        names(11) = "Validpg"
        names(12) = "Solute"
        names(13) = "Rainfall"
        names(14) = "Nitrate"
        names(15) = "Irrigate"
        names(16) = "Crop"
        names(17) = "Tiledrain"
        names(18) = "Boundary"
        names(19) = "Initial"
        names(20) = "Evaporate"
        names(21) = "Driving"
        names(22) = "Metabolit"
        names(23) = "Colloid"
        names(24) = "Immobile "
        names(25) = "Massunits"
        names(26) = "Hysteres"
        names(27) = "Hydraulic"
        names(28) = "Managemen"
        names(29) = "Crust"
        names(30) = "Kinetic"
        names(31) = "Upstream"
        names(32) = "Specout"
        names(33) = "Degkin"
        names(34) = "VarTen"


        With m_Options
            values(0) = .sw_averagex
            values(1) = .sw_averaget
            values(2) = 1
            values(3) = 1
            values(4) = .sw_outforn
            values(5) = .sw_instate
            values(6) = .sw_outstate
            values(7) = .sw_drivpg
            values(8) = .sw_lisallv
            values(9) = .sw_chapar
            values(10) = .sw_addsim
            values(11) = .sw_validpg
            values(12) = .sw_solute
            values(13) = .sw_rainfall
            values(14) = 1 'nitrate is always on now
            values(15) = .sw_irrigate
            values(16) = .sw_crop
            values(17) = .sw_tiledrain
            values(18) = .sw_boundary
            values(19) = .sw_initial
            values(20) = .sw_evaporate
            values(21) = .sw_driving
            values(22) = .sw_metabolite
            values(23) = 0 'colloid is always off now
            values(24) = .sw_immobile
            values(25) = .sw_massunits
            values(26) = 1 'hysteresis is always on now
            values(27) = .sw_hydraulic
            values(28) = .sw_management
            values(29) = .sw_crust
            values(30) = .sw_kinetic
            values(31) = .sw_upstream
            values(32) = .sw_specout
            values(33) = .sw_degkin
            values(34) = .sw_vartension
        End With

        ' With 35 values per line, WriteSwitchIntegerArray puts slots 0 to 34 on one line. The
        ' array's extra slot 35 leaves a remainder of 1, below that writer's threshold for a
        ' partial line, so it is not written.
        strSwitch = strSwitch & " 5             35" & vbCrLf
        strSwitch = strSwitch & WriteSwitchIntegerArray(35, values)

        strSwitch = strSwitch & " 6             35" & vbCrLf
        ' Nine-character columns, eight names per line: the 36 slots give four full lines and a
        ' last line of four. Slot 35 holds no name and comes out as nine spaces. WriteStringArray
        ' pads or cuts the names inside this array itself.
        strSwitch = strSwitch & WriteStringArray(8, names, 9)


        WriteSwitches = strSwitch
    End Function

    ''' <summary>
    ''' For each output group X, T, G and D in turn, writes the group's name list from the
    ''' resources, then the selected positions, then the enabled positions. Each group's index
    ''' builder therefore runs twice, once for each list.
    ''' </summary>
    Protected Overridable Function WriteOutput() As String
        Dim res As Resources.ResourceManager
        Dim strOutput As String
        ' The resource set is looked up by its full name in this class's assembly. GetString
        ' returns Nothing for a missing name, which concatenates as an empty string and leaves a
        ' bare line break.
        res = New Resources.ResourceManager("MACRO5.IndumpResources", GetType(CMACROSimulation).Assembly)
        strOutput = ""
        strOutput = strOutput & res.GetString("strOutputNamesX") & vbCrLf

        strOutput = strOutput & WriteSelected("X")
        strOutput = strOutput & WriteEnabled("X")
        strOutput = strOutput & res.GetString("strOutputNamesT") & vbCrLf

        strOutput = strOutput & WriteSelected("T")
        strOutput = strOutput & WriteEnabled("T")
        strOutput = strOutput & res.GetString("strOutputNamesG") & vbCrLf
        strOutput = strOutput & WriteSelected("G")
        strOutput = strOutput & WriteEnabled("G")
        strOutput = strOutput & res.GetString("strOutputNamesD") & vbCrLf
        strOutput = strOutput & WriteSelected("D")
        strOutput = strOutput & WriteEnabled("D")

        WriteOutput = strOutput

    End Function


    ''' <summary>
    ''' Any group code other than the four listed yields an empty string.
    ''' </summary>
    Private Function WriteSelected(ByRef grp As String) As String
        Select Case grp
            Case "X"
                WriteSelected = WriteSelectedX()
            Case "T"
                WriteSelected = WriteSelectedT()
            Case "G"
                WriteSelected = WriteSelectedG()
            Case "D"
                WriteSelected = WriteSelectedD()
            Case Else
                WriteSelected = ""
        End Select
    End Function

    ''' <summary>
    ''' The header line carries the count. With nothing selected the count is 0, and the single
    ''' placeholder 0 returned by the index builder is dropped, so no position line follows.
    ''' </summary>
    Private Function WriteSelectedX() As String
        Dim n As Integer
        Dim indexes As String = SelectedIndexesX(n)
        If n = 0 Then
            indexes = ""
        End If
        WriteSelectedX = " 19            " & CStr(n) & vbCrLf & indexes
    End Function

    Private Function WriteSelectedT() As String
        Dim n As Integer
        Dim indexes As String = SelectedIndexesT(n)
        If n = 0 Then
            indexes = ""
        End If
        WriteSelectedT = " 20            " & CStr(n) & vbCrLf & indexes
    End Function

    Private Function WriteSelectedG() As String
        Dim n As Integer
        Dim indexes As String = SelectedIndexesG(n)
        If n = 0 Then
            indexes = ""
        End If
        WriteSelectedG = " 21            " & CStr(n) & vbCrLf & indexes
    End Function


    Private Function WriteSelectedD() As String
        Dim n As Integer
        Dim indexes As String = SelectedIndexesD(n)
        If n = 0 Then
            indexes = ""
        End If
        WriteSelectedD = " 22            " & CStr(n) & vbCrLf & indexes
    End Function


    ''' <summary>
    ''' Collects the positions of the selected X outputs and returns them formatted eight per line,
    ''' with n set to how many there are. A single output takes one position; a layered output takes
    ''' start + layer - 1 for each selected layer, and the layered starts sit 200 apart.
    ''' </summary>
    Private Function SelectedIndexesX(ByRef n As Integer) As String
        Dim varnumbers(2610) As Short
        Dim a2, count As Integer, f As Integer
        With m_Outputs
            count = 0
            If .GetOutput("THETA").Selected Then AddLayeredIndex(.GetOutput("THETA"), 1, varnumbers, count)
            If .GetOutput("THETI").Selected Then AddLayeredIndex(.GetOutput("THETI"), 201, varnumbers, count)
            If .GetOutput("THETT").Selected Then AddLayeredIndex(.GetOutput("THETT"), 401, varnumbers, count)
            If .GetOutput("TMPOR").Selected Then AddLayeredIndex(.GetOutput("TMPOR"), 601, varnumbers, count)
            If .GetOutput("CPSI").Selected Then AddLayeredIndex(.GetOutput("CPSI"), 801, varnumbers, count)
            If .GetOutput("ZUPTAKE").Selected Then AddLayeredIndex(.GetOutput("ZUPTAKE"), 1001, varnumbers, count)
            If .GetOutput("RAIN").Selected Then AddSingleIndex(.GetOutput("RAIN"), 1201, varnumbers, count)
            If .GetOutput("RRNRAIN").Selected Then AddSingleIndex(.GetOutput("RRNAIN"), 1202, varnumbers, count)
            If .GetOutput("WOUT").Selected Then AddLayeredIndex(.GetOutput("WOUT"), 1203, varnumbers, count)
            If .GetOutput("ACCMELT").Selected Then AddSingleIndex(.GetOutput("ACCMELT"), 1403, varnumbers, count)
            If .GetOutput("PWT").Selected Then AddSingleIndex(.GetOutput("PWT"), 1404, varnumbers, count)
            If .GetOutput("INFILMI").Selected Then AddSingleIndex(.GetOutput("INFILMI"), 1405, varnumbers, count)
            If .GetOutput("INFILMA").Selected Then AddSingleIndex(.GetOutput("INFILMA"), 1406, varnumbers, count)
            If .GetOutput("CINFIL").Selected Then AddSingleIndex(.GetOutput("CINFIL"), 1407, varnumbers, count)
            If .GetOutput("EXCHANGE").Selected Then AddLayeredIndex(.GetOutput("EXCHANGE"), 1408, varnumbers, count)
            If .GetOutput("THETAMA").Selected Then AddLayeredIndex(.GetOutput("THETAMA"), 1608, varnumbers, count)
            If .GetOutput("WFLOWOUT").Selected Then AddLayeredIndex(.GetOutput("WFLOWOUT"), 1808, varnumbers, count)
            If .GetOutput("DRAINFLO").Selected Then AddLayeredIndex(.GetOutput("DRAINFLO"), 2008, varnumbers, count)
            If .GetOutput("DRAINMI").Selected Then AddLayeredIndex(.GetOutput("DRAINMI"), 2208, varnumbers, count)
            If .GetOutput("THETAM").Selected Then AddLayeredIndex(.GetOutput("THETAM"), 2408, varnumbers, count)
        End With
        'try to reduce size of array
        For a2 = 0 To UBound(varnumbers) - 1
            If varnumbers(a2) = 0 Then
                f = a2
                Exit For
            End If
        Next
        ' f stays 0 when slot 0 is empty, and also when no 0 turns up in slots 0 to 2609; both
        ' cases return one 0 with n = 0. Otherwise the array is cut to f slots, so three positions
        ' give f = 3 and n = 3.
        If f > 0 Then
            ReDim Preserve varnumbers(f - 1)
            n = UBound(varnumbers) + 1
        Else
            ReDim varnumbers(0)
            varnumbers(0) = 0
            n = 0
        End If
        SelectedIndexesX = WriteIntegerArray(8, varnumbers)
    End Function

    ''' <summary>
    ''' Stores start and advances pos. The output argument is not read, so only start decides what
    ''' is recorded.
    ''' </summary>
    Private Sub AddSingleIndex(ByVal output As COutput, ByVal start As Integer, ByRef vals() As Short, ByRef pos As Integer)
        vals(pos) = start
        pos = pos + 1
    End Sub

    ''' <summary>
    ''' Adds start + layer - 1 for each selected layer, in layer order: start 201 with layers 1 and
    ''' 3 selected stores 201 and 203 and advances pos by 2.
    ''' </summary>
    Private Sub AddLayeredIndex(ByVal output As COutput, ByVal start As Integer, ByRef vals() As Short, ByRef pos As Integer)
        Dim items As Integer
        Dim ind As Integer
        Dim j As Integer
        With output.OutputLayers
            items = .Count
            ind = 1
            For j = 1 To items
                If .Item(j).Selected Then
                    vals(pos) = start + ind - 1
                    pos = pos + 1
                End If
                ind = ind + 1
            Next
        End With
    End Sub

    ''' <summary>
    ''' T group: every output here is a single position from 1 to 33 in a fixed order, collected
    ''' like the X group.
    ''' </summary>
    Private Function SelectedIndexesT(ByRef n As Integer) As String
        Dim varnumbers(33) As Short
        Dim j As Integer, a As Integer, p As Integer
        With m_Outputs

            If .GetOutput("CETA").Selected Then AddSingleIndex(.GetOutput("CETA"), 1, varnumbers, p)
            If .GetOutput("EPOT").Selected Then AddSingleIndex(.GetOutput("EPOT"), 2, varnumbers, p)
            If .GetOutput("CCEPOT").Selected Then AddSingleIndex(.GetOutput("CCEPOT"), 3, varnumbers, p)
            If .GetOutput("CCETA").Selected Then AddSingleIndex(.GetOutput("CCETA"), 4, varnumbers, p)
            If .GetOutput("TPRECIP").Selected Then AddSingleIndex(.GetOutput("TPRECIP"), 5, varnumbers, p)
            If .GetOutput("TTPRECIP").Selected Then AddSingleIndex(.GetOutput("TTPRECIP"), 6, varnumbers, p)
            If .GetOutput("SSEEP").Selected Then AddSingleIndex(.GetOutput("SSEEP"), 7, varnumbers, p)
            If .GetOutput("TSEEP").Selected Then AddSingleIndex(.GetOutput("TSEEP"), 8, varnumbers, p)
            If .GetOutput("CRES").Selected Then AddSingleIndex(.GetOutput("CRES"), 9, varnumbers, p)
            If .GetOutput("SRUNOFF").Selected Then AddSingleIndex(.GetOutput("SRUNOFF"), 10, varnumbers, p)
            If .GetOutput("WWW").Selected Then AddSingleIndex(.GetOutput("WWW"), 11, varnumbers, p)
            If .GetOutput("TRUNOFF").Selected Then AddSingleIndex(.GetOutput("TRUNOFF"), 12, varnumbers, p)
            If .GetOutput("TFLOWOUT").Selected Then AddSingleIndex(.GetOutput("TFLOWOUT"), 13, varnumbers, p)
            If .GetOutput("TFLOW").Selected Then AddSingleIndex(.GetOutput("TFLOW"), 14, varnumbers, p)
            If .GetOutput("TSTOREMI").Selected Then AddSingleIndex(.GetOutput("TSTOREMI"), 15, varnumbers, p)
            If .GetOutput("TSTOREMA").Selected Then AddSingleIndex(.GetOutput("TSTOREMA"), 16, varnumbers, p)
            If .GetOutput("PRECIRR").Selected Then AddSingleIndex(.GetOutput("PRECIRR"), 17, varnumbers, p)
            If .GetOutput("PRECIRA").Selected Then AddSingleIndex(.GetOutput("PRECIRA"), 18, varnumbers, p)
            If .GetOutput("SEEPMI").Selected Then AddSingleIndex(.GetOutput("SEEPMI"), 19, varnumbers, p)
            If .GetOutput("SEEPMIAC").Selected Then AddSingleIndex(.GetOutput("SEEPMIAC"), 20, varnumbers, p)
            If .GetOutput("PSOIL").Selected Then AddSingleIndex(.GetOutput("PSOIL"), 21, varnumbers, p)
            If .GetOutput("UPT").Selected Then AddSingleIndex(.GetOutput("UPT"), 22, varnumbers, p)
            If .GetOutput("CPSOIL").Selected Then AddSingleIndex(.GetOutput("CPSOIL"), 23, varnumbers, p)
            If .GetOutput("CUPT").Selected Then AddSingleIndex(.GetOutput("CUPT"), 24, varnumbers, p)
            If .GetOutput("ESOIL").Selected Then AddSingleIndex(.GetOutput("ESOIL"), 25, varnumbers, p)
            If .GetOutput("ETA").Selected Then AddSingleIndex(.GetOutput("ETA"), 26, varnumbers, p)
            If .GetOutput("WETACT").Selected Then AddSingleIndex(.GetOutput("WETACT"), 27, varnumbers, p)
            If .GetOutput("CESOIL").Selected Then AddSingleIndex(.GetOutput("CESOIL"), 28, varnumbers, p)
            If .GetOutput("CETC").Selected Then AddSingleIndex(.GetOutput("CETC"), 29, varnumbers, p)
            If .GetOutput("CCET").Selected Then AddSingleIndex(.GetOutput("CCET"), 30, varnumbers, p)
            If .GetOutput("GSRAT").Selected Then AddSingleIndex(.GetOutput("GSRAT"), 31, varnumbers, p)
            If .GetOutput("GSTOT").Selected Then AddSingleIndex(.GetOutput("GSTOT"), 32, varnumbers, p)
            If .GetOutput("WATEREQ").Selected Then AddSingleIndex(.GetOutput("WATEREQ"), 33, varnumbers, p)

        End With
        ' a is the last filled slot (the first 0 slot minus 1). When slot 0 is empty, a becomes -1
        ' and the else branch returns one 0 with n = 0. If no 0 is found in the scanned range, a
        ' keeps its default 0 and only slot 0 is kept.
        For j = 0 To UBound(varnumbers) - 1
            If varnumbers(j) = 0 Then
                a = j - 1
                Exit For
            End If
        Next
        If a >= 0 Then
            ReDim Preserve varnumbers(a)
            n = UBound(varnumbers) + 1
        Else
            ReDim varnumbers(0)
            varnumbers(0) = 0
            n = 0
        End If
        SelectedIndexesT = WriteIntegerArray(8, varnumbers)
    End Function

    ''' <summary>
    ''' G group: layered outputs at starts 200 apart around single positions 601 to 609, trimmed and
    ''' formatted like the other groups.
    ''' </summary>
    Private Function SelectedIndexesG(ByRef n As Integer) As String
        Dim varnumbers(4011) As Short
        Dim j As Integer, a As Integer, p As Integer
        With m_Outputs

            If .GetOutput("TEMP").Selected Then AddLayeredIndex(.GetOutput("TEMP"), 1, varnumbers, p)
            If .GetOutput("SOLMIC").Selected Then AddLayeredIndex(.GetOutput("SOLMIC"), 201, varnumbers, p)
            If .GetOutput("SOLMAC").Selected Then AddLayeredIndex(.GetOutput("SOLMAC"), 401, varnumbers, p)
            If .GetOutput("BOTFLOW").Selected Then AddSingleIndex(.GetOutput("GSTOT"), 601, varnumbers, p)
            If .GetOutput("DRAINCON").Selected Then AddSingleIndex(.GetOutput("GSTOT"), 602, varnumbers, p)
            If .GetOutput("TMAX").Selected Then AddSingleIndex(.GetOutput("GSTOT"), 603, varnumbers, p)
            If .GetOutput("TMIN").Selected Then AddSingleIndex(.GetOutput("GSTOT"), 604, varnumbers, p)
            If .GetOutput("SMICIN").Selected Then AddSingleIndex(.GetOutput("GSTOT"), 605, varnumbers, p)
            If .GetOutput("SMACIN").Selected Then AddSingleIndex(.GetOutput("GSTOT"), 606, varnumbers, p)
            If .GetOutput("GRCON").Selected Then AddSingleIndex(.GetOutput("GSTOT"), 607, varnumbers, p)
            If .GetOutput("TAV").Selected Then AddSingleIndex(.GetOutput("GSTOT"), 608, varnumbers, p)
            If .GetOutput("GLOBAL").Selected Then AddSingleIndex(.GetOutput("GSTOT"), 609, varnumbers, p)
            If .GetOutput("SFLOW").Selected Then AddLayeredIndex(.GetOutput("SFLOW"), 610, varnumbers, p)
            If .GetOutput("SFLOWOUT").Selected Then AddLayeredIndex(.GetOutput("SFLOWOUT"), 810, varnumbers, p)
            If .GetOutput("CEXCH").Selected Then AddLayeredIndex(.GetOutput("CEXCH"), 1010, varnumbers, p)
            If .GetOutput("DEGMIC").Selected Then AddLayeredIndex(.GetOutput("DEGMIC"), 1210, varnumbers, p)
            If .GetOutput("DEGMAC").Selected Then AddLayeredIndex(.GetOutput("DEGMAC"), 1410, varnumbers, p)
            If .GetOutput("SOLIMOB").Selected Then AddLayeredIndex(.GetOutput("SOLIMOB"), 1610, varnumbers, p)
            If .GetOutput("GAMMA").Selected Then AddLayeredIndex(.GetOutput("GAMMA"), 1810, varnumbers, p)
            If .GetOutput("Z").Selected Then AddLayeredIndex(.GetOutput("Z"), 2010, varnumbers, p)
            If .GetOutput("XMPOR").Selected Then AddLayeredIndex(.GetOutput("XMPOR"), 2210, varnumbers, p)
            If .GetOutput("ALPHA").Selected Then AddLayeredIndex(.GetOutput("ALPHA"), 2410, varnumbers, p)
            If .GetOutput("KSM").Selected Then AddLayeredIndex(.GetOutput("KSM"), 2610, varnumbers, p)
            If .GetOutput("ZN").Selected Then AddLayeredIndex(.GetOutput("ZN"), 2810, varnumbers, p)
            If .GetOutput("ASCALE").Selected Then AddLayeredIndex(.GetOutput("ASCALE"), 3010, varnumbers, p)
            If .GetOutput("TRAP_AIR").Selected Then AddLayeredIndex(.GetOutput("TRAP_AIR"), 3210, varnumbers, p)
            If .GetOutput("TSEXT").Selected Then AddLayeredIndex(.GetOutput("TSEXT"), 3410, varnumbers, p)
            If .GetOutput("KSATMIN").Selected Then AddLayeredIndex(.GetOutput("KSATMIN"), 3610, varnumbers, p)
            If .GetOutput("TPORV").Selected Then AddLayeredIndex(.GetOutput("TPORV"), 3810, varnumbers, p)

        End With
        For j = 0 To UBound(varnumbers) - 1
            If varnumbers(j) = 0 Then
                a = j - 1
                Exit For
            End If
        Next
        If a >= 0 Then
            ReDim Preserve varnumbers(a)
            n = UBound(varnumbers) + 1
        Else
            ReDim varnumbers(0)
            varnumbers(0) = 0
            n = 0
        End If
        SelectedIndexesG = WriteIntegerArray(8, varnumbers)
    End Function

    ''' <summary>
    ''' D group, built the same way: single outputs take one position, and layered outputs take
    ''' 200-wide ranges from their starts.
    ''' </summary>
    Private Function SelectedIndexesD(ByRef n As Integer) As String
        Dim varnumbers(3031) As Short
        Dim j As Integer, a As Integer, p As Integer
        With m_Outputs

            If .GetOutput("TSOUT").Selected Then AddSingleIndex(.GetOutput("TSOUT"), 1, varnumbers, p)
            If .GetOutput("TSS").Selected Then AddSingleIndex(.GetOutput("TSS"), 2, varnumbers, p)
            If .GetOutput("SSS").Selected Then AddSingleIndex(.GetOutput("SSS"), 3, varnumbers, p)
            If .GetOutput("TSRUN").Selected Then AddSingleIndex(.GetOutput("TSRUN"), 4, varnumbers, p)
            If .GetOutput("PAM").Selected Then AddLayeredIndex(.GetOutput("PAM"), 5, varnumbers, p)
            If .GetOutput("CAM").Selected Then AddLayeredIndex(.GetOutput("CAM"), 205, varnumbers, p)
            If .GetOutput("ADMI").Selected Then AddLayeredIndex(.GetOutput("ADMI"), 405, varnumbers, p)
            If .GetOutput("ADMA").Selected Then AddLayeredIndex(.GetOutput("ADMA"), 605, varnumbers, p)
            If .GetOutput("TPAM").Selected Then AddSingleIndex(.GetOutput("TPAM"), 805, varnumbers, p)
            If .GetOutput("TCAM").Selected Then AddSingleIndex(.GetOutput("TCAM"), 806, varnumbers, p)
            If .GetOutput("TADMI").Selected Then AddSingleIndex(.GetOutput("TADMI"), 807, varnumbers, p)
            If .GetOutput("TADMA").Selected Then AddSingleIndex(.GetOutput("TADMA"), 808, varnumbers, p)
            If .GetOutput("TDEG").Selected Then AddSingleIndex(.GetOutput("TDEG"), 809, varnumbers, p)
            If .GetOutput("TUPT").Selected Then AddSingleIndex(.GetOutput("TUPT"), 810, varnumbers, p)
            If .GetOutput("PAMT").Selected Then AddLayeredIndex(.GetOutput("PAMT"), 811, varnumbers, p)
            If .GetOutput("CAMT").Selected Then AddLayeredIndex(.GetOutput("CAMT"), 1011, varnumbers, p)
            If .GetOutput("SAMS").Selected Then AddSingleIndex(.GetOutput("SAMS"), 1211, varnumbers, p)
            If .GetOutput("CDEG").Selected Then AddSingleIndex(.GetOutput("CDEG"), 1212, varnumbers, p)
            If .GetOutput("DRAINLOS").Selected Then AddSingleIndex(.GetOutput("DRAINLOS"), 1213, varnumbers, p)
            If .GetOutput("DSOLTOSS").Selected Then AddSingleIndex(.GetOutput("DSOLTOSS"), 1214, varnumbers, p)
            If .GetOutput("DSOLTMIC").Selected Then AddSingleIndex(.GetOutput("DSOLTMIC"), 1215, varnumbers, p)
            If .GetOutput("TSOLTMIC").Selected Then AddSingleIndex(.GetOutput("TSOLTMIC"), 1216, varnumbers, p)
            If .GetOutput("ELOSS").Selected Then AddSingleIndex(.GetOutput("ELOSS"), 1217, varnumbers, p)
            If .GetOutput("SSRAT").Selected Then AddSingleIndex(.GetOutput("SSRAT"), 1218, varnumbers, p)
            If .GetOutput("SSTOT").Selected Then AddSingleIndex(.GetOutput("SSTOT"), 1219, varnumbers, p)
            If .GetOutput("PCAA").Selected Then AddLayeredIndex(.GetOutput("PCAA"), 1220, varnumbers, p)
            If .GetOutput("COLCMI").Selected Then AddLayeredIndex(.GetOutput("COLCMI"), 1420, varnumbers, p)
            If .GetOutput("COLCMA").Selected Then AddLayeredIndex(.GetOutput("COLCMA"), 1620, varnumbers, p)
            If .GetOutput("CFOUT").Selected Then AddSingleIndex(.GetOutput("CFOUT"), 1820, varnumbers, p)
            If .GetOutput("ACFOUT").Selected Then AddSingleIndex(.GetOutput("ACFOUT"), 1821, varnumbers, p)
            If .GetOutput("TCOLLMA").Selected Then AddSingleIndex(.GetOutput("TCOLLMA"), 1822, varnumbers, p)
            If .GetOutput("TCOLLMI").Selected Then AddSingleIndex(.GetOutput("TCOLLMI"), 1823, varnumbers, p)
            If .GetOutput("SFDMI").Selected Then AddLayeredIndex(.GetOutput("SFDMI"), 1824, varnumbers, p)
            If .GetOutput("SFDMA").Selected Then AddLayeredIndex(.GetOutput("SFDMA"), 2024, varnumbers, p)
            If .GetOutput("CFDRAIN").Selected Then AddSingleIndex(.GetOutput("CFDRAIN"), 2224, varnumbers, p)
            If .GetOutput("ACFDRAIN").Selected Then AddSingleIndex(.GetOutput("ACFDRAIN"), 2225, varnumbers, p)
            If .GetOutput("TDEC").Selected Then AddSingleIndex(.GetOutput("TDEC"), 2226, varnumbers, p)
            If .GetOutput("ZAM").Selected Then AddLayeredIndex(.GetOutput("ZAM"), 2227, varnumbers, p)
            If .GetOutput("TIMMOB").Selected Then AddSingleIndex(.GetOutput("TIMMOB"), 2427, varnumbers, p)
            If .GetOutput("GENERATE").Selected Then AddSingleIndex(.GetOutput("GENERATE"), 2428, varnumbers, p)
            If .GetOutput("GSINK").Selected Then AddSingleIndex(.GetOutput("GSINK"), 2429, varnumbers, p)
            If .GetOutput("SFSDMA").Selected Then AddLayeredIndex(.GetOutput("SFSDMA"), 2430, varnumbers, p)
            If .GetOutput("SFSDMI").Selected Then AddLayeredIndex(.GetOutput("SFSDMI"), 2630, varnumbers, p)
            If .GetOutput("CFDRS").Selected Then AddSingleIndex(.GetOutput("CFDRS"), 2830, varnumbers, p)
            If .GetOutput("ACFDRS").Selected Then AddSingleIndex(.GetOutput("ACFDRS"), 2831, varnumbers, p)
            If .GetOutput("GSINK").Selected Then AddSingleIndex(.GetOutput("GSINK"), 2832, varnumbers, p)
        End With
        For j = 0 To UBound(varnumbers) - 1
            If varnumbers(j) = 0 Then
                a = j - 1
                Exit For
            End If
        Next
        If a >= 0 Then
            ReDim Preserve varnumbers(a)
            n = UBound(varnumbers) + 1
        Else
            ReDim varnumbers(0)
            varnumbers(0) = 0
            n = 0
        End If
        SelectedIndexesD = WriteIntegerArray(8, varnumbers)
    End Function

    ''' <summary>
    ''' Writes a group's enabled list from the same positions as its selected list, but never an
    ''' empty one: with nothing selected it writes a count of 1 and the single position 1. The four
    ''' headers differ only in their record number.
    ''' </summary>
    Private Function WriteEnabled(ByRef grp As String) As String
        Dim nsize As Short
        Dim indexes As String = ""
        Select Case grp
            Case "X"
                indexes = SelectedIndexesX(nsize)
                If nsize = 0 Then
                    indexes = "1" & vbCrLf
                    nsize = 1
                End If
                indexes = " 51            " & CStr(nsize) & vbCrLf & indexes
            Case "T"
                indexes = SelectedIndexesT(nsize)
                If nsize = 0 Then
                    indexes = "1" & vbCrLf
                    nsize = 1
                End If
                indexes = " 52            " & CStr(nsize) & vbCrLf & indexes
            Case "G"
                indexes = SelectedIndexesG(nsize)
                If nsize = 0 Then
                    indexes = "1" & vbCrLf
                    nsize = 1
                End If
                indexes = " 53            " & CStr(nsize) & vbCrLf & indexes
            Case "D"
                indexes = SelectedIndexesD(nsize)
                If nsize = 0 Then
                    indexes = "1" & vbCrLf
                    nsize = 1
                End If
                indexes = " 54            " & CStr(nsize) & vbCrLf & indexes
        End Select
        WriteEnabled = indexes
    End Function

    ''' <summary>
    ''' The names-and-groups section is stored whole in the resources and written unchanged, with a
    ''' line break added.
    ''' </summary>
    Protected Overridable Function WriteParameterNamesAndGroup() As String
        Dim strParameterNamesAndGroups As String
        Dim res As Resources.ResourceManager
        res = New Resources.ResourceManager("MACRO5.IndumpResources", GetType(CMACROSimulation).Assembly)
        strParameterNamesAndGroups = res.GetString("strParameterNamesAndGroups") & vbCrLf
        WriteParameterNamesAndGroup = strParameterNamesAndGroups

    End Function
    'Parameters sections
    Protected Overridable Function WriteParameterIndex() As String
        ' Builds a table of start positions, one per parameter group. Tab-separated rows of the
        ' strParameterInfo resource are read in order, and the third field sets each group's size:
        ' 1, 10 or 100 positions, or one per layer for code 60; any other code takes none.
        ' Starting from 1, rows of sizes 1, 60 and 10 with 20 layers give starts 1, 2 and 22, and
        ' the slot after the last row gets the end value 32.
        Dim values() As Short
        Dim strIndex As String
        Dim readvalues() As String
        Dim pointer As Short
        Dim groupitems As Short

        ' The resource is copied to tmp.txt in the application folder because TextFieldParser is
        ' given a path, and the file is deleted after parsing. NumberOfParameters uses the same
        ' path, so the two must not run at the same time.
        My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath + "\tmp.txt", My.Resources.IndumpResources.strParameterInfo, False, System.Text.Encoding.ASCII)
        Const myDelimiter As String = vbTab
        ReDim values(135)
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(My.Application.Info.DirectoryPath + "\tmp.txt")
            MyReader.SetDelimiters(myDelimiter)

            groupitems = 0
            pointer = 1
            While Not MyReader.EndOfData
                readvalues = MyReader.ReadFields()
                values(groupitems) = pointer
                Select Case CDbl(readvalues(2))
                    Case 1 : pointer = pointer + 1
                    Case 60 : pointer = pointer + m_Properties.TotalLayers
                    Case 10 : pointer = pointer + 10
                    Case 100 : pointer = pointer + 100
                End Select
                groupitems = groupitems + 1
            End While
        End Using
        ' The header count is fixed at 136, matching the 136 slots of values (0 to 135).
        ' WriteIntegerArray writes those as seventeen lines of eight, and slots after the end
        ' value go out as 0.
        strIndex = "8       " & CStr(136) & vbCrLf
        values(groupitems) = pointer
        My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath + "\tmp.txt")
        WriteParameterIndex = strIndex & WriteIntegerArray(8, values)
    End Function

    ''' <summary>
    ''' Fixed header records, followed by the run ID and the total layer count, one per line.
    ''' </summary>
    Protected Overridable Function WriteHeader() As String
        Dim strHeader As String
        'Header section
        strHeader = "1    0" & vbCrLf
        strHeader = strHeader & "MACRO" & vbCrLf
        strHeader = strHeader & "2    0" & vbCrLf
        strHeader = strHeader & "5.2" & vbCrLf
        strHeader = strHeader & "3    0" & vbCrLf
        strHeader = strHeader & CStr(m_RunID) & vbCrLf
        strHeader = strHeader & CStr(m_Properties.TotalLayers) & vbCrLf
        WriteHeader = strHeader
    End Function

    ''' <summary>
    ''' Writes strings in fixed columns of width characters, ItemsPerLine to a line. Each entry is
    ''' padded with spaces or cut to width inside the caller's array, so a later call sees the
    ''' changed strings. Full lines number Int(UBound / ItemsPerLine), and the last line takes the
    ''' remaining UBound + 1 minus the entries already written.
    ''' </summary>
    Private Function WriteStringArray(ByRef ItemsPerLine As Short, ByRef Values() As String, ByRef width As Short) As String
        Dim i, k, w, n, XF, rv As Short

        Dim strResult As String
        strResult = ""

        'determine number of lines of formatted data will be needed for a given ItemsPerLine 
        XF = CShort(Int(UBound(Values) / ItemsPerLine))
        'determine number of values that will be placed on the partial (final) line, if any 
        n = CShort(UBound(Values) + 1 - (XF * ItemsPerLine))
        'write as many full lines of data as needed, with ItemsPerline values 
        For k = 1 To XF
            'index to last value output 
            rv = CShort(ItemsPerLine * (k - 1))
            ' The first ItemsPerLine - 1 entries are fitted and appended here; the line's last
            ' entry is handled after the loop so the line break follows it.
            For i = 1 To ItemsPerLine - 1
                w = CShort(Len(Values(rv + i - 1)))
                If w < width Then
                    Values(rv + i - 1) += Space((width - w))
                Else
                    Values(rv + i - 1) = Left(Values(rv + i - 1), width)
                End If
                strResult = strResult & Values(rv + i - 1)
            Next
            ' After the loop, i equals ItemsPerLine, so rv + i - 1 is the last entry of the line.
            w = CShort(Len(Values(rv + i - 1)))

            'output value number ItemsPerline 
            If w < width Then
                Values(rv + i - 1) += Space((width - w))
            Else
                Values(rv + i - 1) = Left(Values(rv + i - 1), width)
            End If
            strResult = strResult & Values(rv + ItemsPerLine - 1) & vbCrLf
        Next

        'write partial line of data, if needed 
        If n > 0 Then
            'index to last value output 
            rv = CShort(XF * ItemsPerLine)
            For i = 1 To n - 1
                w = CShort(Len(Values(rv + i - 1)))
                If w < width Then
                    Values(rv + i - 1) += Space((width - w))
                Else
                    Values(rv + i - 1) = Left(Values(rv + i - 1), width)
                End If
                strResult = strResult & Values(rv + i - 1)
            Next

            ' After the loop above, i equals n, so rv + i - 1 and rv + n - 1 name the same final
            ' entry.
            w = CShort(Len(Values(rv + n - 1)))

            'output final value, skip final vbcrlf 
            If w < width Then
                Values(rv + i - 1) += Space((width - w))
            Else
                Values(rv + i - 1) = Left(Values(rv + i - 1), width)
            End If
            strResult = strResult & Values(rv + n - 1) & vbCrLf
        End If
        WriteStringArray = strResult

    End Function
    ''' <summary>
    ''' Stores value at target(start) and moves start on by one. Callers thread one counter through
    ''' a run of calls so the values land in consecutive slots.
    ''' </summary>
    Protected Sub AddValue(ByRef value As Single, ByRef target() As Single, ByRef start As Short)
        target(start) = value
        start = start + 1
    End Sub

    ''' <summary>
    ''' Counts all parameter positions with the same row sizes as WriteParameterIndex, but starting
    ''' from 0, so the end value is the total: sizes 1, 60 and 10 with 20 layers return 31.
    ''' </summary>
    Protected Overridable Function NumberOfParameters() As Short
        Dim values() As Short
        Dim readvalues() As String
        Dim pointer As Short
        Dim groupitems As Short

        My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath + "\tmp.txt", My.Resources.IndumpResources.strParameterInfo, False, System.Text.Encoding.ASCII)
        Const myDelimiter As String = vbTab
        ReDim values(135)
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(My.Application.Info.DirectoryPath + "\tmp.txt")
            MyReader.SetDelimiters(myDelimiter)

            groupitems = 0
            pointer = 0
            While Not MyReader.EndOfData
                readvalues = MyReader.ReadFields()
                values(groupitems) = pointer
                Select Case CDbl(readvalues(2))
                    Case 1 : pointer = pointer + 1
                    Case 60 : pointer = pointer + m_Properties.TotalLayers
                    Case 10 : pointer = pointer + 10
                    Case 100 : pointer = pointer + 100
                End Select
                groupitems = groupitems + 1
            End While
        End Using

        My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath + "\tmp.txt")
        NumberOfParameters = pointer

    End Function

    ''' <summary>
    ''' Writes Short values ItemsPerLine to a line, each line starting with a space and the values
    ''' separated by two spaces. Full lines number Int(UBound / ItemsPerLine), and a last line takes
    ''' the remaining UBound + 1 minus full-line values: a 601-slot array at ten per line gives 60
    ''' full lines and one line holding the final value.
    ''' </summary>
    Public Function WriteIntegerArray(ByRef ItemsPerLine As Short, ByRef Values() As Short) As String
        Dim i As Short
        Dim j As Short
        Dim XF As Short
        Dim n As Short
        Dim rv As Short
        Dim strResult As String

        strResult = ""

        'determine number of lines of formatted data will be needed for a given ItemsPerLine 
        XF = CShort(Int(UBound(Values) / ItemsPerLine))
        'determine number of values that will be placed on the partial (final) line, if any 
        n = CShort(UBound(Values) + 1 - (XF * ItemsPerLine))
        'write as many full lines of data as needed, with ItemsPerline values 
        For i = 1 To XF
            'index to last value output 
            rv = CShort(ItemsPerLine * (i - 1))
            strResult = strResult & " "
            For j = 1 To ItemsPerLine - 1
                ' For the zero-based arrays used in this class, the LBound term is 0, so full
                ' lines and the partial line index the same way.
                strResult = strResult & CStr(Values(rv + j + LBound(Values) - 1)) & "  "
            Next
            'output value number ItemsPerline 
            strResult = strResult & CStr(Values(rv + ItemsPerLine + LBound(Values) - 1)) & vbCrLf
        Next


        'write partial line of data, if needed 
        If n > 0 Then
            'index to last value output 
            rv = CShort(XF * ItemsPerLine)
            strResult = strResult & " "
            For j = 1 To n - 1
                strResult = strResult & CStr(Values(rv + j - 1)) & "  "
            Next
            'output final value, skip final vbcrlf 
            strResult = strResult & CStr(Values(rv + n + -1)) & vbCrLf
        End If
        WriteIntegerArray = strResult


    End Function

    ''' <summary>
    ''' Works like WriteIntegerArray, except that the single leading space comes only at the very
    ''' start. A leftover partial line is written only when more than 50 values remain. For the
    ''' 36-slot switch array at 35 per line the leftover is 1, so only slots 0 to 34 appear.
    ''' </summary>
    Private Function WriteSwitchIntegerArray(ByRef ItemsPerLine As Short, ByRef Values() As Short) As String

        Dim i As Short
        Dim j As Short
        Dim XF As Short
        Dim n As Short
        Dim rv As Short
        Dim strResult As String

        strResult = " "

        'determine number of lines of formatted data will be needed for a given ItemsPerLine 
        XF = CShort(Int(UBound(Values) / ItemsPerLine))
        'determine number of values that will be placed on the partial (final) line, if any 
        n = CShort(UBound(Values) + 1 - (XF * ItemsPerLine))
        'write as many full lines of data as needed, with ItemsPerline values 
        For i = 1 To XF
            'index to last value output 
            rv = CShort(ItemsPerLine * (i - 1))
            For j = 1 To ItemsPerLine - 1
                strResult = strResult & CStr(Values(rv + j + LBound(Values) - 1)) & "  "
            Next
            'output value number ItemsPerline 
            strResult = strResult & CStr(Values(rv + ItemsPerLine + LBound(Values) - 1)) & vbCrLf
        Next


        'write partial line of data, if needed 
        If n > 50 Then
            'index to last value output 
            rv = CShort(XF * ItemsPerLine)
            For j = 1 To n - 1
                strResult = strResult & CStr(Values(rv + j - 1)) & "  "
            Next
            'output final value, skip final vbcrlf 
            strResult = strResult & CStr(Values(rv + n + -1)) & vbCrLf
        End If
        WriteSwitchIntegerArray = strResult
    End Function

    ''' <summary>
    ''' Formats Single values with the fm pattern, ItemsPerLine to a line, separated by single
    ''' spaces. Any decimal comma is turned into a point so the text is the same under every
    ''' culture: 0.25 with "0.0000E+00" gives 2.5000E-01. The remainder count is UBound minus the
    ''' values on full lines, one fewer than the array holds, so the highest slot is never written.
    ''' </summary>
    Protected Function WriteParameterArray(ByRef ItemsPerLine As Short, ByRef Values() As Single, ByRef fm As String) As String
        Dim i, rv, n, XF, k As Short
        Dim strResult As String

        strResult = ""

        'determine number of lines of formatted data will be needed for a given ItemsPerLine 
        XF = CShort(Int(UBound(Values) / ItemsPerLine))
        'determine number of values that will be placed on the partial (final) line, if any 
        n = CShort(UBound(Values) - (XF * ItemsPerLine))
        'write as many full lines of data as needed, with ItemsPerline values 
        For k = 1 To XF
            'index to last value output 
            rv = CShort(ItemsPerLine * (k - 1))
            For i = 1 To ItemsPerLine - 1
                strResult = strResult & Replace(Strings.Format(Values(rv + i + LBound(Values) - 1), fm), ",", ".") & " "
            Next
            'output value number ItemsPerline 
            strResult = strResult & Replace(Strings.Format(Values(rv + ItemsPerLine + LBound(Values) - 1), fm), ",", ".") & vbCrLf
        Next

        'write partial line of data, if needed 
        If n > 0 Then
            'index to last value output 
            rv = CShort(XF * ItemsPerLine)
            For i = 1 To n - 1
                strResult = strResult & Replace(Strings.Format(Values(rv + i - 1), fm) & " ", ",", ".")
            Next
            'output final value
            strResult = strResult & Replace(Strings.Format(Values(rv + n - 1), fm), ",", ".") & vbCrLf
        End If
        WriteParameterArray = strResult

    End Function


    ''' <summary>
    ''' Save current CMACROSimulation object to the database
    ''' </summary>
    ''' <param name="cn">Valid ADODB connection object, the connection is specified by <see cref="Connection" /> property of the CMACROSimulation object</param>
    ''' <param name="ProjID">ID number of the Project in the database <seealso cref="CMACROSimulationBatch"></seealso></param>
    ''' <param name="SaveAs">If true the parameter is saved with not overwriting places with the same ProjID</param>
    ''' <returns>This function returns (retrieves) the RunID of the simulation. RunID identifies parameter set within the Project</returns>
    ''' <remarks>If SaveAs is false then the current save overwrites the place where the previous save was done</remarks>
    Public Overridable Function Save(ByRef cn As ADODB.Connection, ByRef ProjID As Short, ByRef SaveAs As Boolean) As Short
        Dim rs As New Recordset
        Dim ID As Short

        ' Save As opens the whole Run_ID table, appends a row and takes that row's R_ID as the run
        ' ID, reading it right after AddNew and before Update. A plain save opens only the row for
        ' this project and the current RunID, and keeps that ID.
        If SaveAs Then
            rs.Open("select * from [Run_ID]", cn, adOpenDynamic, adLockOptimistic)

            rs.AddNew()

            ID = CType(rs.Fields.Item("R_ID").Value, Short)
        Else
            rs.Open("select * from [Run_ID] where ID_No=" & CStr(ProjID) & " and R_ID=" & CStr(m_RunID) & "", cn, adOpenDynamic, adLockOptimistic)
            ID = m_RunID


        End If

        rs.Fields.Item("id_no").Value = ProjID
        rs.Fields.Item("Run_name").Value = m_RunName
        ' Today carries the date with no time of day.
        rs.Fields.Item("Modified_date").Value = Today
        rs.Fields.Item("Run_description").Value = m_Description
        rs.Update()
        rs.Close()

        ' RunID is set before any part saves, and every part was constructed with a reference to
        ' this run. IB conditions are always saved with True, and irrigation takes no flag,
        ' whatever SaveAs is.
        RunID = ID
        m_SiteParameters.SaveSite(SaveAs)
        m_Options.SaveOptions(SaveAs)
        m_IBConditions.SaveIB(True)
        m_CropParameters.SaveCrops(SaveAs)
        m_PhysicalParameters.SavePhysicalParameters(SaveAs)
        m_Properties.SaveProperties(SaveAs)
        m_Setup.SaveSetup(SaveAs)
        m_GeneralParameters.SaveGeneral(SaveAs)
        m_SoluteParameters.SaveSolute(SaveAs)
        m_Irrigation.SaveIrrigation()
        m_TillageParameters.SaveTillage(SaveAs)
        m_Outputs.SaveOutput(SaveAs)

        Return ID
    End Function

    ''' <summary>
    ''' Removes every row with this run's ID from each run table in turn, on the given connection;
    ''' the OutputLayers rows under each Output() row go before that row does.
    ''' </summary>
    Public Overridable Sub Delete(ByRef cn As Connection)
        Dim rs As New Recordset
        Dim rs1 As New Recordset
        Dim SQLAddendum As String

        ' Rows are matched by R_ID alone; the project ID plays no part here.
        SQLAddendum = " WHERE R_ID=" & CStr(m_RunID)
        rs.Open("select * from [RUN_ID]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        ' MoveFirst raises an error on an empty result, so when no Run_ID row exists the method
        ' stops here, before any other table is touched.
        rs.MoveFirst()
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [Set-up]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [General]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [IB conditions]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [IB conditions()]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [Properties]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [Physical parameters]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [soil profile]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [Crop]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [Irrigation]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [Irrigation()]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [Options]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [Output]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [Output()]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        While Not rs.EOF
            ' OutputLayers rows are found through the Output()ID of the current Output() row,
            ' which is why they are removed before that row is deleted.
            rs1.Open("select * from OutputLayers where [Output()ID]=" & rs.Fields("Output()ID").Value, cn, adOpenDynamic, adLockOptimistic)
            DeleteRecordset(rs1)
            rs1.Close()
            rs.Delete(AffectEnum.adAffectCurrent)
            rs.MoveNext()
        End While
        rs.Close()

        rs.Open("select * from [Site()]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [Site]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [Solute]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [Solute()]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

        rs.Open("select * from [Chapar]" & SQLAddendum, cn, adOpenDynamic, adLockOptimistic)
        DeleteRecordset(rs)
        rs.Close()

    End Sub

    ''' <summary>
    ''' Deletes every row of the open recordset one at a time.
    ''' </summary>
    Private Sub DeleteRecordset(ByRef rs As Recordset)
        ' Starts from the first row and deletes each row in turn, moving on until EOF; nothing is
        ' done when NumberOfRecords returns 0.
        If NumberOfRecords(rs) <> 0 Then
            If Not rs.EOF Then
                rs.MoveFirst()
            End If
            Do While Not rs.EOF
                rs.Delete(AffectEnum.adAffectCurrent)
                rs.MoveNext()
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Serializes this run and every object it refers to into memory and reads the result back,
    ''' giving a copy that shares no objects with the original; the parts' back-references point at
    ''' the copy. The connection field comes back as Nothing, and Serialize throws if any object in
    ''' the graph is not marked serializable.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        'deep copy of this serializable object through serialization
        Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim mstream As New System.IO.MemoryStream()
        formatter.Serialize(mstream, Me)
        ' The stream is rewound first, or Deserialize would start reading at its end.
        mstream.Seek(0, IO.SeekOrigin.Begin)
        Return (formatter.Deserialize(mstream))

    End Function

End Class
