' Holds one irrigation event and moves it to and from the current row of a recordset. Load copies
' the fields out of the current row. Save writes them into the current row and calls Update, so
' the caller must position the row or call AddNew first. StartIndex is kept only in memory:
' neither Load nor Save touches it.
Option Strict Off
Option Explicit On
<Serializable()> Public Class CIrrigation
    Private mvarIrrigno As Short
    Private mvarIrrday As Short
    Private mvarAmir As Single
    Private mvarIrrstart As Single
    Private mvarIrrend As Single
    Private mvarZfint As Single
    Private mvarConci As Single
    ''' <summary>
    ''' Not part of the stored record: Load and Save leave it unchanged.
    ''' </summary>
    Private m_StartIndex As Integer
    Private mvarIrrYear As Short
    'Used in spatial will determine the starting index in the weather array
    Public Property StartIndex() As Integer
        Get
            StartIndex = m_StartIndex
        End Get
        Set
            m_StartIndex = Value
        End Set
    End Property
    Public Property IrrYear() As Short
        Get
            IrrYear = mvarIrrYear
        End Get
        Set
            mvarIrrYear = Value
        End Set
    End Property
    Public Property Conci() As Single
        Get
            Conci = mvarConci
        End Get
        Set
            mvarConci = Value
        End Set
    End Property

    Public Property Zfint() As Single
        Get
            Zfint = mvarZfint
        End Get
        Set
            mvarZfint = Value
        End Set
    End Property

    Public Property Irrend() As Single
        Get
            Irrend = mvarIrrend
        End Get
        Set
            mvarIrrend = Value
        End Set
    End Property

    Public Property Irrstart() As Single
        Get
            Irrstart = mvarIrrstart
        End Get
        Set
            mvarIrrstart = Value
        End Set
    End Property

    Public Property Amir() As Single
        Get
            Amir = mvarAmir
        End Get
        Set
            mvarAmir = Value
        End Set
    End Property

    Public Property Irrday() As Short
        Get
            Irrday = mvarIrrday
        End Get
        Set
            mvarIrrday = Value
        End Set
    End Property

    Public Property Irrigno() As Short
        Get
            Irrigno = mvarIrrigno
        End Get
        Set
            mvarIrrigno = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads the row the caller has positioned and does not move the cursor. CShort and CSng throw
    ''' if a field holds Null, so every listed column needs a value.
    ''' </summary>
    Public Sub Load(ByRef rs As ADODB.Recordset)
        mvarIrrigno = CShort(rs.Fields("irrig_no").Value)
        mvarIrrday = CShort(rs.Fields("Irrday").Value)
        mvarAmir = CSng(rs.Fields("Amir").Value)
        mvarIrrstart = CSng(rs.Fields("Irrstart").Value)
        mvarIrrend = CSng(rs.Fields("Irrend").Value)
        mvarZfint = CSng(rs.Fields("Zfint").Value)
        mvarConci = CSng(rs.Fields("Conci").Value)
        mvarIrrYear = CShort(rs.Fields("irryear").Value)
    End Sub
    ''' <summary>
    ''' IrrYear is written to both IrrGroup and irryear, so the two columns always match for rows
    ''' saved here. Load reads back only irryear.
    ''' </summary>
    Public Sub Save(ByRef rs As ADODB.Recordset, ByRef id As Short)
        rs.Fields("R_ID").Value = id
        rs.Fields("IrrGroup").Value = mvarIrrYear
        rs.Fields("irryear").Value = mvarIrrYear
        rs.Fields("irrig_no").Value = mvarIrrigno
        rs.Fields("Irrday").Value = mvarIrrday
        rs.Fields("Amir").Value = mvarAmir
        rs.Fields("Irrstart").Value = mvarIrrstart
        rs.Fields("Irrend").Value = mvarIrrend
        rs.Fields("Zfint").Value = mvarZfint
        rs.Fields("Conci").Value = mvarConci
        rs.Update()

    End Sub
End Class
