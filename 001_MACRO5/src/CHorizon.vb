' Holds the measured properties of one soil horizon and writes them into one database row.
' Thickness and HThick are two names for one value: each setter writes both fields, so they always
' read the same. Save only fills fields and calls Update on the recordset's current row, so the
' caller must first position it or call AddNew.
Option Strict Off
Option Explicit On
<Serializable()> Public Class CHorizon
    Private m_Clay As Single 
    Private m_Silt As Single 
    Private m_Sand As Single 
    Private m_Designat As String 
    Private m_NLayer As Short 
    ''' <summary>
    ''' Kept equal to m_HThick by both thickness setters; Save writes m_HThick to the "thick"
    ''' column.
    ''' </summary>
    Private m_Thickness As Single 
    Private m_HThick As Single 
    Private m_Structure As String 
    Private m_Bulk As Single 
    Private m_Orgc As Single 
    Private m_Texture As String
    Private m_pH As Single
    Public Property pH() As Single
        Get
            pH = m_pH
        End Get
        Set
            m_pH = Value
        End Set
    End Property
    Public Property Texture() As String
        Get
            Texture = m_Texture
        End Get
        Set
            m_Texture = Value
        End Set
    End Property
    Public Property orgc() As Single
        Get
            orgc = m_Orgc
        End Get
        Set
            m_Orgc = Value
        End Set
    End Property
    Public Property bulk() As Single
        Get
            bulk = m_Bulk
        End Get
        Set
            m_Bulk = Value
        End Set
    End Property
    ''' <summary>
    ''' Save writes this value to the "structur" column.
    ''' </summary>
    Public Property Structure_Renamed() As String
        Get
            Structure_Renamed = m_Structure
        End Get
        Set
            m_Structure = Value
        End Set
    End Property
    Public Property HThick() As Single
        Get
            HThick = m_HThick
        End Get
        Set
            ' Both fields are written so that Thickness and HThick stay in step: HThick = 0.25
            ' also makes Thickness read 0.25.
            m_HThick = Value
            m_Thickness = Value
        End Set
    End Property
    Public Property Thickness() As Single
        Get
            Thickness = m_Thickness
        End Get
        Set
            m_Thickness = Value
            m_HThick = Value
        End Set
    End Property
    Public Property NLayer() As Short
        Get
            NLayer = m_NLayer
        End Get
        Set
            m_NLayer = Value
        End Set
    End Property
    Public Property Designat() As String
        Get
            Designat = m_Designat
        End Get
        Set
            m_Designat = Value
        End Set
    End Property
    Public Property sand() As Single
        Get
            sand = m_Sand
        End Get
        Set
            m_Sand = Value
        End Set
    End Property
    Public Property silt() As Single
        Get
            silt = m_Silt
        End Get
        Set
            m_Silt = Value
        End Set
    End Property
    Public Property clay() As Single
        Get
            clay = m_Clay
        End Get
        Set
            m_Clay = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies every stored field into the current row, adds the run id as R_ID and the horizon's
    ''' position j as horiz_no, then commits with Update. id and j are passed ByRef but only read
    ''' here.
    ''' </summary>
    Public Overridable Sub Save(ByRef rs As ADODB.Recordset, ByRef id As Short, ByRef j As Short)
        rs.Fields("R_ID").Value = id
        rs.Fields("Designat").Value = m_Designat
        rs.Fields("NLayer").Value = m_NLayer
        rs.Fields("thick").Value = m_HThick
        rs.Fields("Sand").Value = m_Sand
        rs.Fields("Silt").Value = m_Silt
        rs.Fields("Clay").Value = m_Clay
        rs.Fields("structur").Value = m_Structure
        rs.Fields("Bulk").Value = m_Bulk
        rs.Fields("Orgc").Value = m_Orgc
        rs.Fields("Texture").Value = m_Texture
        rs.Fields("pH").Value = m_pH
        rs.Fields("horiz_no").Value = j
        rs.Update()

    End Sub
End Class
