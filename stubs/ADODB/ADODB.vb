' Stand-in for ADODB, the COM data library, which no package registry serves. It holds only the
' members this project calls and hands the work to SQLite through Mono.Data.Sqlite: a Recordset
' reads its rows when opened and writes each change straight back, keyed by the table's rowid.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace ADODB
    Public Enum CursorTypeEnum
        adOpenDynamic = 2
    End Enum

    Public Enum LockTypeEnum
        adLockOptimistic = 3
    End Enum

    Public Enum AffectEnum
        adAffectCurrent = 1
    End Enum

    Public Class Connection
        Friend Db As SqliteConnection

        ''' <summary>
        ''' Only the connection string's Data Source is used: it names the SQLite database file.
        ''' </summary>
        Public Sub Open(ByVal ConnectionString As String)
            Dim m As Match = Regex.Match(ConnectionString, "Data Source\s*=\s*([^;]+)", RegexOptions.IgnoreCase)
            Db = New SqliteConnection("Data Source=" & m.Groups(1).Value.Trim())
            Db.Open()
        End Sub

        Public Sub Close()
            Db.Close()
            Db = Nothing
        End Sub
    End Class

    Public Class Field
        Private ReadOnly m_rs As Recordset
        Private ReadOnly m_col As Integer

        Friend Sub New(ByVal rs As Recordset, ByVal col As Integer)
            m_rs = rs
            m_col = col
        End Sub

        Public Property Value() As Object
            Get
                Return m_rs.CurrentRow()(m_col)
            End Get
            Set(ByVal v As Object)
                m_rs.CurrentRow()(m_col) = If(v Is Nothing, DBNull.Value, v)
                m_rs.Pending.Add(m_col)
            End Set
        End Property
    End Class

    Public Class Fields
        Private ReadOnly m_rs As Recordset

        Friend Sub New(ByVal rs As Recordset)
            m_rs = rs
        End Sub

        ''' <summary>
        ''' By name, case-insensitive, or by ordinal from 0.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Dim col As Integer
                If TypeOf Index Is String Then
                    col = m_rs.Names.FindIndex(1, Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If col < 1 Then Throw New ArgumentException("Item cannot be found in the collection: " & CStr(Index))
                Else
                    col = CInt(Index) + 1
                End If
                Return New Field(m_rs, col)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Column 0 of every row holds the rowid, hidden from Fields. A deleted row stays current, as
    ''' Nothing, until the cursor moves; moving skips deleted rows and first saves a pending edit.
    ''' </summary>
    Public Class Recordset
        Private m_cn As Connection
        Private m_table As String
        Private m_rows As List(Of Object())
        Private m_pos As Integer
        Friend Names As New List(Of String)
        Friend Pending As New HashSet(Of Integer)

        ''' <summary>
        ''' Omitted arguments keep the ones of the previous Open. SQLite gives every recordset the
        ''' behaviour of a dynamic cursor with optimistic locking, so those two are not used.
        ''' </summary>
        Public Sub Open(ByVal Source As String, Optional ByVal ActiveConnection As Object = Nothing, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenDynamic, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockOptimistic, Optional ByVal Options As Integer = -1)
            If m_rows IsNot Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
            If ActiveConnection IsNot Nothing Then m_cn = CType(ActiveConnection, Connection)
            m_table = Regex.Match(Source, "\bfrom\s+(\[[^\]]+\]|[\w-]+)", RegexOptions.IgnoreCase).Groups(1).Value
            m_rows = New List(Of Object())
            Pending.Clear()
            Using cmd As New SqliteCommand(Regex.Replace(Source, "^\s*select\s+\*", "SELECT rowid, *", RegexOptions.IgnoreCase), m_cn.Db)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Names.Clear()
                    For i As Integer = 0 To reader.FieldCount - 1
                        Names.Add(reader.GetName(i))
                    Next
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        m_rows.Add(row)
                    End While
                End Using
            End Using
            m_pos = 0
        End Sub

        Public Sub Close()
            m_rows = Nothing
            Pending.Clear()
        End Sub

        Public ReadOnly Property EOF() As Boolean
            Get
                Return m_pos >= m_rows.Count
            End Get
        End Property

        Public ReadOnly Property Fields() As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Friend Function CurrentRow() As Object()
            If EOF OrElse m_rows(m_pos) Is Nothing Then Throw NoCurrentRecord()
            Return m_rows(m_pos)
        End Function

        ''' <summary>
        ''' As in ADO, MoveFirst and MoveLast on an empty recordset (BOF and EOF both True), and
        ''' MoveNext at EOF, raise an error.
        ''' </summary>
        Public Sub MoveFirst()
            If EOF AndAlso Not m_rows.Exists(Function(r) r IsNot Nothing) Then Throw NoCurrentRecord()
            Update()
            m_pos = 0
            SkipDeleted()
        End Sub

        Public Sub MoveNext()
            Update()
            If EOF Then Throw NoCurrentRecord()
            m_pos += 1
            SkipDeleted()
        End Sub

        Public Sub MoveLast()
            If EOF AndAlso Not m_rows.Exists(Function(r) r IsNot Nothing) Then Throw NoCurrentRecord()
            Update()
            m_pos = m_rows.FindLastIndex(Function(r) r IsNot Nothing)
            If m_pos < 0 Then m_pos = m_rows.Count
        End Sub

        Private Shared Function NoCurrentRecord() As Exception
            Return New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
        End Function

        Private Sub SkipDeleted()
            While Not EOF AndAlso m_rows(m_pos) Is Nothing
                m_pos += 1
            End While
        End Sub

        ''' <summary>
        ''' The row is inserted at once, so an autonumber column can be read before Update.
        ''' </summary>
        Public Sub AddNew()
            Update()
            Dim id As Object = Execute("INSERT INTO " & m_table & " DEFAULT VALUES; SELECT last_insert_rowid()", Nothing)
            Using cmd As New SqliteCommand("SELECT rowid, * FROM " & m_table & " WHERE rowid=@id", m_cn.Db)
                cmd.Parameters.AddWithValue("@id", id)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    m_rows.Add(row)
                End Using
            End Using
            m_pos = m_rows.Count - 1
        End Sub

        ''' <summary>
        ''' Writes the pending field values of the current row; without any it does nothing.
        ''' </summary>
        Public Sub Update()
            If Pending.Count = 0 Then Return
            Dim row As Object() = CurrentRow()
            Dim sets As New List(Of String)
            For Each col As Integer In Pending
                sets.Add("[" & Names(col) & "]=@p" & col)
            Next
            Pending.Clear()
            Execute("UPDATE " & m_table & " SET " & String.Join(",", sets) & " WHERE rowid=@p0", row)
        End Sub

        Public Sub Delete(Optional ByVal AffectRecords As AffectEnum = AffectEnum.adAffectCurrent)
            Pending.Clear()
            Execute("DELETE FROM " & m_table & " WHERE rowid=@p0", CurrentRow())
            m_rows(m_pos) = Nothing
        End Sub

        Private Function Execute(ByVal sql As String, ByVal row As Object()) As Object
            Using cmd As New SqliteCommand(sql, m_cn.Db)
                If row IsNot Nothing Then
                    For col As Integer = 0 To row.Length - 1
                        cmd.Parameters.AddWithValue("@p" & col, row(col))
                    Next
                End If
                Return cmd.ExecuteScalar()
            End Using
        End Function
    End Class
End Namespace
