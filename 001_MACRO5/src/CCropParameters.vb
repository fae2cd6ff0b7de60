' Moves a run's crop list between the collCrops collection and the Crop table, choosing rows by
' the simulation's RunID. SaveCrops either appends one row per crop or overwrites the run's
' existing rows in order. When overwriting, it first trims surplus rows and adds rows where there
' are too few. LoadCrops empties the collection and rebuilds it from the run's rows. The
' CMACROSimulation given to the constructor supplies both the connection and the run ID for both
' calls.
Option Strict Off
Option Explicit On

<Serializable()> Public Class CCropParameters
    Private mvarCrops As New collCrops
    Public Property Crops() As collCrops
        Get
            Crops = mvarCrops
        End Get
        Set(ByVal value As collCrops)
            mvarCrops = value
        End Set
    End Property
    Protected m_MySimulation As CMACROSimulation
    Public Sub New(ByVal sim As CMACROSimulation)
        m_MySimulation = sim
    End Sub
    ''' <summary>
    ''' Example of a plain save with 5 stored rows and 3 crops: two rows are deleted from the end
    ''' and the remaining 3 are overwritten. With 2 rows and 3 crops, 2 are overwritten and a third
    ''' is added.
    ''' </summary>
    Public Overridable Sub SaveCrops(ByRef SaveAs As Boolean)
        Dim rs As New ADODB.Recordset
        Dim rscrop As Short
        Dim rsnumber As Short
        Dim i As Short
        Dim iend As Short
        If SaveAs = True Then
            ' Save-as opens the whole table because it only appends and never touches existing
            ' rows.
            rs.Open("select * from [Crop]", m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        Else
            rs.Open("SELECT * FROM Crop WHERE R_ID=" & m_MySimulation.RunID, m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If Not rs.EOF Then rs.MoveFirst()
        End If
        rsnumber = NumberOfRecords(rs)
        ' delete any excess records from database
        If (rsnumber > mvarCrops.Count) And (Not SaveAs) Then
            rs.MoveLast()
            iend = rsnumber - mvarCrops.Count
            For i = 1 To iend
                rs.Delete()
                rs.MoveLast()
            Next
        End If
        ' The count is taken again after trimming, so the loop below knows how many existing rows
        ' it can overwrite before it must add new ones.
        If Not rs.EOF Then rs.MoveFirst()
        rsnumber = NumberOfRecords(rs)
        For rscrop = 1 To mvarCrops.Count
            ' A new row is added for every crop on save-as, or once the run's existing rows have
            ' run out.
            If (SaveAs Or rscrop > rsnumber) Then
                rs.AddNew()
            End If
            With mvarCrops.Item(rscrop)
                ' Each crop is given the recordset on its current row together with the run ID.
                .Save(rs, m_MySimulation.RunID)
            End With
            ' On save-as the cursor stays on the freshly added row, so only a plain save steps
            ' forward through existing rows.
            If Not SaveAs Then
                rs.MoveNext()
            End If
        Next rscrop
        rs.Close()
    End Sub
    Public Overridable Sub LoadCrops()
        Dim rscrop As ADODB.Recordset
        Dim i As Short
        Dim MyCrop As CCrop
        rscrop = New ADODB.Recordset
        rscrop.Open("SELECT * FROM Crop WHERE R_ID=" & m_MySimulation.RunID, m_MySimulation.Connection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        ' Remove all old elements from the collection
        For i = 1 To mvarCrops.Count
            ' Removing item 1 once per element empties the collection, because each removal shifts
            ' the remaining items down.
            mvarCrops.Remove(1)
        Next i
        ' now fetch crop records from database, creating new elements in the collection
        While Not rscrop.EOF
            ' A row whose values cannot be added is skipped and reading continues with the next
            ' row. The second-crop dates are read only when Ncrop is 2, as Save writes them.
            On Error GoTo handlereaderror
            MyCrop = mvarCrops.Add(rscrop.Fields("Year").Value, rscrop.Fields("Ncrop").Value, rscrop.Fields("cropname").Value, rscrop.Fields("Rootinit").Value, rscrop.Fields("Rootmax").Value, rscrop.Fields("Rootdep").Value, rscrop.Fields("Cform").Value, rscrop.Fields("Rpin").Value, rscrop.Fields("Fawc").Value, rscrop.Fields("Critair").Value, rscrop.Fields("Beta").Value, rscrop.Fields("Cancap").Value, rscrop.Fields("Zalp").Value, rscrop.Fields("Idstart").Value, rscrop.Fields("Idmax").Value, rscrop.Fields("Iharv").Value, rscrop.Fields("Zhmin").Value, rscrop.Fields("Laic").Value, rscrop.Fields("Laimin").Value, rscrop.Fields("Laimax").Value, rscrop.Fields("Zdatemin").Value, rscrop.Fields("Dform").Value, rscrop.Fields("Laihar").Value, rscrop.Fields("Hmax").Value, rscrop.Fields("Rsmin").Value, rscrop.Fields("Atten").Value, rscrop.Fields("Hcrop").Value, rscrop.Fields("Rsurf").Value, rscrop.Fields("Waten").Value, rscrop.Fields("Ri50").Value, rscrop.Fields("Vpd50").Value, "") 'AddCrop
            If MyCrop.Ncrop = 2 Then
                MyCrop.Idstart2 = rscrop.Fields("Idstart2").Value
                MyCrop.Idmax2 = rscrop.Fields("Idmax2").Value
                MyCrop.Iharv2 = rscrop.Fields("Iharv2").Value
                MyCrop.Zdatemin2 = rscrop.Fields("Zdatemin2").Value
            End If
handlereaderror:
            ' Clears a handled error, so the handler catches the error of a later row too.
            On Error GoTo -1
            rscrop.MoveNext()
        End While
        rscrop.Close()
    End Sub
End Class
