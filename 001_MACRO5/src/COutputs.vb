' Saves and restores a simulation's output selections in a database through ADO. Two collections
' are kept: single-valued outputs, and layered outputs that also have per-layer selections. These
' map to the Output and Output() tables, and the layer rows sit in OutputLayers, keyed by the
' parent row's Output()ID. LoadOutput builds the list of names from the run 1 rows, then overlays
' the flags and layers stored for the current run. SaveOutput writes the collections back, either
' as new rows or over the current run's rows. Both use the Connection and RunID of the simulation
' passed to the constructor.
Imports ADODB


<Serializable()> _
Public Class COutputs
    Protected mvarSingleOutput As collOutputs
    Protected mvarLayeredOutput As collOutputs

    Private m_MySimulation As CMACROSimulation
    Public ReadOnly Property MySim() As CMACROSimulation
        Get
            Return m_MySimulation
        End Get
    End Property

    ''' <summary>
    ''' The simulation supplies the Connection and RunID that every query in this class uses.
    ''' </summary>
    Public Sub New(ByVal sim As CMACROSimulation)
        m_MySimulation = sim
    End Sub

    ''' <summary>
    ''' With SaveAs set, every output becomes a new row tagged with the current RunID. Otherwise the
    ''' current run's rows are overwritten in cursor order. For example, three single outputs in run
    ''' 5 overwrite the first three R_ID=5 rows, so the stored rows must line up with the collection
    ''' by position.
    ''' </summary>
    Overridable Sub SaveOutput(ByRef SaveAs As Boolean)
        'this will be the same for the simulations
        'For the simulation part overwrite this function
        'Shared part
        Dim OutputRec1, OutputRec2 As Recordset
        Dim m, n As Short
        OutputRec1 = New Recordset


        'overwrite the previous data
        If SaveAs Then
            OutputRec1.Open("SELECT * FROM [Output]", _
            m_MySimulation.Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, -1)
        Else
            OutputRec1.Open("SELECT * FROM [Output] WHERE R_ID=" & CStr(m_MySimulation.RunID), _
            m_MySimulation.Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, -1)
            OutputRec1.MoveFirst()
        End If

        Dim x As COutput
        ' Without SaveAs there is no AddNew, so each Update rewrites the row the cursor is on, and
        ' MoveNext then moves to the next row.
        For m = 1 To mvarSingleOutput.Count
            If SaveAs Then
                OutputRec1.AddNew()
            End If
            x = mvarSingleOutput.Item(m)
            OutputRec1.Fields("Var").Value = x.OutputName
            OutputRec1.Fields("Group").Value = x.Group
            OutputRec1.Fields("Selected").Value = x.Selected
            OutputRec1.Fields("Enabled").Value = x.Enabled
            OutputRec1.Fields("R_ID").Value = m_MySimulation.RunID
            OutputRec1.Update()
            If Not SaveAs Then
                OutputRec1.MoveNext()
            End If
        Next
        OutputRec1.Close()

        If SaveAs Then
            ' The layered pass reuses the same recordset, now opened on the Output() table.
            OutputRec1.Open("SELECT * FROM [Output()]", _
                  m_MySimulation.Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, -1)
        Else
            OutputRec1.Open("SELECT * FROM [Output()] WHERE R_ID=" & CStr(m_MySimulation.RunID), _
               m_MySimulation.Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, -1)

            OutputRec1.MoveFirst()

        End If

        OutputRec2 = New Recordset
        For m = 1 To mvarLayeredOutput.Count
            If SaveAs Then
                OutputRec1.AddNew()
            End If
            Dim xLayered As COutput
            xLayered = mvarLayeredOutput.Item(m)
            OutputRec1.Fields("Var").Value = xLayered.OutputName
            OutputRec1.Fields("Group").Value = xLayered.Group
            OutputRec1.Fields("Last_Layer").Value = xLayered.LastLayer
            OutputRec1.Fields("First_Layer").Value = xLayered.FirstLayer
            OutputRec1.Fields("Selected").Value = xLayered.Selected
            OutputRec1.Fields("Enabled").Value = xLayered.Enabled
            OutputRec1.Fields("R_ID").Value = m_MySimulation.RunID
            OutputRec1.Update()

            ' The key is read from the row just updated, so the layer rows are tied to that parent
            ' row. The recordset is opened and closed once for each layered output.
            OutputRec2.Open("SELECT * FROM [OutputLayers] WHERE [Output()ID]=" & OutputRec1.Fields("Output()ID").Value, _
              m_MySimulation.Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, -1)
            ' When overwriting, the parent row's old layer rows are deleted first, so a save
            ' leaves only the layers now in the collection.
            If Not SaveAs Then

                If Not OutputRec2.EOF Then OutputRec2.MoveFirst()

                Do While Not OutputRec2.EOF
                    OutputRec2.Delete(AffectEnum.adAffectCurrent)
                    OutputRec2.MoveNext()
                Loop
            End If


            ' An output with no layer collection keeps its parent row, but no layer rows are
            ' written for it.
            If Not IsNothing(mvarLayeredOutput.Item(m).OutputLayers) Then
                With mvarLayeredOutput.Item(m).OutputLayers
                    For n = 1 To .Count
                        OutputRec2.AddNew()
                        OutputRec2.Fields("Output()ID").Value = OutputRec1.Fields("Output()ID").Value
                        OutputRec2.Fields("LayerNO").Value = .Item(n).LayerNo
                        OutputRec2.Fields("Selected").Value = .Item(n).Selected
                    Next n
                End With
                If Not OutputRec2.EOF Then OutputRec2.Update()
            End If
            OutputRec2.Close()

            OutputRec1.MoveNext()
        Next

        OutputRec1.Close()
    End Sub

    ''' <summary>
    ''' Both collections are replaced, so any earlier objects and selections are dropped.
    ''' </summary>
    Sub LoadOutput()
        Dim RecOutput, recLayers As Recordset

        Dim I As Short


        RecOutput = New Recordset
        recLayers = New Recordset


        mvarSingleOutput = New collOutputs

        mvarLayeredOutput = New collOutputs


        ' Names and groups always come from the run 1 rows, whatever the current run is. Other
        ' fields start at the defaults passed to Add and are filled in below.
        RecOutput.Open("select * from [Output] where R_ID=1", m_MySimulation.Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, -1)
        RecOutput.MoveFirst()

        Do While Not RecOutput.EOF
            With mvarSingleOutput
                .Add(RecOutput.Fields("Var").Value, 0, RecOutput.Fields("Group").Value, 0, 0, 0, Nothing, "")
            End With
            RecOutput.MoveNext()
        Loop
        RecOutput.Close()

        RecOutput.Open("select * from [Output()] where R_ID=1", m_MySimulation.Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, -1)

        RecOutput.MoveFirst()

        Do While Not RecOutput.EOF
            With mvarLayeredOutput
                .Add(RecOutput.Fields("Var").Value, 0, RecOutput.Fields("Group").Value, 0, 0, 0, Nothing, "")
            End With
            RecOutput.MoveNext()
        Loop
        RecOutput.Close()

        'MACRO 4.0 compatibility
        If mvarLayeredOutput.Count = 48 Then
            With mvarLayeredOutput
                .Add("SAMS", 0, "D", 0, 0, 0, Nothing, "")
            End With
        End If
        'MACRO 4.0 compatibility end


        'this overwrites the predone stuff from above
        For I = 1 To mvarSingleOutput.Count
            ' Single quotes in the name are doubled so the name stays one SQL string. For example,
            ' O'X becomes Var='O''X'.
            RecOutput.Open("SELECT * FROM [Output] WHERE R_ID=" & CStr(m_MySimulation.RunID) & " AND Var='" & Replace(mvarSingleOutput.Item(I).OutputName, "'", "''") & "'", _
                           m_MySimulation.Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, -1)
            ' A name with no row for this run keeps the defaults from above.
            If Not RecOutput.EOF Then RecOutput.MoveFirst()
            ' If several rows match, the last one read sets the flags.
            Do While Not RecOutput.EOF
                ' In run 1, Enabled is forced to True and only Selected is read. For example,
                ' RunID 3 takes both flags from the row, while RunID 1 ignores the stored Enabled.
                If m_MySimulation.RunID > 1 Then
                    mvarSingleOutput.Item(I).Selected = CShort(RecOutput.Fields("Selected").Value)
                    mvarSingleOutput.Item(I).Enabled = CShort(RecOutput.Fields("Enabled").Value)
                Else
                    mvarSingleOutput.Item(I).Selected = CShort(RecOutput.Fields("Selected").Value)
                    mvarSingleOutput.Item(I).Enabled = True

                End If

                RecOutput.MoveNext()
            Loop
            RecOutput.Close()
        Next I

        'this has values added later
        For I = 1 To mvarLayeredOutput.Count
            'layered output
            RecOutput.Open("SELECT * FROM [Output()] WHERE R_ID=" & CStr(m_MySimulation.RunID) & " AND Var='" & Replace(mvarLayeredOutput.Item(I).OutputName, "'", "''") & "'", _
                           m_MySimulation.Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, -1)

            ' Every layered output gets a fresh, empty layer collection, so a name with no row for
            ' this run ends up with no layers.
            mvarLayeredOutput.Item(I).OutputLayers = New collOutputLayers
            If Not RecOutput.EOF Then RecOutput.MoveFirst()

            Do While Not RecOutput.EOF
                'first the layers
                recLayers.Open("SELECT * FROM [OutputLayers] WHERE [Output()ID]=" & RecOutput.Fields(0).Value & "  ORDER BY LayerNO", m_MySimulation.Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, -1)
                Do While Not recLayers.EOF
                    ' If adding a layer with its stored Selected value fails, the layer is added
                    ' again with Selected set to 0, so one bad value does not stop the load.
                    Try

                        With mvarLayeredOutput.Item(I).OutputLayers
                            .Add(recLayers.Fields("Output()ID").Value, recLayers.Fields("LayerNo").Value, recLayers.Fields("Selected").Value, "")
                        End With
                    Catch
                        With mvarLayeredOutput.Item(I).OutputLayers
                            .Add(recLayers.Fields("Output()ID").Value, recLayers.Fields("LayerNo").Value, 0, "")
                        End With
                    End Try

                    recLayers.MoveNext()
                Loop
                recLayers.Close()

                'the parent output
                mvarLayeredOutput.Item(I).Selected = RecOutput.Fields("Selected").Value
                mvarLayeredOutput.Item(I).Enabled = RecOutput.Fields("Enabled").Value

                RecOutput.MoveNext()
            Loop
            RecOutput.Close()


        Next I

    End Sub

    ''' <summary>
    ''' Setting this property replaces the list that SaveOutput writes and GetOutput searches.
    ''' LoadOutput rebuilds it.
    ''' </summary>
    Property LayeredOutput() As collOutputs
        Get
            'used when returning a value to the object variable on the client
            LayeredOutput = mvarLayeredOutput
        End Get
        Set(ByVal value As collOutputs)
            mvarLayeredOutput = value
        End Set
    End Property

    Property SingleOutput() As collOutputs
        Get
            'used when returning a value to the object variable on the client
            SingleOutput = mvarSingleOutput
        End Get
        Set(ByVal value As collOutputs)
            mvarSingleOutput = value
        End Set
    End Property

    ''' <summary>
    ''' The single outputs are searched before the layered ones, and the first exact name match is
    ''' returned. If no name matches, the result is Nothing.
    ''' </summary>
    Function GetOutput(ByVal OutputName As String) As COutput
        Dim x As COutput
        For Each x In mvarSingleOutput
            If x.OutputName = OutputName Then
                Return x
            End If
        Next

        For Each x In mvarLayeredOutput
            If x.OutputName = OutputName Then
                Return x
            End If
        Next
        Return Nothing
    End Function

End Class
