<Serializable()> _
Friend Class CParameter
    Private m_Name As String
    Private m_Value As String
    Private m_Help As String

    Public Sub New(ByVal name As String, ByVal val As Single)
        m_Name = name
        Value = val
    End Sub

    Public Property Name() As String
        Get
            Name = m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

    ''' <summary>
    ''' Value is held as text and converted on every get and set, in the invariant culture.
    ''' </summary>
    Public Property Value() As Single
        Get
            Value = Single.Parse(m_Value, Globalization.CultureInfo.InvariantCulture)
        End Get
        Set(ByVal value As Single)
            m_Value = value.ToString("R", Globalization.CultureInfo.InvariantCulture)
        End Set
    End Property

End Class
