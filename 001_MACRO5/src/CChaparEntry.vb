' Holds one entry: a text string paired with a Julian date stored as a Long.
Option Strict Off
Option Explicit On

<Serializable()> Public Class CChaparEntry
    Private m_str As String
    Private m_juldate As Long
    Public Property JulianDate() As Long
        Get
            JulianDate = m_juldate
        End Get
        Set(ByVal juldate As Long)
            m_juldate = juldate
        End Set
    End Property
    ''' <summary>
    ''' Overwrites both fields of this entry with the values of the source entry, so the two entries
    ''' no longer share a source of change afterwards.
    ''' </summary>
    Public Sub Copy(ByVal source As CChaparEntry)
        m_juldate = source.JulianDate
        m_str = source.IndumpString
    End Sub
    Public Property IndumpString() As String
        Get
            IndumpString = m_str
        End Get
        Set(ByVal strin As String)
            m_str = strin
        End Set
    End Property
End Class
