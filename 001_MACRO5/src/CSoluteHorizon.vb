''' <summary>
''' Holds the solute parameters of one soil horizon, ten single-precision values set through the
''' accessors, and writes them into a recordset that the caller supplies. Save fills the current row
''' of that recordset, tags it with the run ID and layer number passed in, and commits it with
''' Update. The caller therefore opens the recordset, adds or positions the row before each call,
''' and closes it afterward.
''' </summary>
<Serializable()> Public Class CSoluteHorizon
    Private m_Fmobile As Single
    Private m_Aexc As Single
    Private m_Psexc As Single
    Private m_Alpha As Single
    Private m_Freund As Single
    Private m_Zkd As Single

    'solute degradtion parameters, degmil, degmal, degmis, degmas
    Private m_Degmil As Single
    Private m_Degmal As Single
    Private m_Degmis As Single
    Private m_Degmas As Single

    ''' <summary>
    ''' Writes into whatever row is current in rs: calling it after AddNew for each horizon appends
    ''' one row per horizon, while calling it on an existing row overwrites that row. The id and j
    ''' arguments are passed ByRef but are not changed.
    ''' </summary>
    Sub Save(ByRef rs As ADODB.Recordset, ByRef id As Short, ByRef j As Short)
        rs.Fields("R_ID").Value = id
        rs.Fields("Layer_no").Value = j
        rs.Fields("Fmobile").Value = m_Fmobile
        rs.Fields("Aexc").Value = m_Aexc
        rs.Fields("Psexc").Value = m_Psexc
        rs.Fields("Alpha").Value = m_Alpha
        rs.Fields("Zkd").Value = m_Zkd
        rs.Fields("Degmil").Value = m_Degmil
        rs.Fields("Degmal").Value = m_Degmal
        rs.Fields("Degmis").Value = m_Degmis
        rs.Fields("Degmas").Value = m_Degmas
        rs.Fields("Freund").Value = m_Freund
        ' Update commits this row at once, so if a later horizon fails, the rows already saved
        ' stay in the table.
        rs.Update()
    End Sub

#Region " Accessors "

    Public Property Degmas() As Single
        Get
            Degmas = m_Degmas
        End Get
        Set(ByVal Value As Single)
            m_Degmas = Value
        End Set
    End Property
    Public Property Degmis() As Single
        Get
            Degmis = m_Degmis
        End Get
        Set(ByVal Value As Single)
            m_Degmis = Value
        End Set
    End Property
    Public Property Degmal() As Single
        Get
            Degmal = m_Degmal
        End Get
        Set(ByVal Value As Single)
            m_Degmal = Value
        End Set
    End Property

    Public Property Degmil() As Single
        Get
            Degmil = m_Degmil
        End Get
        Set(ByVal Value As Single)
            m_Degmil = Value
        End Set
    End Property


    Public Property Zkd() As Single
        Get
            Zkd = m_Zkd
        End Get
        Set(ByVal Value As Single)
            m_Zkd = Value
        End Set
    End Property

    Public Property Freund() As Single
        Get
            Freund = m_Freund
        End Get
        Set(ByVal Value As Single)
            m_Freund = Value
        End Set
    End Property

    Public Property alpha() As Single
        Get
            alpha = m_Alpha
        End Get
        Set(ByVal Value As Single)
            m_Alpha = Value
        End Set
    End Property

    Public Property Psexc() As Single
        Get
            Psexc = m_Psexc
        End Get
        Set(ByVal Value As Single)
            m_Psexc = Value
        End Set
    End Property

    Public Property Aexc() As Single
        Get
            Aexc = m_Aexc
        End Get
        Set(ByVal Value As Single)
            m_Aexc = Value
        End Set
    End Property

    Public Property Fmobile() As Single
        Get
            Fmobile = m_Fmobile
        End Get
        Set(ByVal Value As Single)
            m_Fmobile = Value
        End Set
    End Property

#End Region

End Class
