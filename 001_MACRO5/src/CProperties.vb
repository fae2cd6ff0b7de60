' Holds a soil profile for one simulation run: a collection of horizons, the total number of
' computational layers, and the thickness of each layer, stored 0-based in m_ZThick.
' LoadProperties and SaveProperties move this state to and from the Properties, Soil profile and
' Run_ID tables through ADODB, using the run ID of the owning simulation. Setting TotalLayers
' resizes the layer array and asks the simulation's boundary conditions to resize theirs. It then
' calls CalculateLayerThickness, which divides the layers among the horizons and divides each
' horizon's thickness among its layers. The simulation reference must be set before any of these
' calls, since each one reads its connection, run ID or options.
Option Strict Off
Option Explicit On
<Serializable()> Public Class CProperties
	Protected m_TotalLayers As Short '
	Protected m_Horizons As New collHorizons
	''' <summary>
	''' Holds one thickness per computational layer, at indices 0 to TotalLayers - 1, in
	''' horizon-thickness units once CalculateLayerThickness has divided by 100.
	''' </summary>
	Protected m_ZThick() As Single '/Profile nodes

    Protected m_MySimulation As CMACROSimulation
    Private m_ProfileDepth As Single

    Public Sub New(ByVal simulation As CMACROSimulation)
        m_MySimulation = simulation
    End Sub

    ''' <summary>
    ''' Default property, so an instance indexed with i returns the thickness of 0-based layer i.
    ''' </summary>
    Default Public ReadOnly Property LayerThickness(ByVal i As Integer) As Single
        Get
            LayerThickness = m_ZThick(i)
        End Get
    End Property

    Public Overridable ReadOnly Property NumberOfHorizons() As Short
        Get
            NumberOfHorizons = m_Horizons.Count
        End Get
    End Property

    Public Overridable ReadOnly Property Horizons() As collHorizons
        Get
            Horizons = m_Horizons
        End Get
    End Property

    Public Overridable Property ProfileDepth() As Single
        Get
            ' Sums the thickness of every horizon in collection order, so the result follows the
            ' current horizons and is 0 when there are none.
            Dim i As Integer
            Dim sum As Single
            For i = 1 To Horizons.Count
                sum = sum + Horizons.Item(i).Thickness
            Next
            ProfileDepth = sum
            Return ProfileDepth
        End Get
        Set(ByVal Value As Single)
            m_ProfileDepth = Value
        End Set
    End Property
    Public Property TotalLayers() As Short
        Get
            TotalLayers = m_TotalLayers
        End Get
        Set(ByVal Value As Short)
            ' The count is stored first because CalculateLayerThickness reads TotalLayers, and
            ' that method resizes m_ZThick again to TotalLayers elements before filling it.
            m_TotalLayers = Value
            RedimensionZThick(Value)
            MySimulation.IBConditions.RedimArrays(Value, False)
            CalculateLayerThickness(MySimulation.Options.sw_crust)
        End Set
    End Property

    Public Property MySimulation() As CMACROSimulation
        Get
            MySimulation = m_MySimulation
        End Get
        Set(ByVal Value As CMACROSimulation)
            m_MySimulation = Value
        End Set
    End Property

    ''' <summary>
    ''' With SaveAs true, each horizon and layer is appended as a new row. Otherwise the run's
    ''' existing rows are reused in order, surplus rows are deleted from the end and missing rows
    ''' are appended. Example: 5 stored horizon rows and 3 horizons delete the last 2 and overwrite
    ''' the first 3, while 2 rows and 3 horizons overwrite 2 and add 1.
    ''' </summary>
    Public Overridable Sub SaveProperties(ByRef SaveAs As Boolean)
        Dim j As Short
        Dim NumberOfRecordsTotal As Short
        Dim Prorec As ADODB.Recordset
        Dim count As Short
        Prorec = New ADODB.Recordset
        If SaveAs Then
            Prorec.Open("select * from [Properties]", MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        Else
            Prorec.Open("select * from [Properties] where R_ID=" & MySimulation.RunID, MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If Not Prorec.EOF Then Prorec.MoveFirst()
        End If
        NumberOfRecordsTotal = NumberOfRecords(Prorec)
        If NumberOfRecordsTotal > m_Horizons.Count And Not SaveAs Then
            'Delete extra records
            Prorec.MoveLast()
            count = NumberOfRecordsTotal - m_Horizons.Count

            For j = 1 To count
                Prorec.Delete()
                Prorec.MoveLast()
            Next
        End If
        ' Counted again after the deletions so the loop knows how many existing rows it can
        ' overwrite before it must call AddNew.
        NumberOfRecordsTotal = NumberOfRecords(Prorec)
        If Not Prorec.EOF Then Prorec.MoveFirst()
        For j = 1 To m_Horizons.Count
            If SaveAs Or j > NumberOfRecordsTotal Then
                Prorec.AddNew()
            End If
            ' Each horizon writes itself into the current row, given the run ID and its 1-based
            ' position j.
            m_Horizons.Item(j).Save(Prorec, MySimulation.RunID, j)
            ' In update mode the cursor moves on to the next existing row, which the next horizon
            ' will overwrite.
            If Not SaveAs Then Prorec.MoveNext()
        Next

        Prorec.Close()


        If SaveAs Then
            'Saves the current scenario
            Prorec.Open("select * from [soil profile]", , , )
        Else
            Prorec.Open("select * from [soil profile] where R_id=" & MySimulation.RunID, MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If Not Prorec.EOF Then Prorec.MoveFirst()
        End If
        NumberOfRecordsTotal = NumberOfRecords(Prorec)

        If NumberOfRecordsTotal > UBound(m_ZThick) + 1 And Not SaveAs Then
            'Delete extra records
            Prorec.MoveLast()
            count = NumberOfRecordsTotal - UBound(m_ZThick)

            For j = 1 To count
                Prorec.Delete()
                Prorec.MoveLast()
            Next
        End If
        If Not Prorec.EOF Then Prorec.MoveFirst()
        'Set the recordset
        NumberOfRecordsTotal = NumberOfRecords(Prorec)
        If Not Prorec.EOF Then Prorec.MoveFirst()
        ' Writes one row per layer with a 1-based Layer_no, so LoadProperties can read the rows
        ' back in Layer_no order into indices 0 upward.
        For j = 0 To UBound(m_ZThick)
            If SaveAs Or j > NumberOfRecordsTotal - 1 Then
                Prorec.AddNew()
            End If
            Prorec.Fields("R_ID").Value = MySimulation.RunID
            Prorec.Fields("Layer_no").Value = j + 1
            Prorec.Fields("Z").Value = m_ZThick(j)
            Prorec.Update()
            If Not SaveAs Then Prorec.MoveNext()
        Next
        Prorec.Close()

        Prorec.Open("SELECT * FROM [Run_ID] where R_ID=" & MySimulation.RunID, MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        ' The run's row must already exist in Run_ID, because MoveFirst fails on an empty
        ' recordset.
        Prorec.MoveFirst()

        Prorec.Fields("MaxNumLayers").Value = m_TotalLayers
        Prorec.Update()
        Prorec.Close()

    End Sub

    ''' <summary>
    ''' Replaces the horizons with the run's stored rows in horiz_no order and reads the stored
    ''' layer thicknesses back rather than recomputing them. TotalLayers is rebuilt as the sum of
    ''' each row's NLayer and is written to the field directly, so the setter's resizing and
    ''' recalculation do not run.
    ''' </summary>
    Public Overridable Sub LoadProperties()
        Dim i As Short, j As Short
        Dim value(14) As Single, Prorec As ADODB.Recordset
        Dim text(5) As String
        Prorec = New ADODB.Recordset
        'properties of layers
        Prorec.Open("SELECT * FROM [Properties] WHERE R_ID=" & MySimulation.RunID & " ORDER BY horiz_no", MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        j = m_Horizons.Count
        ' Always removes item 1, using a count taken beforehand, because the remaining items move
        ' down after each removal.
        For i = 1 To j
            m_Horizons.Remove(1)
        Next i
        m_TotalLayers = 0

        While Not Prorec.EOF
            value(0) = Prorec.Fields("Clay").Value
            value(1) = Prorec.Fields("silt").Value
            value(2) = Prorec.Fields("sand").Value
            text(0) = Prorec.Fields("Designat").Value
            value(4) = Prorec.Fields("NLayer").Value
            value(5) = Prorec.Fields("thick").Value
            ' value(5) and value(6) both take the thick field, so Add receives the same value in
            ' those two arguments.
            value(6) = Prorec.Fields("thick").Value
            text(1) = Prorec.Fields("structur").Value
            value(8) = Prorec.Fields("bulk").Value
            value(9) = Prorec.Fields("orgc").Value
            text(2) = Prorec.Fields("texture").Value
            value(11) = Prorec.Fields("ph").Value
            value(12) = Prorec.Fields("macro1").Value
            value(13) = Prorec.Fields("horiz_no").Value

            With m_Horizons
                .Add(value(0), value(1), value(2), text(0), value(4), value(5), value(6), text(1), value(8), value(9), text(2), value(11), value(12))
            End With
            m_TotalLayers = CShort(m_TotalLayers + Prorec.Fields("NLayer").Value)
            Prorec.MoveNext()
        End While

        Prorec.Close()

        ' Sized from the summed NLayer values; for example, horizons with 15, 17 and 8 layers give
        ' indices 0 to 39.
        ReDim m_ZThick(m_TotalLayers - 1)

        'soil profile 
        Prorec.Open("SELECT * FROM [Soil profile] WHERE R_ID=" & MySimulation.RunID & " ORDER BY Layer_no", MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        j = NumberOfRecords(Prorec)
        i = -1
        While Not Prorec.EOF
            i = i + 1
            m_ZThick(i) = Prorec.Fields("Z").Value
            Prorec.MoveNext()
        End While

        Prorec.Close()

    End Sub

    ''' <summary>
    ''' Names a soil texture class from clay, silt and sand percentages, where the first branch that
    ''' matches wins. Example: clay 30, silt 40, sand 30 fails clay &gt;= 40, passes clay &gt;= 27
    ''' with sand &lt;= 45, and with sand &gt;= 20 gives clay loam. Sand 80, silt 15, clay 5 reaches
    ''' the test 80 &lt;= 90 - 5 and gives loamy sand.
    ''' </summary>
    Public Function TextureClass(ByRef clay As Single, ByRef silt As Single, ByRef sand As Single) As String
        If clay >= 40 And sand <= 45 Then
            If silt < 40 Then
                TextureClass = "clay"
            Else
                TextureClass = "silty clay"
            End If
        ElseIf clay >= 27 And sand <= 45 Then
            If sand < 20 Then
                TextureClass = "silty clay loam"
            Else
                TextureClass = "clay loam"
            End If
        ElseIf clay >= 20 And silt <= 28 Then
            If clay > 35 Then
                TextureClass = "sandy clay"
            Else
                TextureClass = "sandy clay loam"
            End If
        ElseIf silt >= 50 Then
            If silt > 80 And clay < 12 Then
                TextureClass = "silt"
            Else
                TextureClass = "silt loam"
            End If
        ElseIf clay >= 7 And sand <= 52 Then
            TextureClass = "loam"
        ElseIf sand <= 85 - 0.5 * silt Then
            TextureClass = "sandy loam"
        ElseIf sand <= 90 - 0.3333 * silt Then
            TextureClass = "loamy sand"
        Else
            TextureClass = "sand"
        End If
    End Function

    Public Sub RedimensionZThick(ByVal i As Integer)
        ' Allocates i + 1 elements, 0 to i, and discards any previous values.
        ReDim m_ZThick(i)
    End Sub

    ''' <summary>
    ''' Divides TotalLayers among the horizons in proportion to thickness. It then spreads each
    ''' horizon's thickness over its layers in hundredths, adding one unit per layer on each pass so
    ''' that sizes differ by at most one unit, and finally divides by 100. With sw_crust = 1 the top
    ''' horizon gets three fixed layers of 10 units. Otherwise the top horizon is filled after the
    ''' others, either split evenly or given graded thin layers.
    ''' </summary>
    Public Overridable Sub CalculateLayerThickness(ByRef sw_crust As Short)
        Dim psd1 As Single
        Dim i As Short

        Dim j As Short
        Dim NN As Short, T1 As Single, NLND, NLNL As Integer
        Dim N As Short
        Dim Ksum As Single, KNLND As Single, KNLNL As Single
        With Me
            RedimensionZThick(.TotalLayers - 1)
            T1 = 0
            psd1 = 0
            Ksum = 0
            KNLND = 1
            For i = 1 To .NumberOfHorizons
                ' Each horizon except the last gets Int(remaining layers * thickness / remaining
                ' depth), and the last takes what is left so that the counts sum to TotalLayers.
                ' Example: for 40 layers and thicknesses 30, 50 and 20, Int(40*30/100) = 12 is
                ' raised to 15 because the top horizon is at least 20 thick, Int(25*50/70) = 17,
                ' and the last gets 40 - 32 = 8.
                If i = .NumberOfHorizons Then
                    .Horizons.Item(i).NLayer = CShort(.TotalLayers - T1)
                Else
                    .Horizons.Item(i).NLayer = Int((.TotalLayers - T1) * .Horizons.Item(i).Thickness / (.ProfileDepth - psd1))
                    If i = 1 Then
                        If .Horizons.Item(i).Thickness >= 20 Then
                            If .Horizons.Item(i).NLayer < 15 Then .Horizons.Item(i).NLayer = 15
                        Else
                            If .Horizons.Item(i).NLayer < 3 Then .Horizons.Item(i).NLayer = 3
                        End If
                    End If
                    T1 = T1 + .Horizons.Item(i).NLayer
                    psd1 = psd1 + .Horizons.Item(i).Thickness
                End If
                ' Remembers the horizon below the top that has the most layers, taking the later
                ' one on ties, as the donor for the minimum-layer adjustment; in the example this
                ' is horizon 2.
                If .Horizons.Item(i).NLayer >= Ksum And i <> 1 Then
                    'find the layer with the max thickness
                    KNLND = i
                    Ksum = .Horizons.Item(i).NLayer
                End If
            Next i
            Ksum = 0
            KNLNL = 1
            For i = 1 To .NumberOfHorizons
                If .Horizons.Item(i).NLayer <= 1 Then
                    'if the horizon has less than 2 layers...
                    .Horizons.Item(KNLND).NLayer = .Horizons.Item(KNLND).NLayer - (2 - .Horizons.Item(i).NLayer)
                    .Horizons.Item(i).NLayer = 2
                End If
                If .Horizons.Item(i).NLayer >= Ksum And i <> 1 Then
                    'find the layer with the max thickness
                    KNLNL = i
                    Ksum = .Horizons.Item(i).NLayer
                End If
            Next i
            'verify the horizons numbers of layers
            For i = 1 To .NumberOfHorizons
                If .Horizons.Item(i).NLayer <= 1 Then
                    .Horizons.Item(KNLNL).NLayer = .Horizons.Item(KNLNL).NLayer - (2 - .Horizons.Item(i).NLayer)
                    .Horizons.Item(i).NLayer = 2
                End If
            Next i
            T1 = .TotalLayers
            N = 0
            ' With sw_crust = 1 the fill loop starts at the top horizon; otherwise it starts at
            ' horizon 2, and the top horizon is filled in the block after the loop.
            If sw_crust = 1 Then
                j = 1
            Else
                j = 2
            End If
            For NN = j To .NumberOfHorizons
                ' N becomes the index just before this horizon's first layer, so j + N with j = 1
                ' addresses that layer. Example: a top horizon with 15 layers gives N = 14 for
                ' horizon 2, whose layers take indices 15 to 31.
                N = N + If(NN > 1, .Horizons.Item(NN - 1).NLayer, 0) - 1
                NLND = 0
                ' The number of units to distribute is the thickness in hundredths, rounded by
                ' CInt; for example, thickness 50 gives 5000.
                NLNL = CInt(.Horizons.Item(NN).Thickness * 100)
                ' Each pass adds one unit to every layer in turn until all units are placed; for
                ' example, 5000 units over 17 layers give 295 to the first two layers and 294 to
                ' the rest.
                While NLND <> NLNL
                    'calculation of layer thickness
                    If sw_crust = 0 Or NN > 1 Then
                        For j = 1 To .Horizons.Item(NN).NLayer
                            m_ZThick(j + N) = m_ZThick(j + N) + 1
                            NLND = NLND + 1
                            If NLND = NLNL Then Exit For
                        Next j
                    ElseIf sw_crust And (NN = 1) Then
                        ' The crust layers at indices 0 to 2 are fixed at 10 units each, and the
                        ' loop below fills indices 3 to NLayer - 1.
                        m_ZThick(0) = 10
                        m_ZThick(1) = 10
                        m_ZThick(2) = 10
                        ' The three fixed layers count as 30 units only on the first pass, because
                        ' each pass sets them back to 10. The rest go to the layers after them.
                        If NLND = 0 Then NLND = 30
                        For j = 4 To .Horizons.Item(NN).NLayer
                            m_ZThick(j - 1) = m_ZThick(j - 1) + 1
                            NLND = NLND + 1
                            If NLND = NLNL Then Exit For
                        Next j
                    End If
                End While
                N = N + 1
            Next NN
            'THE FIRST LAYER VERY THIN AND THEN INCREASED TO 30 MM
            'CRUSTED SURFACE
            If sw_crust = 0 Then
                NLND = 0
                NLNL = CInt(.Horizons.Item(1).Thickness * 100)
                NN = 1
                ' A top horizon of at most 100 units is split evenly, like the other horizons.
                If NLNL <= 100 Then
                    While NLND <> NLNL
                        For j = 1 To .Horizons.Item(1).NLayer
                            m_ZThick(j - 1) = m_ZThick(j - 1) + 1
                            NLND = NLND + 1
                            If NLND = NLNL Then Exit For
                        Next j
                    End While
                Else
                    ' Up to four leading layers get 30, 40, 60 and 70 units, each only while the
                    ' horizon still keeps at least two more layers. If the running sum passes the
                    ' horizon's units, the last fixed layer is cut so that the sum equals the
                    ' total exactly.
                    While .Horizons.Item(1).NLayer >= NN + 2 And NN < 5
                        Select Case NN
                            Case 1
                                m_ZThick(NN - 1) = 30
                            Case 2
                                m_ZThick(1) = 40
                            Case 3
                                m_ZThick(2) = 60
                            Case 4
                                m_ZThick(3) = 70
                        End Select
                        NN = NN + 1
                        NLND = NLND + m_ZThick(NN - 2)
                        If NLND > NLNL Then
                            m_ZThick(NN - 2) = m_ZThick(NN - 2) - NLND + NLNL
                            NLND = NLNL
                            Exit While
                        End If
                    End While
                    ' The remaining units go round-robin to layers NN onward. Example: thickness
                    ' 30 with 15 layers puts 200 units in the four fixed layers and spreads 2800
                    ' over indices 4 to 14, giving 255 to the first six and 254 to the rest.
                    While NLND <> NLNL
                        For j = NN To .Horizons.Item(1).NLayer
                            m_ZThick(j - 1) = m_ZThick(j - 1) + 1

                            NLND = NLND + 1
                            If NLND = NLNL Then Exit For
                        Next j
                    End While
                End If
            End If
            ' Converts hundredths back to thickness units, so that 295 becomes 2.95 and the graded
            ' layers become 0.3, 0.4, 0.6 and 0.7.
            For j = 1 To .TotalLayers
                m_ZThick(j - 1) = m_ZThick(j - 1) / 100
            Next j
        End With
    End Sub

End Class
