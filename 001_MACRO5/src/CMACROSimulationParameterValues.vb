Partial Public Class CMACROSimulation

    ''' <summary>
    ''' Writes every parameter value in the order of the resource table strParameterInfo (name,
    ''' group, size), the order WriteParameterIndex numbers. A row of size 60 takes one value per
    ''' layer, a per-horizon value repeated over its horizon's NLayer layers; sizes 10 and 100 take
    ''' one value per tillage or irrigation event, padded with zeros. The first crop and the first
    ''' irrigation of the first year get their 1-based positions as StartIndex, which the CHAPAR
    ''' entries index from.
    ''' </summary>
    Protected Overridable Function WriteParameterValues() As String
        Dim PAR() As Single
        Dim J As Short = 0
        Dim row() As String
        Dim k, size As Integer
        Dim n As Short = NumberOfParameters()
        ReDim PAR(n)
        For Each line As String In Split(My.Resources.IndumpResources.strParameterInfo, vbLf)
            row = Split(Trim(line), vbTab)
            If row(0) = "ROOTINIT" Then m_CropParameters.Crops(1).StartIndex = J + 1
            If row(0) = "IRRDAY" Then m_Irrigation.IrrigationYears(1).Irrigations(1).StartIndex = J + 1
            size = CInt(row(2))
            If size = 60 Then size = m_Properties.TotalLayers
            For k = 1 To size
                AddValue(ParameterValue(row(0), row(1), CInt(row(2)), k), PAR, J)
            Next k
        Next
        WriteParameterValues = "7       " & CStr(n) & vbCrLf & WriteParameterArray(10, PAR, "0.0000E+00")
    End Function

    ''' <summary>
    ''' The value of one parameter: item k of a 10- or 100-slot row (0 past the last event), layer
    ''' k of a per-layer row, or the single value of the row's group. Names are the property names,
    ''' but for NIRR (the first year's irrigation count), SPACE and Z (the layer thickness).
    ''' </summary>
    Private Function ParameterValue(ByVal name As String, ByVal group As String, ByVal size As Integer, ByVal k As Integer) As Single
        Select Case group
            Case "CROP"
                Return CallByName(m_CropParameters.Crops(1), name, CallType.Get)
            Case "SITE"
                If name = "SPACE" Then Return m_SiteParameters.Space_Renamed
                Return CallByName(m_SiteParameters, name, CallType.Get)
            Case "IRRIGATION"
                If name = "CRITDEF" Then Return m_Irrigation.Critdef
                With m_Irrigation.IrrigationYears(1).Irrigations
                    If name = "NIRR" Then Return .Count
                    If k > .Count Then Return 0
                    Return CallByName(.Item(k), name, CallType.Get)
                End With
            Case "TILLAGE"
                If size = 1 Then Return CallByName(m_TillageParameters, name, CallType.Get)
                If k > m_TillageParameters.TillageData.Count Then Return 0
                Return CallByName(m_TillageParameters.TillageData(k), name, CallType.Get)
            Case "BOUNDARY"
                If size = 1 Then Return CallByName(m_IBConditions, name, CallType.Get)
                Return CallByName(m_IBConditions, name, CallType.Get, k)
            Case "PROFILE"
                Return m_Properties(k - 1)
            Case "PHYSICAL"
                Return CallByName(m_PhysicalParameters, name, CallType.Get, HorizonOfLayer(k))
            Case Else
                If size = 1 Then Return CallByName(m_SoluteParameters, name, CallType.Get)
                Return CallByName(m_SoluteParameters.SoluteHorizons(HorizonOfLayer(k)), name, CallType.Get)
        End Select
    End Function

    ''' <summary>
    ''' The horizon that holds a numerical layer, counting each horizon's NLayer layers in turn.
    ''' </summary>
    Private Function HorizonOfLayer(ByVal layer As Integer) As Integer
        Dim h As Integer = 1
        Dim last As Integer = m_Properties.Horizons(1).NLayer
        While layer > last And h < m_Properties.NumberOfHorizons
            h = h + 1
            last = last + m_Properties.Horizons(h).NLayer
        End While
        HorizonOfLayer = h
    End Function
End Class
