<Serializable()> _
Friend Class CParameter
    Private m_Name As String
    Private m_Value As String
    Private m_Help As String

    Public Sub New(ByVal name As String, ByVal val As Single)
        m_Name = name
        m_Value = val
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
    ''' Value is held as text and converted on every get and set, so CSng and CStr follow the
    ''' current culture.
    ''' </summary>
    Public Property Value() As Single
        Get
            Value = CSng(m_Value)
        End Get
        Set(ByVal value As Single)
            m_Value = CStr(value)
        End Set
    End Property

End Class
