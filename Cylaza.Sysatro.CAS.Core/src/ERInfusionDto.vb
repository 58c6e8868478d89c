''' <summary>
''' No field has an initializer. Strings start as Nothing, Date fields as Date.MinValue, OpnKey as 0
''' and the flags as False.
''' </summary>
Public Class ERInfusionDto
    ''' <summary>
    ''' Because the key is a Long with no initializer, reading 0 cannot tell a key never assigned
    ''' from one assigned 0.
    ''' </summary>
    Private _OpnKey As Long
    ''' <summary>
    ''' These names contain underscores. Mapping by name must use them exactly as written here, not
    ''' the ERMedicationDto spellings.
    ''' </summary>
    Private _VSC_SLNO As String
    Private _PT_NO As String
    Private _DO_CODE As String
    ''' <summary>
    ''' OrderDate and OrderTime are both full Date values. Nothing here combines the date of one
    ''' with the time of the other, so a caller that needs one moment must join them itself.
    ''' </summary>
    Private _OrderDate As Date
    Private _OrderTime As Date
    ''' <summary>
    ''' FluidCode and FluidName are set independently, and nothing here keeps the name in step with
    ''' the code.
    ''' </summary>
    Private _FluidCode As String
    Private _FluidName As String
    ''' <summary>
    ''' Held as free text, separate from StartTime and EndTime, and never checked against them.
    ''' </summary>
    Private _InfTime As String
    ''' <summary>
    ''' Additives is a single free-text string, so several additives share one value with no
    ''' structure imposed here.
    ''' </summary>
    Private _Additives As String
    Private _OrderedDR As String
    ''' <summary>
    ''' Duration is EndTime minus StartTime. For example, 10:00 to 12:30 gives 2.5 hours. If EndTime
    ''' is still Date.MinValue, the result is a large negative span.
    ''' </summary>
    Private _StartTime As Date
    Private _EndTime As Date
    Private _CheckedBy As String
    ''' <summary>
    ''' Unlike ERMedicationDto.GivenBY, this starts as Nothing, not "".
    ''' </summary>
    Private _GivenBY As String
    ''' <summary>
    ''' UserCode and UserName are separate fields, and setting one leaves the other unchanged.
    ''' </summary>
    Private _UserCode As String
    Private _UserName As String
    ''' <summary>
    ''' Removed and Saved are independent flags. All four combinations can be stored, and a new
    ''' instance has both False.
    ''' </summary>
    Private _Removed As Boolean
    Private _Saved As Boolean
    ''' <summary>
    ''' A String here, while ERMedicationDto.SlNo is a Long.
    ''' </summary>
    Private _SlNo As String
    ''' <summary>
    ''' ItemSlNo is stored apart from SlNo, and no code here derives one from the other.
    ''' </summary>
    Private _ItemSlNo As String
    ''' <summary>
    ''' EntryDate is separate from OrderDate and StartTime, and no code here fills it from either.
    ''' </summary>
    Private _EntryDate As Date
    Private _Mhcode As String

    ''' <summary>
    ''' Each property below is a plain pass-through that stores and returns its field with no
    ''' validation. Any value the type allows, including Nothing for strings, is kept as given.
    ''' </summary>
    Public Property OpnKey() As Long
        Get
            Return _OpnKey
        End Get
        Set(ByVal value As Long)
            _OpnKey = value
        End Set
    End Property
    Public Property VSC_SLNO() As String
        Get
            Return _VSC_SLNO
        End Get
        Set(ByVal value As String)
            _VSC_SLNO = value
        End Set
    End Property
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property
    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal value As String)
            _DO_CODE = value
        End Set
    End Property
    Public Property OrderDate() As Date
        Get
            Return _OrderDate
        End Get
        Set(ByVal value As Date)
            _OrderDate = value
        End Set
    End Property
    Public Property OrderTime() As Date
        Get
            Return _OrderTime
        End Get
        Set(ByVal value As Date)
            _OrderTime = value
        End Set
    End Property
    Public Property FluidCode() As String
        Get
            Return _FluidCode
        End Get
        Set(ByVal value As String)
            _FluidCode = value
        End Set
    End Property
    Public Property FluidName() As String
        Get
            Return _FluidName
        End Get
        Set(ByVal value As String)
            _FluidName = value
        End Set
    End Property
    ''' <summary>
    ''' InfTime is read and written as given, so a value such as "2 hrs" is kept exactly as typed
    ''' and is never parsed.
    ''' </summary>
    Public Property InfTime() As String
        Get
            Return _InfTime
        End Get
        Set(ByVal value As String)
            _InfTime = value
        End Set
    End Property
    Public Property Additives() As String
        Get
            Return _Additives
        End Get
        Set(ByVal value As String)
            _Additives = value
        End Set
    End Property
    Public Property OrderedDR() As String
        Get
            Return _OrderedDR
        End Get
        Set(ByVal value As String)
            _OrderedDR = value
        End Set
    End Property
    ''' <summary>
    ''' Setting StartTime does not touch EndTime, so a caller that updates one must set the other
    ''' itself.
    ''' </summary>
    Public Property StartTime() As Date
        Get
            Return _StartTime
        End Get
        Set(ByVal value As Date)
            _StartTime = value
        End Set
    End Property
    Public Property EndTime() As Date
        Get
            Return _EndTime
        End Get
        Set(ByVal value As Date)
            _EndTime = value
        End Set
    End Property
    Public Property CheckedBy() As String
        Get
            Return _CheckedBy
        End Get
        Set(ByVal value As String)
            _CheckedBy = value
        End Set
    End Property
    Public Property GivenBY() As String
        Get
            Return _GivenBY
        End Get
        Set(ByVal value As String)
            _GivenBY = value
        End Set
    End Property
    Public Property UserCode() As String
        Get
            Return _UserCode
        End Get
        Set(ByVal value As String)
            _UserCode = value
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = value
        End Set
    End Property
    ''' <summary>
    ''' Setting Removed leaves Saved as it was, so callers must update both flags themselves.
    ''' </summary>
    Public Property Removed() As Boolean
        Get
            Return _Removed
        End Get
        Set(ByVal value As Boolean)
            _Removed = value
        End Set
    End Property
    Public Property Saved() As Boolean
        Get
            Return _Saved
        End Get
        Set(ByVal value As Boolean)
            _Saved = value
        End Set
    End Property
    ''' <summary>
    ''' SlNo is a String, so a value such as "10" sorts before "9" when compared as text.
    ''' </summary>
    Public Property SlNo() As String
        Get
            Return _SlNo
        End Get
        Set(ByVal value As String)
            _SlNo = value
        End Set
    End Property
    Public Property ItemSlNo() As String
        Get
            Return _ItemSlNo
        End Get
        Set(ByVal value As String)
            _ItemSlNo = value
        End Set
    End Property
    Public Property EntryDate() As Date
        Get
            Return _EntryDate
        End Get
        Set(ByVal value As Date)
            _EntryDate = value
        End Set
    End Property
    ''' <summary>
    ''' Mhcode is the last field and, like the others, returns Nothing until assigned.
    ''' </summary>
    Public Property Mhcode() As String
        Get
            Return _Mhcode
        End Get
        Set(ByVal value As String)
            _Mhcode = value
        End Set
    End Property
End Class
