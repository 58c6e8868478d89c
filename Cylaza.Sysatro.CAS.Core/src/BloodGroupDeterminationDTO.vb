''' <summary>
''' Carries one blood group determination record between layers as a plain property bag, with no
''' logic beyond storing what is set. It holds single-character result flags, grading strings, a
''' patient serial number, a group code and remarks, plus billing and code keys. Setters store
''' values unchanged: nothing validates, normalises or derives one field from another. HideResult
''' and ProvisionalResult are reachable through ICommondata, so code written against that interface
''' can read or set them without knowing this type.
''' </summary>
Public Class BloodGroupDeterminationDTO
    Inherits DTO
    Implements ICommondata

    ''' <summary>
    ''' These ten Char fields all start as "N", so a new instance reports "N" for every flag until a
    ''' caller sets it. Code reading an unpopulated record will see "N" here rather than an empty
    ''' value.
    ''' </summary>
    Private _bgc_negA As Char = "N"
    Private _BGC_NEGB As Char = "N"
    Private _BGC_NEGAB As Char = "N"
    Private _BGC_NEGD As Char = "N"
    Private _BGC_AC As Char = "N"
    Private _BGC_BC As Char = "N"
    Private _bGC_OC As Char = "N"
    Private _BGC_SC As Char = "N"
    Private _BGC_LECTIN As Char = "N"
    Private _BGC_ANTIH As Char = "N"
    ''' <summary>
    ''' These three strings start empty rather than Nothing, so string operations on a fresh
    ''' instance do not hit a null reference.
    ''' </summary>
    Private _PTC_SLNO As String = ""
    Private _BG_CODE As String = ""
    Private _Remarks As String = ""
    ''' <summary>
    ''' Unlike the other Char fields this has no initializer, so it starts as ChrW(0), not "N". A
    ''' check for "N" will not match an unset value.
    ''' </summary>
    Private _BGC_RHTYPE As Char
    ''' <summary>
    ''' The six grading strings start empty, matching the flag fields they sit beside, so a fresh
    ''' instance reads "" for each grade rather than Nothing.
    ''' </summary>
    Private _BGC_BACKGRADEAC As String = ""
    Private _BGC_BACKGRADEBC As String = ""
    Private _BGC_BACKGRADEOC As String = ""
    Private _BGC_BACKGRADESC As String = ""
    Private _BGC_BACKGRADELECTIN As String = ""
    Private _BGC_BACKGRADEANTIH As String = ""
    ''' <summary>
    ''' These two have no initializer and start as Nothing, so callers reading them through
    ''' ICommondata on a fresh instance must allow for a null string.
    ''' </summary>
    Private _HideResult As String
    Private _ProvisionalResult As String
    ''' <summary>
    ''' Both return fields start empty rather than Nothing.
    ''' </summary>
    Private _ReturnStatus As String = ""
    Private _ReturnRemark As String = ""

    ''' <summary>
    ''' Like every explicit property in this class, this passes the value straight to its backing
    ''' field. Any character is accepted, and its casing does not clash with the field name because
    ''' VB identifiers ignore case and the field has a leading underscore.
    ''' </summary>
    Public Property bgc_negA() As Char
        Get
            Return _bgc_negA
        End Get
        Set(ByVal Value As Char)
            Me._bgc_negA = Value
        End Set
    End Property

    Public Property BGC_NEGB() As Char
        Get
            Return _BGC_NEGB
        End Get
        Set(ByVal Value As Char)
            Me._BGC_NEGB = Value
        End Set
    End Property

    Public Property BGC_NEGAB() As Char
        Get
            Return _BGC_NEGAB
        End Get
        Set(ByVal Value As Char)
            Me._BGC_NEGAB = Value
        End Set
    End Property

    Public Property BGC_NEGD() As Char
        Get
            Return _BGC_NEGD
        End Get
        Set(ByVal Value As Char)
            Me._BGC_NEGD = Value
        End Set
    End Property

    Public Property BGC_AC() As Char
        Get
            Return _BGC_AC
        End Get
        Set(ByVal Value As Char)
            Me._BGC_AC = Value
        End Set
    End Property

    Public Property BGC_BC() As Char
        Get
            Return _BGC_BC
        End Get
        Set(ByVal Value As Char)
            Me._BGC_BC = Value
        End Set
    End Property

    Public Property bGC_OC() As Char
        Get
            Return _bGC_OC
        End Get
        Set(ByVal Value As Char)
            Me._bGC_OC = Value
        End Set
    End Property

    Public Property BGC_SC() As Char
        Get
            Return _BGC_SC
        End Get
        Set(ByVal Value As Char)
            Me._BGC_SC = Value
        End Set
    End Property

    Public Property BGC_LECTIN() As Char
        Get
            Return _BGC_LECTIN
        End Get
        Set(ByVal Value As Char)
            Me._BGC_LECTIN = Value
        End Set
    End Property

    Public Property BGC_ANTIH() As Char
        Get
            Return _BGC_ANTIH
        End Get
        Set(ByVal Value As Char)
            Me._BGC_ANTIH = Value
        End Set
    End Property

    Public Property PTC_SLNO() As String
        Get
            Return _PTC_SLNO
        End Get
        Set(ByVal Value As String)
            Me._PTC_SLNO = Value
        End Set
    End Property

    Public Property BG_CODE() As String
        Get
            Return _BG_CODE
        End Get
        Set(ByVal Value As String)
            Me._BG_CODE = Value
        End Set
    End Property

    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal Value As String)
            Me._Remarks = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns ChrW(0) until set, because the backing field has no default.
    ''' </summary>
    Public Property BGC_RHTYPE() As Char
        Get
            Return _BGC_RHTYPE
        End Get
        Set(ByVal Value As Char)
            Me._BGC_RHTYPE = Value
        End Set
    End Property

    Public Property BGC_BACKGRADEAC() As String
        Get
            Return _BGC_BACKGRADEAC
        End Get
        Set(ByVal Value As String)
            Me._BGC_BACKGRADEAC = Value
        End Set
    End Property

    Public Property BGC_BACKGRADEBC() As String
        Get
            Return _BGC_BACKGRADEBC
        End Get
        Set(ByVal Value As String)
            Me._BGC_BACKGRADEBC = Value
        End Set
    End Property

    Public Property BGC_BACKGRADEOC() As String
        Get
            Return _BGC_BACKGRADEOC
        End Get
        Set(ByVal Value As String)
            Me._BGC_BACKGRADEOC = Value
        End Set
    End Property

    Public Property BGC_BACKGRADESC() As String
        Get
            Return _BGC_BACKGRADESC
        End Get
        Set(ByVal Value As String)
            Me._BGC_BACKGRADESC = Value
        End Set
    End Property

    Public Property BGC_BACKGRADELECTIN() As String
        Get
            Return _BGC_BACKGRADELECTIN
        End Get
        Set(ByVal Value As String)
            Me._BGC_BACKGRADELECTIN = Value
        End Set
    End Property

    Public Property BGC_BACKGRADEANTIH() As String
        Get
            Return _BGC_BACKGRADEANTIH
        End Get
        Set(ByVal Value As String)
            Me._BGC_BACKGRADEANTIH = Value
        End Set
    End Property
    ''' <summary>
    ''' Auto-implemented properties such as this start as Nothing, unlike the explicit string fields
    ''' above that start empty.
    ''' </summary>
    Public Property BillNo As String
    Public Property BmcCnt As String
    ''' <summary>
    ''' Binds to ICommondata.HideResult, so code holding the interface reads and writes this same
    ''' backing field.
    ''' </summary>
    Public Property HideResult() As String Implements ICommondata.HideResult
        Get
            Return _HideResult
        End Get
        Set(ByVal Value As String)
            _HideResult = Value
        End Set
    End Property
    Public Property OuCode As String
    Public Property PdCode As String
    Public Property PdSubCode As String
    Public Property ProvisionalResult() As String Implements ICommondata.ProvisionalResult
        Get
            Return _ProvisionalResult
        End Get
        Set(ByVal Value As String)
            _ProvisionalResult = Value
        End Set
    End Property
    Public Property EntryDone As String
    ''' <summary>
    ''' This is a plain property, not bound to any interface, so code that reaches ReturnStatus only
    ''' through an interface cannot see it on this type.
    ''' </summary>
    Public Property ReturnStatus() As String
        Get
            Return _ReturnStatus
        End Get
        Set(ByVal Value As String)
            _ReturnStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' Like ReturnStatus this is bound to no interface, and it starts empty rather than Nothing.
    ''' </summary>
    Public Property ReturnRemark() As String
        Get
            Return _ReturnRemark
        End Get
        Set(ByVal Value As String)
            _ReturnRemark = Value
        End Set
    End Property

End Class
