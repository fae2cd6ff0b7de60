Partial Public Class CParameterFile
#Region "load TYPE"
    ''' <summary>
    ''' Sizes the arrays from NHORIZONS, then reads the per-horizon rows of WritePhysicalParameters
    ''' (tag, horizon number, value), so values come from column 2.
    ''' </summary>
    Friend Sub LoadPhysicalParameters(ByVal str As String(,), ByRef i As Integer)
        Dim nhorizons As Short
        Dim horizon As Integer
        With m_MySim.PhysicalParameters
            nhorizons = str(i, 1)
            .RedimArrays(nhorizons)
            i += 1
            For horizon = 1 To nhorizons
                .Alpha(horizon) = str(i, 2)
                i += 1
            Next horizon
            For horizon = 1 To nhorizons
                .ASCALE(horizon) = str(i, 2)
                i += 1
            Next horizon
            For horizon = 1 To nhorizons
                .Cten(horizon) = str(i, 2)
                i += 1
            Next horizon
            For horizon = 1 To nhorizons
                .Gamma(horizon) = str(i, 2)
                i += 1
            Next horizon
            For horizon = 1 To nhorizons
                .KSATMIN(horizon) = str(i, 2)
                i += 1
            Next horizon
            For horizon = 1 To nhorizons
                .KSM(horizon) = str(i, 2)
                i += 1
            Next horizon
            For horizon = 1 To nhorizons
                .N(horizon) = str(i, 2)
                i += 1
            Next horizon
            For horizon = 1 To nhorizons
                .Resid(horizon) = str(i, 2)
                i += 1
            Next horizon
            For horizon = 1 To nhorizons
                .Stone(horizon) = str(i, 2)
                i += 1
            Next horizon
            For horizon = 1 To nhorizons
                .TPORV(horizon) = str(i, 2)
                i += 1
            Next horizon
            For horizon = 1 To nhorizons
                .Trapair(horizon) = str(i, 2)
                i += 1
            Next horizon
            For horizon = 1 To nhorizons
                .WILT(horizon) = str(i, 2)
                i += 1
            Next horizon
            For horizon = 1 To nhorizons
                .XMPOR(horizon) = str(i, 2)
                i += 1
            Next horizon
            For horizon = 1 To nhorizons
                .Za(horizon) = str(i, 2)
                i += 1
            Next horizon
            For horizon = 1 To nhorizons
                .Zm(horizon) = str(i, 2)
                i += 1
            Next horizon
            For horizon = 1 To nhorizons
                .ZN(horizon) = str(i, 2)
                i += 1
            Next horizon
            For horizon = 1 To nhorizons
                .Zp(horizon) = str(i, 2)
                i += 1
            Next horizon
            i -= 1
        End With
    End Sub

    ''' <summary>
    ''' Creates both output lists. Single rows are name, enabled, selected, group. NLAYERED can
    ''' count a SAMS entry that is never written, so layered rows are read up to the separator:
    ''' a row with a numeric first column is a layer (number, selected, output id) of the output
    ''' above it.
    ''' </summary>
    Friend Sub LoadOutputs(ByVal str As String(,), ByRef i As Integer)
        Dim n As Integer
        Dim p As Integer
        Dim O As COutput = Nothing
        With m_MySim.Outputs
            .SingleOutput = New collOutputs
            .LayeredOutput = New collOutputs
            n = str(i, 1)
            For p = 1 To n
                i += 1
                .SingleOutput.Add(str(i, 0), str(i, 2), str(i, 3), str(i, 1))
            Next p
            i += 1
            Do While str(i + 1, 0) <> "********************************"
                i += 1
                If IsNumeric(str(i, 0)) Then
                    O.OutputLayers.Add(str(i, 2), str(i, 0), str(i, 1))
                Else
                    O = .LayeredOutput.Add(str(i, 0), str(i, 2), str(i, 3), str(i, 1), 0, 0, New collOutputLayers)
                End If
            Loop
        End With
    End Sub

    ''' <summary>
    ''' Reads the scalars, then GeneralParameters.NLayer rows each of SOLINIT, TEMPINI and THETAINI
    ''' into the arrays that LoadProperties sized through TotalLayers.
    ''' </summary>
    Friend Sub LoadIBCond(ByVal str As String(,), ByRef i As Integer)
        Dim layer As Integer
        Dim n As Integer = m_MySim.GeneralParameters.NLayer
        With m_MySim.IBConditions
            .Area = str(i, 1)
            i += 1
            .Bgrad = str(i, 1)
            i += 1
            .Boten = str(i, 1)
            i += 1
            .Concin = str(i, 1)
            i += 1
            .Const_sta = str(i, 1)
            i += 1
            .Gwflux = str(i, 1)
            i += 1
            .I_Ascale = str(i, 1)
            i += 1
            For layer = 1 To n
                .SolInit(layer) = str(i, 2)
                i += 1
            Next layer
            For layer = 1 To n
                .TempIni(layer) = str(i, 2)
                i += 1
            Next layer
            For layer = 1 To n
                .ThetaIni(layer) = str(i, 2)
                i += 1
            Next layer
            i -= 1
        End With
    End Sub
#End Region
End Class
