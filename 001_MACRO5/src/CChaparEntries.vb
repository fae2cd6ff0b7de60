' Keeps CChaparEntry objects in a VB Collection. Entries are appended or inserted before a
' position, and read back by 1-based index or by key.
Option Strict Off
Option Explicit On
<Serializable()> Public Class CChaparEntries
    Private m_chaparentries As New Collection
    Public Sub Add(ByVal obj As CChaparEntry, Optional ByVal before As String = "")
        If Len(before) = 0 Then
            m_chaparentries.Add(obj)
        Else
            ' The before text goes through CShort, so it names a 1-based position rather than a
            ' key, and non-numeric text makes the conversion throw.
            m_chaparentries.Add(obj, , CShort(before))
        End If
    End Sub
    Default Public ReadOnly Property ChaparEntry(ByVal i As Integer) As CChaparEntry
        Get
            ChaparEntry = m_chaparentries.Item(i)
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Count = m_chaparentries.Count
        End Get
    End Property
    Public ReadOnly Property Item(ByVal vntIndexKey As Object) As CChaparEntry
        Get
            Item = m_chaparentries.Item(vntIndexKey)
        End Get
    End Property
End Class
