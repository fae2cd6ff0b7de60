' Saves the parameter objects of the simulation held in m_MySim to a tab-separated text file and
' loads them back into it. WriteParameterFile empties the file, then each Write method appends one
' section: a title row followed mostly by tag-value rows or by tag-index-value rows per horizon,
' crop, layer or entry, with a row of asterisks between sections. ReadParameterFile splits the
' text into a grid of rows and tab columns and calls the Load methods in the same section order.
' The Load methods share one ByRef row cursor, and each one leaves it on its section's last row.
' SetMiscParameters runs last and fills values the file does not carry.
<Serializable()> Partial Public Class CParameterFile
    ''' <summary>
    ''' The section Write and Load methods dereference this field, so it must not be Nothing when
    ''' they run. It is Public, so other code can replace it between a save and a load. As a field
    ''' of a Serializable class, it is included when this object is serialized.
    ''' </summary>
    Public m_MySim As CMACROSimulation

    ''' <summary>
    ''' No file access happens here; sim is stored as given, and reading or writing starts only when
    ''' WriteParameterFile or ReadParameterFile is called.
    ''' </summary>
    Sub New(ByRef sim As CMACROSimulation)
        m_MySim = sim
    End Sub

    ''' <summary>
    ''' Sections are written in the same order ReadParameterFile loads them. Values are located by
    ''' row position only, so moving, adding or dropping a section here without the same change
    ''' there shifts every later section. The method is Overridable, so a derived class can change
    ''' the sequence, but it must then keep the reader in step.
    ''' </summary>
    Public Overridable Sub WriteParameterFile(ByVal filename As String)
        ' create a file
        My.Computer.FileSystem.WriteAllText(filename, "", False)

        ' Every call from here on appends with WriteAllText(..., True). The truncating write just
        ' above is what stops a second save to the same path from stacking onto the old contents.
        ' General parameters go first because ReadParameterFile begins reading at row 2 of the
        ' file.
        WriteGeneralParameters(filename)
        WriteSeparator(filename)
        WritePhysicalParameters(filename)
        WriteSeparator(filename)
        WriteProperties(filename)
        WriteSeparator(filename)
        WriteOptions(filename)
        WriteSeparator(filename)
        WriteSoluteProperties(filename)
        WriteSeparator(filename)
        WriteCropParameters(filename)
        WriteSeparator(filename)
        WriteSiteParameters(filename)
        WriteSeparator(filename)
        WriteIrrigations(filename)
        WriteSeparator(filename)
        WriteSetup(filename)
        WriteSeparator(filename)
        WriteTillageParameters(filename)
        WriteSeparator(filename)
        WriteOutputs(filename)
        WriteSeparator(filename)
        ' The last section has no separator after it; ReadParameterFile reads it with LoadIBCond
        ' and then calls SetMiscParameters.
        WriteBoundaryAndInitialConditions(filename)

    End Sub
    ''' <summary>
    ''' Writes NHORIZONS followed by five blocks, one per horizon field, each with one row per
    ''' horizon from index 1 to the count. With 2 horizons the rows run CLAY 1, CLAY 2, HTICK 1,
    ''' HTICK 2, NLAYER 1 and so on, giving 11 data rows after the title. LoadProperties reads the
    ''' blocks in the same order, taking each value from column 2.
    ''' </summary>
    Friend Sub WriteProperties(ByVal filename As String)
        Dim tmp As String = ""
        Dim P As CProperties
        Dim n As Integer
        Dim horizon As Integer

        tmp = "PROPERTIES" & vbCrLf

        P = m_MySim.Properties

        ' The count comes from the Horizons collection itself, so it always matches the number of
        ' rows in each block below.
        tmp &= "NHORIZONS" & vbTab & P.Horizons.Count & vbCrLf
        n = P.Horizons.Count

        For horizon = 1 To n
            tmp &= "CLAY" & vbTab & horizon & vbTab & P.Horizons(horizon).clay & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "HTICK" & vbTab & horizon & vbTab & P.Horizons(horizon).HThick & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "NLAYER" & vbTab & horizon & vbTab & P.Horizons(horizon).NLayer & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "ORGC" & vbTab & horizon & vbTab & P.Horizons(horizon).orgc & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "THICKNESS" & vbTab & horizon & vbTab & P.Horizons(horizon).Thickness & vbCrLf
        Next horizon
        ' Only this section is appended with ASCII; the rest use WriteAllText's default encoding.
        ' ReadParameterFile decodes the whole file as UTF-8, which reads ASCII bytes unchanged, so
        ' the numeric values here come back as written. A non-ASCII character would be written as
        ' '?'.
        My.Computer.FileSystem.WriteAllText(filename, tmp, True, System.Text.Encoding.ASCII)

    End Sub

    ''' <summary>
    ''' Writes the single outputs and then the layered outputs, each list headed by its count. It
    ''' also changes the output objects while doing so: PRECIRR and PRECIRRA are switched on, and
    ''' some layered outputs get a fixed Group. These changes stay in m_MySim after the save, not
    ''' only in the file.
    ''' </summary>
    Friend Sub WriteOutputs(ByVal filename As String)
        Dim j As Integer
        Dim l As Integer
        Dim n As Integer
        Dim p As Integer
        Dim y As Integer
        Dim k As Integer
        Dim tmp As String = ""
        Dim O As COutputs
        tmp = "OUTPUTS" & vbCrLf

        O = m_MySim.Outputs

        n = O.SingleOutput.Count
        tmp &= "NSINGLE" & vbTab & n & vbCrLf
        For p = 1 To n

            ' Enabled is set on the object before its row is built, so the file always shows these
            ' two outputs as enabled, whatever was stored before.
            If (O.SingleOutput.Item(p).OutputName = "PRECIRR" Or O.SingleOutput.Item(p).OutputName = "PRECIRRA") Then
                O.SingleOutput.Item(p).Enabled = True
            End If
            ' Each row has four fields: name, Enabled, Selected and Group. They fill columns 0 to
            ' 3 of the grid ReadParameterFile builds, which has room for five.
            tmp = tmp & O.SingleOutput.Item(p).OutputName & vbTab & O.SingleOutput.Item(p).Enabled & vbTab & O.SingleOutput.Item(p).Selected & vbTab & O.SingleOutput.Item(p).Group & vbCrLf
        Next p

        n = O.LayeredOutput.Count
        ' NLAYERED counts every layered output, including any SAMS entry whose rows the loop below
        ' leaves out.
        tmp &= "NLAYERED" & vbTab & n & vbCrLf
        For p = 1 To n
            ' These four names always get group G and TMPOR gets group X, replacing whatever group
            ' the object held.
            If (O.LayeredOutput.Item(p).OutputName = "SFLOW" Or O.LayeredOutput.Item(p).OutputName = "SFLOWOUT" Or O.LayeredOutput.Item(p).OutputName = "SOLMIC" Or O.LayeredOutput.Item(p).OutputName = "SOLMAC") Then
                O.LayeredOutput.Item(p).Group = "G"
            End If
            If (O.LayeredOutput.Item(p).OutputName = "TMPOR") Then
                O.LayeredOutput.Item(p).Group = "X"
            End If
            ' SAMS outputs are left out entirely, together with their layer rows.
            If O.LayeredOutput.Item(p).OutputName <> "SAMS" Then
                tmp = tmp & O.LayeredOutput.Item(p).OutputName & vbTab & O.LayeredOutput.Item(p).Enabled & vbTab & O.LayeredOutput.Item(p).Selected & vbTab & O.LayeredOutput.Item(p).Group & vbCrLf
                ' Layer rows follow an output only when its Selected is non-zero; otherwise the
                ' next output's row comes straight after it.
                If (O.LayeredOutput.Item(p).Selected <> 0) Then
                    l = O.LayeredOutput.Item(p).OutputLayers.Count
                    ' Layers are written in ascending LayerNo from 1 to the layer count by
                    ' scanning the whole list for each number, so stored order does not matter:
                    ' LayerNo values 3, 1, 2 come out as 1, 2, 3. A LayerNo outside 1 to Count is
                    ' never written, and a repeated LayerNo is written once for each entry that
                    ' has it.
                    For y = 1 To l
                        j = y
                        For k = 1 To l
                            If (O.LayeredOutput.Item(p).OutputLayers.Item(k).LayerNo = j) Then
                                ' The row fields are the layer number, its Selected flag and its
                                ' OutputID.
                                tmp = tmp & O.LayeredOutput.Item(p).OutputLayers.Item(k).LayerNo & vbTab & O.LayeredOutput.Item(p).OutputLayers.Item(k).Selected & vbTab & O.LayeredOutput.Item(p).OutputLayers.Item(k).OutputID & vbCrLf
                            End If
                        Next k
                    Next y
                End If
            End If
        Next p
        My.Computer.FileSystem.WriteAllText(filename, tmp, True)
    End Sub
    ''' <summary>
    ''' The separator row is never parsed; ReadParameterFile only steps over it. It must therefore
    ''' stay exactly one line for the +3 row arithmetic there to hold.
    ''' </summary>
    Friend Sub WriteSeparator(ByVal filename As String)
        Dim tmp As String = "********************************" & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tmp, True)
    End Sub

    ''' <summary>
    ''' Writes the horizon count and then 17 blocks, one per parameter, each with a row per horizon.
    ''' The count is NumberOfHorizons, not a collection count, and each value comes from an indexed
    ''' property that must accept every index from 1 to that count. With 3 horizons the section has
    ''' 52 data rows after its title.
    ''' </summary>
    Friend Sub WritePhysicalParameters(ByVal filename As String)
        Dim n As Integer
        Dim horizon As Integer
        Dim tmp As String = ""
        tmp = "PHYSICAL PARAMETERS" & vbCrLf
        Dim P As CPhysicalParameters = m_MySim.PhysicalParameters
        ' ReadParameterFile hands LoadPhysicalParameters the index of this NHORIZONS row, the
        ' first row after the title.
        n = P.NumberOfHorizons
        tmp &= "NHORIZONS" & vbTab & n & vbCrLf

        For horizon = 1 To n
            tmp &= "ALPHA" & vbTab & horizon & vbTab & P.Alpha(horizon) & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "ASCALE" & vbTab & horizon & vbTab & P.ASCALE(horizon) & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "CTEN" & vbTab & horizon & vbTab & P.Cten(horizon) & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "GAMMA" & vbTab & horizon & vbTab & P.gamma(horizon) & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "KSATMIN" & vbTab & horizon & vbTab & P.KSATMIN(horizon) & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "KSM" & vbTab & horizon & vbTab & P.KSM(horizon) & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "N" & vbTab & horizon & vbTab & P.N(horizon) & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "RESID" & vbTab & horizon & vbTab & P.Resid(horizon) & vbCrLf
        Next horizon

        ' stones
        For horizon = 1 To n
            tmp &= "STONE" & vbTab & horizon & vbTab & P.Stone(horizon) & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "TPORV" & vbTab & horizon & vbTab & P.TPORV(horizon) & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "TRAPAIR" & vbTab & horizon & vbTab & P.Trapair(horizon) & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "WILT" & vbTab & horizon & vbTab & P.WILT(horizon) & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "XMPOR" & vbTab & horizon & vbTab & P.XMPOR(horizon) & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "ZA" & vbTab & horizon & vbTab & P.Za(horizon) & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "ZM" & vbTab & horizon & vbTab & P.Zm(horizon) & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "ZN" & vbTab & horizon & vbTab & P.ZN(horizon) & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "ZP" & vbTab & horizon & vbTab & P.Zp(horizon) & vbCrLf
        Next horizon

        My.Computer.FileSystem.WriteAllText(filename, tmp, True)
    End Sub

    ''' <summary>
    ''' Writes nineteen switch rows with no count row, in the fixed order LoadOptions reads them. A
    ''' new switch needs a row here and a read at the same position there. Switches such as
    ''' sw_drivpg and sw_hydraulic are not written; SetMiscParameters assigns them after loading.
    ''' </summary>
    Friend Sub WriteOptions(ByVal filename As String)
        Dim O As COptions
        Dim tmp As String = ""
        tmp = "OPTIONS" & vbCrLf

        O = m_MySim.Options
        tmp = tmp & "AVERAGET" & vbTab & O.sw_averaget & vbCrLf
        tmp = tmp & "AVERAGEX" & vbTab & O.sw_averagex & vbCrLf
        tmp = tmp & "BOUNDARY" & vbTab & O.sw_boundary & vbCrLf
        tmp = tmp & "CHAPAR" & vbTab & O.sw_chapar & vbCrLf
        tmp = tmp & "CROP" & vbTab & O.sw_crop & vbCrLf
        tmp = tmp & "CRUST" & vbTab & O.sw_crust & vbCrLf
        tmp = tmp & "DEGKIN" & vbTab & O.sw_degkin & vbCrLf
        tmp = tmp & "DRIVING" & vbTab & O.sw_driving & vbCrLf
        tmp = tmp & "EVAPORATE" & vbTab & O.sw_evaporate & vbCrLf
        tmp = tmp & "INITIAL" & vbTab & O.sw_initial & vbCrLf
        tmp = tmp & "IRRIGATE" & vbTab & O.sw_irrigate & vbCrLf
        tmp = tmp & "KINETIC" & vbTab & O.sw_kinetic & vbCrLf
        tmp = tmp & "MASSUNITS" & vbTab & O.sw_massunits & vbCrLf
        tmp = tmp & "METABOLITE" & vbTab & O.sw_metabolite & vbCrLf
        tmp = tmp & "RAINFALL" & vbTab & O.sw_rainfall & vbCrLf
        tmp = tmp & "SOLUTE" & vbTab & O.sw_solute & vbCrLf
        tmp = tmp & "TEMPINI" & vbTab & O.sw_tempini & vbCrLf
        tmp = tmp & "TILEDRAIN" & vbTab & O.sw_tiledrain & vbCrLf
        tmp = tmp & "VARTENSION" & vbTab & O.sw_vartension & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tmp, True)
    End Sub

    ''' <summary>
    ''' Writes 18 single-value rows, then NHORIZONS and seven per-horizon blocks. The scalar rows
    ''' carry no count, so their number and order must match LoadSoluteParameters exactly. Fields
    ''' such as Genkd, Pmax and the scalar Freund are not written; SetMiscParameters sets them after
    ''' a load.
    ''' </summary>
    Friend Sub WriteSoluteProperties(ByVal filename As String)
        Dim n As Integer
        Dim horizon As Integer
        Dim tmp As String = ""
        tmp = "SOLUTE PARAMETERS" & vbCrLf

        Dim S As CSoluteParameters = m_MySim.SoluteParameters

        tmp &= "CANDEG" & vbTab & S.Candeg & vbCrLf
        tmp &= "CONC" & vbTab & S.Conc & vbCrLf
        tmp &= "DIFF" & vbTab & S.Diff & vbCrLf
        tmp &= "DV" & vbTab & S.Dv & vbCrLf
        tmp &= "EXPB" & vbTab & S.Expb & vbCrLf
        tmp &= "FCONVERT" & vbTab & S.FConvert & vbCrLf
        tmp &= "FEXT" & vbTab & S.Fext & vbCrLf
        tmp &= "FRACEQ" & vbTab & S.FracEq & vbCrLf
        tmp &= "FRACK" & vbTab & S.frack & vbCrLf
        tmp &= "FRACMAC" & vbTab & S.Fracmac & vbCrLf
        tmp &= "FSTAR" & vbTab & S.Fstar & vbCrLf
        tmp &= "PF1" & vbTab & S.Pf1 & vbCrLf
        tmp &= "PF2" & vbTab & S.Pf2 & vbCrLf
        tmp &= "SORPRATE" & vbTab & S.SorpRate & vbCrLf
        tmp &= "TREF" & vbTab & S.Tref & vbCrLf
        tmp &= "TRESP" & vbTab & S.Tresp & vbCrLf
        tmp &= "KOC" & vbTab & S.Koc & vbCrLf
        tmp &= "ZMIX" & vbTab & S.Zmix & vbCrLf
        ' The horizon count here is that of SoluteHorizons, which is separate from the Properties
        ' horizons and the physical NumberOfHorizons. Nothing in this method checks that the three
        ' agree.
        n = S.SoluteHorizons.Count
        tmp &= "NHORIZONS" & vbTab & n & vbCrLf

        For horizon = 1 To n
            tmp &= "AEXC" & vbTab & horizon & vbTab & S.SoluteHorizons(horizon).Aexc & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "DEGMAL" & vbTab & horizon & vbTab & S.SoluteHorizons(horizon).Degmal & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "DEGMAS" & vbTab & horizon & vbTab & S.SoluteHorizons(horizon).Degmas & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "DEGMIL" & vbTab & horizon & vbTab & S.SoluteHorizons(horizon).Degmil & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "DEGMIS" & vbTab & horizon & vbTab & S.SoluteHorizons(horizon).Degmis & vbCrLf
        Next horizon

        For horizon = 1 To n
            ' These per-horizon FREUND rows are stored on each solute horizon. The scalar
            ' SoluteParameters.Freund is a separate field, set by SetMiscParameters.
            tmp &= "FREUND" & vbTab & horizon & vbTab & S.SoluteHorizons(horizon).Freund & vbCrLf
        Next horizon

        For horizon = 1 To n
            tmp &= "ZKD" & vbTab & horizon & vbTab & S.SoluteHorizons(horizon).Zkd & vbCrLf
        Next horizon

        My.Computer.FileSystem.WriteAllText(filename, tmp, True)
    End Sub

    ''' <summary>
    ''' Writes NCROPS and then 33 blocks, one per crop field, each with a row per crop. With 2 crops
    ''' that gives 67 data rows: NCROPS, ATTEN 1, ATTEN 2, BETA 1, BETA 2 and so on down to ZHMIN 2.
    ''' </summary>
    Friend Sub WriteCropParameters(ByVal filename As String)
        Dim n As Integer
        Dim crop As Integer
        Dim tmp As String = ""
        tmp = "CROP PARAMETERS" & vbCrLf

        Dim C As CCropParameters = m_MySim.CropParameters

        ' Crops are indexed from 1 to Count, the same range LoadCropParameters rebuilds.
        n = C.Crops.Count
        tmp &= "NCROPS" & vbTab & n & vbCrLf

        For crop = 1 To n
            tmp &= "ATTEN" & vbTab & crop & vbTab & C.Crops(crop).Atten & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "BETA" & vbTab & crop & vbTab & C.Crops(crop).Beta & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "CANCAP" & vbTab & crop & vbTab & C.Crops(crop).Cancap & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "CFORM" & vbTab & crop & vbTab & C.Crops(crop).Cform & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "CRITAIR" & vbTab & crop & vbTab & C.Crops(crop).Critair & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "DFORM" & vbTab & crop & vbTab & C.Crops(crop).Dform & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "FAWC" & vbTab & crop & vbTab & C.Crops(crop).Fawc & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "HCROP" & vbTab & crop & vbTab & C.Crops(crop).Hcrop & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "HMAX" & vbTab & crop & vbTab & C.Crops(crop).Hmax & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "IDMAX" & vbTab & crop & vbTab & C.Crops(crop).Idmax & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "IDMAX2" & vbTab & crop & vbTab & C.Crops(crop).Idmax2 & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "IDSTART" & vbTab & crop & vbTab & C.Crops(crop).Idstart & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "IDSTART2" & vbTab & crop & vbTab & C.Crops(crop).Idstart2 & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "IHARV" & vbTab & crop & vbTab & C.Crops(crop).Iharv & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "IHARV2" & vbTab & crop & vbTab & C.Crops(crop).Iharv2 & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "LAIC" & vbTab & crop & vbTab & C.Crops(crop).Laic & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "LAIHAR" & vbTab & crop & vbTab & C.Crops(crop).Laihar & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "LAIMAX" & vbTab & crop & vbTab & C.Crops(crop).Laimax & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "LAIMIN" & vbTab & crop & vbTab & C.Crops(crop).Laimin & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "NCROP" & vbTab & crop & vbTab & C.Crops(crop).Ncrop & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "RI50" & vbTab & crop & vbTab & C.Crops(crop).Ri50 & vbCrLf
        Next crop

        For crop = 1 To n
            tmp &= "ROOTDEP" & vbTab & crop & vbTab & C.Crops(crop).Rootdep & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "ROOTINIT" & vbTab & crop & vbTab & C.Crops(crop).Rootinit & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "ROOTMAX" & vbTab & crop & vbTab & C.Crops(crop).Rootmax & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "RPIN" & vbTab & crop & vbTab & C.Crops(crop).Rpin & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "RSMIN" & vbTab & crop & vbTab & C.Crops(crop).Rsmin & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "RSURF" & vbTab & crop & vbTab & C.Crops(crop).Rsurf & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "WATEN" & vbTab & crop & vbTab & C.Crops(crop).Waten & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "VPD50" & vbTab & crop & vbTab & C.Crops(crop).Vpd50 & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "ZALP" & vbTab & crop & vbTab & C.Crops(crop).Zalp & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "ZDATEMIN" & vbTab & crop & vbTab & C.Crops(crop).Zdatemin & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "ZDATEMIN2" & vbTab & crop & vbTab & C.Crops(crop).Zdatemin2 & vbCrLf
        Next crop
        For crop = 1 To n
            tmp &= "ZHMIN" & vbTab & crop & vbTab & C.Crops(crop).Zhmin & vbCrLf
        Next crop

        My.Computer.FileSystem.WriteAllText(filename, tmp, True)
    End Sub
    ''' <summary>
    ''' Writes fourteen single-value rows, which LoadSiteParameters reads back in the same order
    ''' from column 1. The SPACE tag carries the Space_Renamed value.
    ''' </summary>
    Friend Sub WriteSiteParameters(ByVal filename As String)
        Dim tmp As String = ""
        Dim S As CSiteParameters
        tmp = "SITE PARAMETERS" & vbCrLf

        S = m_MySim.SiteParameters
        tmp &= "ALBEDO" & vbTab & S.Albedo & vbCrLf
        tmp &= "ANNAMP" & vbTab & S.Annamp & vbCrLf
        tmp &= "ANNTAV" & vbTab & S.Anntav & vbCrLf
        tmp &= "DRAINDEP" & vbTab & S.Draindep & vbCrLf
        tmp &= "DWRL" & vbTab & S.Dwrl & vbCrLf
        tmp &= "LAYERD" & vbTab & S.Layerd & vbCrLf
        tmp &= "PHI" & vbTab & S.Phi & vbCrLf
        tmp &= "RAINCO" & vbTab & S.Rainco & vbCrLf
        tmp &= "RGWFLOW" & vbTab & S.Rgwflow & vbCrLf
        tmp &= "RINTEN" & vbTab & S.Rinten & vbCrLf
        tmp &= "SNOWCO" & vbTab & S.Snowco & vbCrLf
        tmp &= "SNOWMF" & vbTab & S.Snowmf & vbCrLf
        tmp &= "SPACE" & vbTab & S.Space_Renamed & vbCrLf
        tmp &= "ZMET" & vbTab & S.Zmet & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tmp, True)
    End Sub

    ''' <summary>
    ''' Writes seven single values and then three per-layer blocks. Each block's length is
    ''' GeneralParameters.NLayer, not the size of the arrays, so Solinit, TempIni and ThetaIni must
    ''' accept every index from 1 to NLayer. With NLayer 20, the blocks add 60 rows.
    ''' </summary>
    Friend Sub WriteBoundaryAndInitialConditions(ByVal filename As String)
        Dim n As Integer
        Dim layer As Integer

        Dim tmp As String = ""
        tmp = "BOUNDARY AND INITIAL CONDITIONS" & vbCrLf

        Dim IC As CInitBoundaryParameters = m_MySim.IBConditions

        tmp &= "AREA" & vbTab & IC.Area & vbCrLf
        tmp &= "BGRAD" & vbTab & IC.Bgrad & vbCrLf
        tmp &= "BOTEN" & vbTab & IC.Boten & vbCrLf
        tmp &= "CONCIN" & vbTab & IC.Concin & vbCrLf
        tmp &= "CONSTSTA" & vbTab & IC.Const_sta & vbCrLf
        tmp &= "GWFLUX" & vbTab & IC.Gwflux & vbCrLf
        tmp &= "IASCALE" & vbTab & IC.I_Ascale & vbCrLf
        ' After a load, NLayer holds the value LoadGeneralParameters read from the file's second
        ' NUMERICAL LAYERS row.
        n = m_MySim.GeneralParameters.NLayer

        For layer = 1 To n
            tmp &= "SOLINIT" & vbTab & layer & vbTab & IC.Solinit(layer) & vbCrLf
        Next layer

        For layer = 1 To n
            tmp &= "TEMPINI" & vbTab & layer & vbTab & IC.TempIni(layer) & vbCrLf
        Next layer

        For layer = 1 To n
            tmp &= "THETAINI" & vbTab & layer & vbTab & IC.ThetaIni(layer) & vbCrLf
        Next layer
        My.Computer.FileSystem.WriteAllText(filename, tmp, True)
    End Sub


    ''' <summary>
    ''' Writes IRRSAME, CRITDEF and the year count. Then, for each year, it writes an IRRYEAR row,
    ''' an NIRRIGATIONS row and seven rows per irrigation. Unlike the horizon and crop sections,
    ''' values are grouped by irrigation rather than by field, and every value sits in column 1.
    ''' </summary>
    Friend Sub WriteIrrigations(ByVal filename As String)
        Dim j As Integer
        Dim n As Integer
        Dim tmp As String = ""
        tmp = "IRRIGATION PARAMETERS" & vbCrLf

        Dim Irr As CIrrigationParameters = m_MySim.Irrigation
        tmp &= "IRRSAME" & vbTab & Irr.Irrsame & vbCrLf
        tmp &= "CRITDEF" & vbTab & Irr.Critdef & vbCrLf
        ' The count comes from the IrrigationYears collection, not from the Irryears property that
        ' LoadIrrigationParameters sets.
        tmp &= "IRRYEARS" & vbTab & Irr.IrrigationYears.Count & vbCrLf
        For n = 1 To Irr.IrrigationYears.Count
            ' The IRRYEAR row holds only the year's position in the collection. The loader steps
            ' over it and numbers years with its own loop counter.
            tmp &= "IRRYEAR" & vbTab & n & vbCrLf
            tmp &= "NIRRIGATIONS" & vbTab & Irr.IrrigationYears(n).Irrigations.Count & vbCrLf
            For j = 1 To Irr.IrrigationYears(n).Irrigations.Count
                tmp &= "IRRIGNO" & vbTab & Irr.IrrigationYears(n).Irrigations(j).Irrigno & vbCrLf
                tmp &= "IRRDAY" & vbTab & Irr.IrrigationYears(n).Irrigations(j).Irrday & vbCrLf
                tmp &= "IRRSTART" & vbTab & Irr.IrrigationYears(n).Irrigations(j).Irrstart & vbCrLf
                tmp &= "IRREND" & vbTab & Irr.IrrigationYears(n).Irrigations(j).Irrend & vbCrLf
                tmp &= "AMIR" & vbTab & Irr.IrrigationYears(n).Irrigations(j).Amir & vbCrLf
                tmp &= "CONCI" & vbTab & Irr.IrrigationYears(n).Irrigations(j).Conci & vbCrLf
                tmp &= "ZFINT" & vbTab & Irr.IrrigationYears(n).Irrigations(j).Zfint & vbCrLf
            Next j
        Next n
        My.Computer.FileSystem.WriteAllText(filename, tmp, True)
    End Sub

    ''' <summary>
    ''' Writes fifteen rows, which LoadSetup reads back. Dates are written as year, month, day, hour
    ''' and minute in the layout yyyy-MM-dd HH:mm, with each part after the year padded to two
    ''' digits by the "0#" format. Seconds are not kept, so they come back as 0.
    ''' </summary>
    Friend Sub WriteSetup(ByVal filename As String)
        Dim tmp As String = ""
        tmp = "SETUP" & vbCrLf

        Dim S As CSimulationSetup = m_MySim.Setup
        tmp &= "DATEFILE" & vbTab & S.DateFile & vbCrLf
        tmp &= "DRIVINGFILE" & vbTab & S.DrivingFile & vbCrLf
        tmp &= "DRIVINGPERIOD" & vbTab & S.DrivingPeriod & vbCrLf
        ' LoadSetup cuts this text at fixed character positions, so the year must have four
        ' digits; it is written unpadded.
        tmp &= "ENDDATE" & vbTab & S.EndDate.Year & "-" & Format(S.EndDate.Month, "0#") & "-" & Format(S.EndDate.Day, "0#") & _
                                     " " & Format(S.EndDate.Hour, "0#") & ":" & Format(S.EndDate.Minute, "0#") & vbCrLf
        tmp &= "OUTPUTFILE" & vbTab & S.MACROOutputFile & vbCrLf
        tmp &= "METFILE" & vbTab & S.MetFile & vbCrLf
        tmp &= "METPERIOD" & vbTab & S.MetPeriod & vbCrLf
        ' NUMLAYERS is the row LoadSetup uses for both NNumericalLayers and TotPhysLayer.
        tmp &= "NUMLAYERS" & vbTab & S.NNumericalLayers & vbCrLf
        tmp &= "OUTINTD" & vbTab & S.Outintd & vbCrLf
        tmp &= "OUTINTM" & vbTab & S.outintm & vbCrLf
        tmp &= "PERIODFILE10" & vbTab & S.PeriodFile10 & vbCrLf
        tmp &= "STARTDATE" & vbTab & S.StartDate.Year & "-" & Format(S.StartDate.Month, "0#") & "-" & Format(S.StartDate.Day, "0#") & _
                                    " " & Format(S.StartDate.Hour, "0#") & ":" & Format(S.StartDate.Minute, "0#") & vbCrLf

        tmp &= "RAINFALLFILE" & vbTab & S.RainfallFile & vbCrLf
        tmp &= "TENSIONFILE" & vbTab & S.TensionFile & vbCrLf
        ' LoadSetup stops on this last row without reading it, so TotPhysLayer comes back equal to
        ' NUMLAYERS.
        tmp &= "TOTPHYSLAYER" & vbTab & S.TotPhysLayer & vbCrLf

        My.Computer.FileSystem.WriteAllText(filename, tmp, True)
    End Sub


    ''' <summary>
    ''' Writes rows 0 to 5 of the file with no separator before them: the first NUMERICAL LAYERS
    ''' row, the title, RUNID, NUMERICAL LAYERS again, NHORIZON and NLAYER. ReadParameterFile starts
    ''' at row 2 because of this layout.
    ''' </summary>
    Friend Sub WriteGeneralParameters(ByVal filename As String)
        Dim tmp As String = ""

        ' Row 0 sits before the title and is never read, since reading begins at row 2.
        tmp &= "NUMERICAL LAYERS" & vbTab & m_MySim.Setup.TotPhysLayer & vbCrLf
        tmp &= "GENERAL PARAMETERS" & vbCrLf
        tmp &= "RUNID" & vbTab & m_MySim.RunID & vbCrLf
        ' This is row 3. LoadGeneralParameters takes GeneralParameters.NLayer from this value,
        ' which is Setup.TotPhysLayer at save time.
        tmp &= "NUMERICAL LAYERS" & vbTab & m_MySim.Setup.TotPhysLayer & vbCrLf
        Dim G As CGeneralParameters = m_MySim.GeneralParameters
        tmp &= "NHORIZON" & vbTab & G.NHorizon & vbCrLf
        ' This is the section's last row; LoadGeneralParameters leaves its cursor here without
        ' reading it.
        tmp &= "NLAYER" & vbTab & G.NLayer & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tmp, True)
    End Sub

    ''' <summary>
    ''' Writes 13 single-value rows, including NTILL, then five blocks of NTill rows each. NTill is
    ''' both the count written and the loop bound, so TillageData must hold at least NTill entries
    ''' when saving.
    ''' </summary>
    Friend Sub WriteTillageParameters(ByVal filename As String)
        Dim lines As Integer
        Dim i As Integer
        Dim tmp As String = ""
        Dim T As CTillageParameters
        My.Computer.FileSystem.WriteAllText(filename, tmp, True)
        tmp = "TILLAGE PARAMETERS" & vbCrLf

        T = m_MySim.TillageParameters
        tmp &= "CRUSTSTA" & vbTab & T.CrustSta & vbCrLf
        tmp &= "DUMMY" & vbTab & T.Dummy & vbCrLf
        tmp &= "GAMMASEAL" & vbTab & T.GammaSeal & vbCrLf
        tmp &= "GAMMATILL" & vbTab & T.GammaTill & vbCrLf
        tmp &= "HALFCRUS" & vbTab & T.HalfCrus & vbCrLf
        tmp &= "HALFRAIN" & vbTab & T.HalfRain & vbCrLf
        tmp &= "KSMSEAL" & vbTab & T.KsmSeal & vbCrLf
        tmp &= "KSMTILLE" & vbTab & T.KsmTille & vbCrLf
        tmp &= "MACDCH" & vbTab & T.MacdCh & vbCrLf
        tmp &= "MACPCH" & vbTab & T.MacpCh & vbCrLf
        tmp &= "NTILL" & vbTab & T.NTill & vbCrLf
        tmp &= "XMPORSEAL" & vbTab & T.XmporSeal & vbCrLf
        tmp &= "ZNSEAL" & vbTab & T.ZnSeal & vbCrLf

        ' With NTill 0 the five loops write nothing, and the section ends on ZNSEAL.
        lines = T.NTill
        For i = 1 To lines
            tmp &= "TASCALE" & vbTab & i & vbTab & T.TillageData(i).TAscale & vbCrLf
        Next i
        For i = 1 To lines
            tmp &= "TILLCONS" & vbTab & i & vbTab & T.TillageData(i).TillCons & vbCrLf
        Next i
        For i = 1 To lines
            tmp &= "TILLDAY" & vbTab & i & vbTab & T.TillageData(i).TillDay & vbCrLf
        Next i
        For i = 1 To lines
            tmp &= "TILLINT" & vbTab & i & vbTab & T.TillageData(i).TillInt & vbCrLf
        Next i
        For i = 1 To lines
            tmp &= "TILLLAY" & vbTab & i & vbTab & T.TillageData(i).TillLay & vbCrLf
        Next i

        My.Computer.FileSystem.WriteAllText(filename, tmp, True)
    End Sub

    ''' <summary>
    ''' Loads a file in the layout WriteParameterFile produces into m_MySim. The variable i is a
    ''' single row cursor: each Load receives it on its section's first data row and hands it back
    ''' on that section's last row. Adding 3 then passes the separator and the next title and lands
    ''' on the next section's first data row.
    ''' </summary>
    Friend Sub ReadParameterFile(ByVal filename As String)
        Dim data() As String
        Dim str(,) As String
        Dim lines As Integer
        Dim line() As String
        Dim i As Integer
        Dim j As Integer

        ' Column 0 tags are never checked on reading. Every value is found by its row position
        ' alone, so each Write method and its matching Load method must keep exactly the same rows
        ' in the same order. The text is decoded as UTF-8, the encoding the sections are written in.
        data = Split(My.Computer.FileSystem.ReadAllText(filename, System.Text.Encoding.UTF8), vbCrLf)

        ' The text ends with vbCrLf, so the final element of data is an empty string that UBound
        ' counts; its row stays unused.
        lines = UBound(data)
        ' The grid has columns 0 to 4. Output rows are the widest at four fields, so everything
        ' fits; a line with more than five tab fields would throw IndexOutOfRangeException. Cells
        ' past a row's last field stay Nothing.
        ReDim str(lines, 4)
        For i = 0 To lines
            line = Split(data(i), vbTab)
            For j = 0 To UBound(line)
                str(i, j) = line(j)
            Next j
        Next i

        ' Rows 0 and 1 are the leading NUMERICAL LAYERS row and the GENERAL PARAMETERS title, so
        ' RUNID is row 2.
        i = 2
        LoadGeneralParameters(str, i)
        ' Worked through: LoadGeneralParameters returns i = 5, the NLAYER row. Adding 3 gives 8,
        ' which skips the separator at row 6 and the PHYSICAL PARAMETERS title at row 7 and lands
        ' on the NHORIZONS row.
        i = i + 3
        LoadPhysicalParameters(str, i)
        i = i + 3
        LoadProperties(str, i)
        i = i + 3
        LoadOptions(str, i)
        ' Recalculated with the crust switch of this file, which LoadProperties could not know.
        m_MySim.Properties.CalculateLayerThickness(m_MySim.Options.sw_crust)
        i = i + 3
        LoadSoluteParameters(str, i)
        i = i + 3
        LoadCropParameters(str, i)
        i = i + 3
        LoadSiteParameters(str, i)
        i = i + 3
        LoadIrrigationParameters(str, i)
        i = i + 3
        LoadSetup(str, i)
        i = i + 3
        LoadTillageParameters(str, i)
        i = i + 3
        LoadOutputs(str, i)
        i = i + 3
        LoadIBCond(str, i)
        i = i + 3
        ' SetMiscParameters must come after the Loads because they replace the TillageData and
        ' SoluteHorizons collections it writes into. It also overwrites TillInt of the first
        ' tillage entry, which LoadTillageParameters has just read.
        SetMiscParameters()


    End Sub
    ''' <summary>
    ''' Assigns fixed values to fields the file never holds: solute constants, five option switches,
    ''' Partinit, and the per-horizon Fmobile, Psexc and Scalepsi. Calling it again resets these
    ''' same fields to the same values.
    ''' </summary>
    Friend Sub SetMiscParameters()
        ' sets parameters not stored in the parameterfile
        Dim i As Integer

        With m_MySim
            ' None of these solute constants has a row in the SOLUTE PARAMETERS section, so they
            ' get the same values on every load.
            .SoluteParameters.Genkd = 5.0
            .SoluteParameters.Freund = 1.0
            .SoluteParameters.Pmax = 0.1
            .SoluteParameters.Zkdpc = 1.0
            .SoluteParameters.Filtermi = 50.0
            .SoluteParameters.Vref = 50.0
            .SoluteParameters.Settle = 0.7
            .SoluteParameters.Refilter = 5.0
            .SoluteParameters.Replen = 1.0
            .SoluteParameters.gravit = 0.003
            ' These five switches are not among the nineteen WriteOptions writes.
            .Options.sw_drivpg = 1
            .Options.sw_lisallv = 2
            .Options.sw_hydraulic = 1
            .Options.sw_hysteres = 1
            .Options.sw_immobile = 1
            .IBConditions.Partinit = 0.1
            ' TillageData has no first entry when NTill is 0, so the overwrite is guarded. When it
            ' runs, the loaded TILLINT value of entry 1 is replaced by 0.5.
            If .TillageParameters.NTill > 0 Then
                .TillageParameters.TillageData(1).TillInt = 0.5
            End If
            ' The loop bound is the solute horizon count, which also indexes
            ' PhysicalParameters.Scalepsi. Scalepsi must therefore accept every index from 1 to
            ' SoluteHorizons.Count.
            For i = 1 To .SoluteParameters.SoluteHorizons.Count
                .SoluteParameters.SoluteHorizons.Item(i).Fmobile = 0.5
                .SoluteParameters.SoluteHorizons.Item(i).Psexc = 10.0
                .PhysicalParameters.Scalepsi(i) = 0.5
            Next i


        End With
    End Sub

#Region "load TYPE"
    ''' <summary>
    ''' Starts on the CRUSTSTA row and leaves i on the last row consumed. TillageData is replaced
    ''' by the file's entries.
    ''' </summary>
    Friend Sub LoadTillageParameters(ByVal str As String(,), ByRef i As Integer)
        Dim n As Integer

        With m_MySim.TillageParameters
            ' The 13 single values are read from column 1, one row each, in the order
            ' WriteTillageParameters writes them.
            .CrustSta = str(i, 1)
            i += 1
            .Dummy = str(i, 1)
            i += 1
            .GammaSeal = str(i, 1)
            i += 1
            .GammaTill = str(i, 1)
            i += 1
            .HalfCrus = str(i, 1)
            i += 1
            .HalfRain = str(i, 1)
            i += 1
            .KsmSeal = str(i, 1)
            i += 1
            .KsmTille = str(i, 1)
            i += 1
            .MacdCh = str(i, 1)
            i += 1
            .MacpCh = str(i, 1)
            i += 1
            .NTill = str(i, 1)
            i += 1
            .XmporSeal = str(i, 1)
            i += 1
            .ZnSeal = str(i, 1)
            i += 1

            ' CInt throws InvalidCastException if the NTILL field is not numeric.
            ' The writer groups the rows by field (tag, entry number, value), so each field is read
            ' for every entry in turn, from column 2.
            .TillageData = New collTillage
            For n = 1 To CInt(.NTill)
                .TillageData.Add()
            Next n
            For n = 1 To CInt(.NTill)
                .TillageData(n).TAscale = str(i, 2)
                i += 1
            Next n
            For n = 1 To CInt(.NTill)
                .TillageData(n).TillCons = str(i, 2)
                i += 1
            Next n
            For n = 1 To CInt(.NTill)
                .TillageData(n).TillDay = str(i, 2)
                i += 1
            Next n
            For n = 1 To CInt(.NTill)
                .TillageData(n).TillInt = str(i, 2)
                i += 1
            Next n
            For n = 1 To CInt(.NTill)
                .TillageData(n).TillLay = str(i, 2)
                i += 1
            Next n
            ' Steps back from the first row past the last TILLLAY block to the last row consumed.
            ' With NTill 0 that is the ZNSEAL row; with NTill 2 it is 22 rows after CRUSTSTA.
            i -= 1

        End With
    End Sub

    ' load setup
    Friend Sub LoadSetup(ByVal str As String(,), ByRef i As Integer)
        ' Starts on DATEFILE and reads 14 of the 15 rows WriteSetup writes. The cursor ends on the
        ' unread TOTPHYSLAYER row, the section's last, which keeps the caller's +3 step correct.
        With m_MySim.Setup
            .DateFile = str(i, 1)
            i += 1
            .DrivingFile = str(i, 1)
            i += 1
            .DrivingPeriod = str(i, 1)
            i += 1
            ' Splits the yyyy-MM-dd HH:mm text by position: characters 1-4 are the year, 6-7 the
            ' month, 9-10 the day, 12-13 the hour and 15-16 the minute, with seconds set to 0.
            ' Text that is too short or non-numeric throws InvalidCastException, and an impossible
            ' date throws ArgumentOutOfRangeException.
            .EndDate = New Date(Left(str(i, 1), 4), CInt(Mid(str(i, 1), 6, 2)), CInt(Mid(str(i, 1), 9, 2)), CInt(Mid(str(i, 1), 12, 2)), CInt(Mid(str(i, 1), 15, 2)), 0)
            i += 1
            .MACROOutputFile = str(i, 1)
            i += 1
            .MetFile = str(i, 1)
            i += 1
            .MetPeriod = str(i, 1)
            i += 1
            .NNumericalLayers = str(i, 1)
            i += 1
            ' TotPhysLayer is copied from NUMLAYERS, overwriting the value LoadGeneralParameters
            ' set earlier in the same load.
            .TotPhysLayer = .NNumericalLayers

            .Outintd = str(i, 1)
            i += 1
            .outintm = str(i, 1)
            i += 1
            .PeriodFile10 = str(i, 1)
            i += 1
            ' Uses the same position-based parse as EndDate.
            .StartDate = New Date(Left(str(i, 1), 4), CInt(Mid(str(i, 1), 6, 2)), CInt(Mid(str(i, 1), 9, 2)), CInt(Mid(str(i, 1), 12, 2)), CInt(Mid(str(i, 1), 15, 2)), 0)

            i += 1
            .RainfallFile = str(i, 1)
            i += 1
            .TensionFile = str(i, 1)
            i += 1
        End With
    End Sub

    ''' <summary>
    ''' IrrigationYears is replaced by the file's years. Each year is addressed through Count,
    ''' which is the one just added.
    ''' </summary>
    Friend Sub LoadIrrigationParameters(ByVal str As String(,), ByRef i As Integer)
        Dim nyears As Integer
        Dim nirrigations As Integer
        Dim y As Integer
        Dim j As Integer
        With m_MySim.Irrigation
            .Irrsame = str(i, 1)
            i += 1
            .Critdef = str(i, 1)
            i += 1
            ' nyears is the IRRYEARS count; a non-numeric value throws InvalidCastException on
            ' this conversion.
            nyears = str(i, 1)
            i += 1
            .Irryears = nyears
            .IrrigationYears = New collIrrigationYears
            For y = 1 To .Irryears
                ' Steps onto this year's NIRRIGATIONS row, passing over the IRRYEAR row, whose
                ' number is not read. The year index passed to Add is the loop counter y.
                i += 1
                .IrrigationYears.Add()
                nirrigations = str(i, 1)
                i += 1
                For j = 1 To nirrigations
                    ' Each irrigation is added with IrrYear set to the loop position y, then
                    ' filled from seven consecutive column-1 rows in the writer's order.
                    .IrrigationYears(.IrrigationYears.Count).Irrigations.Add(IrrYear:=y)
                    .IrrigationYears(.IrrigationYears.Count).Irrigations(j).Irrigno = str(i, 1)
                    i += 1
                    .IrrigationYears(.IrrigationYears.Count).Irrigations(j).Irrday = str(i, 1)
                    i += 1
                    .IrrigationYears(.IrrigationYears.Count).Irrigations(j).Irrstart = str(i, 1)
                    i += 1
                    .IrrigationYears(.IrrigationYears.Count).Irrigations(j).Irrend = str(i, 1)
                    i += 1
                    .IrrigationYears(.IrrigationYears.Count).Irrigations(j).Amir = str(i, 1)
                    i += 1
                    .IrrigationYears(.IrrigationYears.Count).Irrigations(j).Conci = str(i, 1)
                    i += 1
                    .IrrigationYears(.IrrigationYears.Count).Irrigations(j).Zfint = str(i, 1)
                    i += 1
                Next j
            Next y
            ' Steps back to the last row consumed. With one year of two irrigations, the section
            ' spans 19 rows from IRRSAME to the second ZFINT. With zero years, i ends on IRRYEARS.
            i -= 1
        End With
    End Sub

    ''' <summary>
    ''' Starts on ALBEDO and reads 14 rows from column 1. The cursor ends on ZMET without a further
    ''' step, which is already the section's last row.
    ''' </summary>
    Friend Sub LoadSiteParameters(ByVal str As String(,), ByRef i As Integer)
        With m_MySim.SiteParameters
            .Albedo = str(i, 1)
            i += 1
            .Annamp = str(i, 1)
            i += 1
            .Anntav = str(i, 1)
            i += 1
            .Draindep = str(i, 1)
            i += 1
            .Dwrl = str(i, 1)
            i += 1
            .Layerd = str(i, 1)
            i += 1
            .Phi = str(i, 1)
            i += 1
            .Rainco = str(i, 1)
            i += 1
            .Rgwflow = str(i, 1)
            i += 1
            .Rinten = str(i, 1)
            i += 1
            .Snowco = str(i, 1)
            i += 1
            .Snowmf = str(i, 1)
            i += 1
            .Space_Renamed = str(i, 1)
            i += 1
            .Zmet = str(i, 1)

        End With
    End Sub
    ''' <summary>
    ''' Starts on NCROPS, empties Crops and rebuilds it with one entry per crop in the file. It then
    ''' reads 33 field blocks, taking values from column 2 because column 1 holds the crop number.
    ''' </summary>
    Friend Sub LoadCropParameters(ByVal str As String(,), ByRef i As Integer)
        Dim crop As Integer
        Dim ncrop As Integer
        With m_MySim.CropParameters
            ' Count is taken before the loop because each Remove(1) shrinks it. Removing the first
            ' item that many times leaves the collection empty.
            ncrop = .Crops.Count
            For crop = 1 To ncrop
                .Crops.Remove(1)
            Next crop

            ncrop = str(i, 1)
            i += 1
            For crop = 1 To ncrop
                ' The new crops occupy positions 1 to ncrop, which is how the blocks below index
                ' them.
                .Crops.Add(1, crop, "crop")
            Next crop

            For crop = 1 To ncrop
                .Crops(crop).Atten = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Beta = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Cancap = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Cform = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Critair = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Dform = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Fawc = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Hcrop = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Hmax = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Idmax = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Idmax2 = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Idstart = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Idstart2 = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Iharv = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Iharv2 = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Laic = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Laihar = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Laimax = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Laimin = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Ncrop = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Ri50 = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Rootdep = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Rootinit = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Rootmax = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Rpin = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Rsmin = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Rsurf = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Waten = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Vpd50 = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Zalp = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Zdatemin = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Zdatemin2 = str(i, 2)
                i += 1
            Next crop
            For crop = 1 To ncrop
                .Crops(crop).Zhmin = str(i, 2)
                i += 1
            Next crop
            ' Steps back to the last row consumed. With 2 crops that is the second ZHMIN row, 66
            ' rows after NCROPS; with 0 crops it is NCROPS itself.
            i -= 1
        End With
    End Sub

    ''' <summary>
    ''' Starts on CANDEG and reads the 18 single values. It then replaces SoluteHorizons with the
    ''' file's horizons and reads seven blocks, each value from column 2.
    ''' </summary>
    Friend Sub LoadSoluteParameters(ByVal str As String(,), ByRef i As Integer)
        Dim nhorizons As Integer
        Dim n As Integer
        Dim horizon As Integer

        With m_MySim.SoluteParameters
            .Candeg = str(i, 1)
            i += 1
            .Conc = str(i, 1)
            i += 1
            .Diff = str(i, 1)
            i += 1
            .Dv = str(i, 1)
            i += 1
            .Expb = str(i, 1)
            i += 1
            .FConvert = str(i, 1)
            i += 1
            .Fext = str(i, 1)
            i += 1
            .FracEq = str(i, 1)
            i += 1
            .frack = str(i, 1)
            i += 1
            .Fracmac = str(i, 1)
            i += 1
            .Fstar = str(i, 1)
            i += 1
            .Pf1 = str(i, 1)
            i += 1
            .Pf2 = str(i, 1)
            i += 1
            .SorpRate = str(i, 1)
            i += 1
            .Tref = str(i, 1)
            i += 1
            .Tresp = str(i, 1)
            i += 1
            .Koc = str(i, 1)
            i += 1
            .Zmix = str(i, 1)
            i += 1

            ' Empties the collection by removing the first item as many times as it held at the
            ' start.
            nhorizons = .SoluteHorizons.Count
            For n = 1 To nhorizons
                .SoluteHorizons.Remove(1)
            Next n
            ' i stays on the NHORIZONS row while the horizons are added, and only then moves to
            ' the first AEXC row.
            nhorizons = str(i, 1)
            For horizon = 1 To nhorizons
                .SoluteHorizons.Add()
            Next horizon
            i += 1
            For horizon = 1 To nhorizons
                .SoluteHorizons(horizon).Aexc = str(i, 2)
                i += 1
            Next horizon

            For horizon = 1 To nhorizons
                .SoluteHorizons(horizon).Degmal = str(i, 2)
                i += 1
            Next horizon

            For horizon = 1 To nhorizons
                .SoluteHorizons(horizon).Degmas = str(i, 2)
                i += 1
            Next horizon

            For horizon = 1 To nhorizons
                .SoluteHorizons(horizon).Degmil = str(i, 2)
                i += 1
            Next horizon

            For horizon = 1 To nhorizons
                .SoluteHorizons(horizon).Degmis = str(i, 2)
                i += 1
            Next horizon

            For horizon = 1 To nhorizons
                .SoluteHorizons(horizon).Freund = str(i, 2)
                i += 1
            Next horizon

            For horizon = 1 To nhorizons
                .SoluteHorizons(horizon).Zkd = str(i, 2)
                i += 1
            Next horizon
            ' Leaves i on the last ZKD row, or on NHORIZONS when the count is 0.
            i -= 1
        End With
    End Sub

    ''' <summary>
    ''' Starts on AVERAGET and reads the nineteen switches from column 1. The variable i ends on
    ''' VARTENSION with no further step, which is the section's last row.
    ''' </summary>
    Friend Sub LoadOptions(ByVal str As String(,), ByRef i As Integer)
        With m_MySim.Options
            .sw_averaget = str(i, 1)
            i += 1
            .sw_averagex = str(i, 1)
            i += 1
            .sw_boundary = str(i, 1)
            i += 1
            .sw_chapar = str(i, 1)
            i += 1
            .sw_crop = str(i, 1)
            i += 1
            .sw_crust = str(i, 1)
            i += 1
            .sw_degkin = str(i, 1)
            i += 1
            .sw_driving = str(i, 1)
            i += 1
            .sw_evaporate = str(i, 1)
            i += 1
            .sw_initial = str(i, 1)
            i += 1
            .sw_irrigate = str(i, 1)
            i += 1
            .sw_kinetic = str(i, 1)
            i += 1
            .sw_massunits = str(i, 1)
            i += 1
            .sw_metabolite = str(i, 1)
            i += 1
            .sw_rainfall = str(i, 1)
            i += 1
            .sw_solute = str(i, 1)
            i += 1
            .sw_tempini = str(i, 1)
            i += 1
            .sw_tiledrain = str(i, 1)
            i += 1
            .sw_vartension = str(i, 1)
        End With
    End Sub

    ''' <summary>
    ''' Starts on NHORIZONS, replaces Horizons with the file's horizons and reads five blocks from
    ''' column 2. It then derives the layer thicknesses.
    ''' </summary>
    Friend Sub LoadProperties(ByVal str As String(,), ByRef i As Integer)
        Dim nhorizons As Integer
        Dim n As Integer
        Dim horizon As Integer

        With m_MySim.Properties

            nhorizons = .Horizons.Count
            For n = 1 To nhorizons
                .Horizons.Remove(1)
            Next n
            ' The count is converted from column 1 of NHORIZONS. A count of 0 leaves Horizons
            ' empty, and the blocks below read nothing.
            nhorizons = str(i, 1)
            For horizon = 1 To nhorizons
                .Horizons.Add()
            Next horizon
            i += 1

            For horizon = 1 To nhorizons
                .Horizons(horizon).clay = str(i, 2)
                i += 1
            Next horizon

            For horizon = 1 To nhorizons
                .Horizons(horizon).HThick = str(i, 2)
                i += 1
            Next horizon

            For horizon = 1 To nhorizons
                .Horizons(horizon).NLayer = str(i, 2)
                i += 1
            Next horizon

            For horizon = 1 To nhorizons
                .Horizons(horizon).orgc = str(i, 2)
                i += 1
            Next horizon

            For horizon = 1 To nhorizons
                .Horizons(horizon).Thickness = str(i, 2)
                i += 1
            Next horizon

            ' Leaves i on the last THICKNESS row, or on NHORIZONS when there are no horizons.
            i -= 1
            ' NLayer was set earlier in the same load by LoadGeneralParameters, from the second
            ' NUMERICAL LAYERS row.
            .TotalLayers = m_MySim.GeneralParameters.NLayer

            ' LoadOptions runs after this section in ReadParameterFile, which calculates the
            ' thicknesses again with the file's sw_crust.
            .CalculateLayerThickness(m_MySim.Options.sw_crust)

        End With

    End Sub

    ''' <summary>
    ''' Starts on RUNID at row 2 and reads rows 2 to 4. It leaves i on row 5, the unread NLAYER row,
    ''' which is the section's last.
    ''' </summary>
    Friend Sub LoadGeneralParameters(ByVal str As String(,), ByRef i As Integer)
        With m_MySim
            .RunID = str(i, 1)
            i += 1
            ' Row 3 is the second NUMERICAL LAYERS row, so NLayer gets the saved
            ' Setup.TotPhysLayer value. That value is copied into both Setup layer fields, which
            ' LoadSetup later sets again from NUMLAYERS.
            .GeneralParameters.NLayer = str(i, 1)
            .Setup.TotPhysLayer = .GeneralParameters.NLayer
            .Setup.NNumericalLayers = .GeneralParameters.NLayer

            i += 1
            .GeneralParameters.NHorizon = str(i, 1)
            i += 1
        End With
    End Sub
#End Region
End Class
