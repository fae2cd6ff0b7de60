Option Strict Off
Option Explicit On

''' <summary>
''' One crop row of a run, written to the Crop table by Save. The second set of dates is only
''' written when Ncrop is 2.
''' </summary>
<Serializable()> Public Class CCrop
    Private m_Year As Short
    ''' <summary>
    ''' Read through the Ncrop property inside Save, where only the value 2 adds the second set of
    ''' date columns to the row.
    ''' </summary>
    Private m_Ncrop As Short
    Private m_Rootinit As Single
    Private m_Rootmax As Single
    Private m_Rootdep As Single
    Private m_Cform As Single
    Private m_Rpin As Single
    Private m_Fawc As Single
    Private m_Critair As Single
    Private m_Beta As Single
    Private m_Cancap As Single
    Private m_Zalp As Single
    ''' <summary>
    ''' Idstart, Idmax and Iharv are Shorts, so each holds a whole number from -32768 to 32767;
    ''' nothing in this class checks their order or range before Save writes them.
    ''' </summary>
    Private m_Idstart As Short
    Private m_Idmax As Short
    Private m_Iharv As Short
    Private m_Zhmin As Single
    Private m_Laic As Single
    Private m_Laimin As Single
    Private m_Laimax As Single
    Private m_Zdatemin As Single
    Private m_Dform As Single
    Private m_Laihar As Single
    Private m_Hmax As Single
    Private m_Rsmin As Single
    Private m_Atten As Single
    Private m_Hcrop As Single
    Private m_Rsurf As Single
    Private m_Waten As Single
    Private m_Ri50 As Single
    Private m_Vpd50 As Single
    ''' <summary>
    ''' The second-set fields stay in memory whatever Ncrop holds; only the column writes in Save
    ''' depend on it.
    ''' </summary>
    Private m_Idstart2 As Short
    Private m_Idmax2 As Short
    Private m_Iharv2 As Short
    ''' <summary>
    ''' Short, whereas the first-crop Zdatemin is Single, so a fractional value assigned here is
    ''' rounded to a whole number.
    ''' </summary>
    Private m_Zdatemin2 As Short
    Private m_StartIndex As Short
    ''' <summary>
    ''' Starts as Nothing until CropName is set, and Save passes it to the CropName column as it
    ''' stands.
    ''' </summary>
    Private m_CropName As String
    ''' <summary>
    ''' Exposed as Integer but stored in a Short, so assigning a value outside -32768 to 32767
    ''' raises OverflowException. Save does not write it.
    ''' </summary>
    Public Property StartIndex() As Integer
        Get
            ' Widening from Short to Integer, so the getter never loses a value.
            StartIndex = m_StartIndex
        End Get
        Set(ByVal value As Integer)
            ' Option Strict Off lets this Integer-to-Short narrowing compile implicitly; the
            ' conversion runs here at run time, so an out-of-range value fails on this line and
            ' m_StartIndex keeps its old value.
            m_StartIndex = value
        End Set
    End Property
    ''' <summary>
    ''' Writes every parameter into the current row of rs and commits it. The caller must first
    ''' position rs on the row to overwrite or call AddNew. id only fills R_ID and is never changed
    ''' here.
    ''' </summary>
    Public Overridable Sub Save(ByRef rs As ADODB.Recordset, ByRef id As Short)
        ' Each Fields lookup needs a column of exactly that name in rs; if any assignment throws,
        ' the error leaves Save before rs.Update, so the row's edits stay pending and uncommitted.
        rs.Fields("R_ID").Value = id
        ' The Year column is fed from m_Year, which callers set through year_Renamed.
        rs.Fields("Year").Value = m_Year
        rs.Fields("Ncrop").Value = m_Ncrop
        rs.Fields("CropName").Value = m_CropName
        rs.Fields("Rootinit").Value = m_Rootinit
        rs.Fields("Rootmax").Value = m_Rootmax
        rs.Fields("Rootdep").Value = m_Rootdep
        rs.Fields("Cform").Value = m_Cform
        rs.Fields("Rpin").Value = m_Rpin
        rs.Fields("Fawc").Value = m_Fawc
        rs.Fields("Critair").Value = m_Critair
        rs.Fields("Beta").Value = m_Beta
        rs.Fields("Cancap").Value = m_Cancap
        rs.Fields("Zalp").Value = m_Zalp
        rs.Fields("Idstart").Value = m_Idstart
        rs.Fields("Idmax").Value = m_Idmax
        rs.Fields("Iharv").Value = m_Iharv
        rs.Fields("Zhmin").Value = m_Zhmin
        rs.Fields("Laic").Value = m_Laic
        rs.Fields("Laimin").Value = m_Laimin
        rs.Fields("Laimax").Value = m_Laimax
        ' Written as a Single, so a fraction such as 12.5 reaches the column intact, unlike
        ' Zdatemin2 below.
        rs.Fields("Zdatemin").Value = m_Zdatemin
        rs.Fields("Dform").Value = m_Dform
        rs.Fields("Laihar").Value = m_Laihar
        rs.Fields("Hmax").Value = m_Hmax
        rs.Fields("Rsmin").Value = m_Rsmin
        rs.Fields("Atten").Value = m_Atten
        rs.Fields("Hcrop").Value = m_Hcrop
        rs.Fields("Rsurf").Value = m_Rsurf
        rs.Fields("Waten").Value = m_Waten
        ' The columns are assigned in an order that differs from the field declarations; this has
        ' no effect because nothing is committed until rs.Update.
        rs.Fields("Vpd50").Value = m_Vpd50
        rs.Fields("Ri50").Value = m_Ri50
        ' For any Ncrop other than 2 the four second-set columns are not assigned, so an existing
        ' row keeps its previous values in them.
        If Ncrop = 2 Then
            rs.Fields("Idstart2").Value = m_Idstart2
            rs.Fields("Idmax2").Value = m_Idmax2
            rs.Fields("Iharv2").Value = m_Iharv2
            ' The column receives the whole-number Short held in m_Zdatemin2.
            rs.Fields("Zdatemin2").Value = m_Zdatemin2
        End If
        ' Commits the row; on a row started with AddNew this inserts it.
        rs.Update()
    End Sub
    ''' <summary>
    ''' Plain wrapper; no trimming or length check is done, so any string, empty or Nothing
    ''' included, reaches the column in Save.
    ''' </summary>
    Public Property CropName() As String
        Get
            CropName = m_CropName
        End Get
        Set(ByVal value As String)
            m_CropName = value
        End Set
    End Property

    ''' <summary>
    ''' A Single passed here under Option Strict Off is converted with round-half-to-even, so 2.5 is
    ''' stored as 2 and 3.5 as 4, while 40000 raises OverflowException.
    ''' </summary>
    Public Property Zdatemin2() As Short
        Get
            Zdatemin2 = m_Zdatemin2
        End Get
        Set(ByVal value As Short)
            m_Zdatemin2 = value
        End Set
    End Property

    ''' <summary>
    ''' The second-set setters store what they receive even when Ncrop is not 2; the value just goes
    ''' unwritten by Save.
    ''' </summary>
    Public Property Iharv2() As Short
        Get
            Iharv2 = m_Iharv2
        End Get
        Set(ByVal value As Short)
            m_Iharv2 = value
        End Set
    End Property

    Public Property Idmax2() As Short
        Get
            Idmax2 = m_Idmax2
        End Get
        Set(ByVal value As Short)
            m_Idmax2 = value
        End Set
    End Property

    Public Property Idstart2() As Short
        Get
            Idstart2 = m_Idstart2
        End Get
        Set(ByVal value As Short)
            m_Idstart2 = value
        End Set
    End Property

    ''' <summary>
    ''' Vpd50 and Ri50 are plain Single pass-throughs; Save writes them to the columns of the same
    ''' names.
    ''' </summary>
    Public Property Vpd50() As Single
        Get
            Vpd50 = m_Vpd50
        End Get
        Set(ByVal value As Single)
            m_Vpd50 = value
        End Set
    End Property

    Public Property Ri50() As Single
        Get
            Ri50 = m_Ri50
        End Get
        Set(ByVal value As Single)
            m_Ri50 = value
        End Set
    End Property

    Public Property Waten() As Single
        Get
            Waten = m_Waten
        End Get
        Set(ByVal value As Single)
            m_Waten = value
        End Set
    End Property

    Public Property Rsurf() As Single
        Get
            Rsurf = m_Rsurf
        End Get
        Set(ByVal value As Single)
            m_Rsurf = value
        End Set
    End Property

    Public Property Hcrop() As Single
        Get
            Hcrop = m_Hcrop
        End Get
        Set(ByVal value As Single)
            m_Hcrop = value
        End Set
    End Property

    Public Property Atten() As Single
        Get
            Atten = m_Atten
        End Get
        Set(ByVal value As Single)
            m_Atten = value
        End Set
    End Property

    Public Property Rsmin() As Single
        Get
            Rsmin = m_Rsmin
        End Get
        Set(ByVal value As Single)
            m_Rsmin = value
        End Set
    End Property

    Public Property Hmax() As Single
        Get
            Hmax = m_Hmax
        End Get
        Set(ByVal value As Single)
            m_Hmax = value
        End Set
    End Property

    Public Property Laihar() As Single
        Get
            Laihar = m_Laihar
        End Get
        Set(ByVal value As Single)
            m_Laihar = value
        End Set
    End Property

    Public Property Dform() As Single
        Get
            Dform = m_Dform
        End Get
        Set(ByVal value As Single)
            m_Dform = value
        End Set
    End Property

    ''' <summary>
    ''' Single, so unlike Zdatemin2 it keeps fractional parts through the setter and into Save.
    ''' </summary>
    Public Property Zdatemin() As Single
        Get
            Zdatemin = m_Zdatemin
        End Get
        Set(ByVal value As Single)
            m_Zdatemin = value
        End Set
    End Property

    ''' <summary>
    ''' Laimax, Laimin and Laic are stored independently; nothing here enforces Laimin &lt;= Laimax
    ''' or any other relation between them.
    ''' </summary>
    Public Property Laimax() As Single
        Get
            Laimax = m_Laimax
        End Get
        Set(ByVal value As Single)
            m_Laimax = value
        End Set
    End Property

    Public Property Laimin() As Single
        Get
            Laimin = m_Laimin
        End Get
        Set(ByVal value As Single)
            m_Laimin = value
        End Set
    End Property

    Public Property Laic() As Single
        Get
            Laic = m_Laic
        End Get
        Set(ByVal value As Single)
            m_Laic = value
        End Set
    End Property

    Public Property Zhmin() As Single
        Get
            Zhmin = m_Zhmin
        End Get
        Set(ByVal value As Single)
            m_Zhmin = value
        End Set
    End Property

    ''' <summary>
    ''' Iharv, Idmax and Idstart are Short properties, so callers passing an Integer or Single under
    ''' Option Strict Off get the same implicit rounding and overflow behaviour as Zdatemin2.
    ''' </summary>
    Public Property Iharv() As Short
        Get
            Iharv = m_Iharv
        End Get
        Set(ByVal value As Short)
            m_Iharv = value
        End Set
    End Property

    Public Property Idmax() As Short
        Get
            Idmax = m_Idmax
        End Get
        Set(ByVal value As Short)
            m_Idmax = value
        End Set
    End Property

    Public Property Idstart() As Short
        Get
            Idstart = m_Idstart
        End Get
        Set(ByVal value As Short)
            m_Idstart = value
        End Set
    End Property

    Public Property Zalp() As Single
        Get
            Zalp = m_Zalp
        End Get
        Set(ByVal value As Single)
            m_Zalp = value
        End Set
    End Property

    Public Property Cancap() As Single
        Get
            Cancap = m_Cancap
        End Get
        Set(ByVal value As Single)
            m_Cancap = value
        End Set
    End Property

    Public Property Beta() As Single
        Get
            Beta = m_Beta
        End Get
        Set(ByVal value As Single)
            m_Beta = value
        End Set
    End Property

    Public Property Critair() As Single
        Get
            Critair = m_Critair
        End Get
        Set(ByVal value As Single)
            m_Critair = value
        End Set
    End Property

    Public Property Fawc() As Single
        Get
            Fawc = m_Fawc
        End Get
        Set(ByVal value As Single)
            m_Fawc = value
        End Set
    End Property

    Public Property Rpin() As Single
        Get
            Rpin = m_Rpin
        End Get
        Set(ByVal value As Single)
            m_Rpin = value
        End Set
    End Property

    Public Property Cform() As Single
        Get
            Cform = m_Cform
        End Get
        Set(ByVal value As Single)
            m_Cform = value
        End Set
    End Property

    ''' <summary>
    ''' Rootdep, Rootmax and Rootinit are independent Singles; no relation such as Rootinit &lt;=
    ''' Rootmax is checked before Save.
    ''' </summary>
    Public Property Rootdep() As Single
        Get
            Rootdep = m_Rootdep
        End Get
        Set(ByVal value As Single)
            m_Rootdep = value
        End Set
    End Property

    Public Property Rootmax() As Single
        Get
            Rootmax = m_Rootmax
        End Get
        Set(ByVal value As Single)
            m_Rootmax = value
        End Set
    End Property

    Public Property Rootinit() As Single
        Get
            Rootinit = m_Rootinit
        End Get
        Set(ByVal value As Single)
            m_Rootinit = value
        End Set
    End Property

    ''' <summary>
    ''' The value 2 makes Save also write Idstart2, Idmax2, Iharv2 and Zdatemin2.
    ''' </summary>
    Public Property Ncrop() As Short
        Get
            ' Returns the value Save tests against 2 when choosing whether to write the second
            ' set.
            Ncrop = m_Ncrop
        End Get
        Set(ByVal value As Short)
            m_Ncrop = value
        End Set
    End Property

    ''' <summary>
    ''' Backs the Year column in Save.
    ''' </summary>
    Public Property year_Renamed() As Short
        Get
            ' The property name differs from both the field and the Year column, so code reading
            ' the Crop table must map Year back to year_Renamed itself.
            year_Renamed = m_Year
        End Get
        Set(ByVal year_data As Short)
            ' Stores the Short straight into m_Year, the only source of the Year column value in
            ' Save.
            m_Year = year_data
        End Set
    End Property
End Class
