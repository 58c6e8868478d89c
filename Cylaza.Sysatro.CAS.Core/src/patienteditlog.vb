''' <summary>
''' Holds one patient edit record as plain properties with no logic. Most values come in OLD/NEW
''' pairs, one for the earlier value and one for the later value of the same item. A few
''' single-valued fields and three Date fields sit alongside the pairs. Two lists of
''' patienteditdetllog hold per-column change rows. Every string starts as "", each Date starts at
''' the Date default, and each list starts empty. The class never compares old with new or checks
''' that both sides of a pair were set; whoever fills the object supplies every value.
''' </summary>
Public Class patienteditlog


    ''' <summary>
    ''' PT_NO is one of only four strings without an OLD/NEW twin; the others are US_CODE,
    ''' PTC_SCREEN and PTC_MODULE. Every other string in the class belongs to a pair.
    ''' </summary>
    Private _PT_NO As String = ""
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal Value As String)
            _PT_NO = Value
        End Set
    End Property
    ''' <summary>
    ''' From here to PTC_NEWSEX the NEW values are declared as one block, and their OLD counterparts
    ''' follow as a matching block starting at PTC_OLDGUARDIAN. Later pairs sit side by side
    ''' instead. Declaration order has no effect at run time.
    ''' </summary>
    Private _PTC_NEWGUARDIAN As String = ""
    Public Property PTC_NEWGUARDIAN() As String
        Get
            Return _PTC_NEWGUARDIAN
        End Get
        Set(ByVal Value As String)
            _PTC_NEWGUARDIAN = Value
        End Set
    End Property
    ''' <summary>
    ''' LOADD1 to LOADD4 are four separate fields rather than an array, so code that handles all of
    ''' them must name each one. Adding a fifth would need a new field and property in both the NEW
    ''' and the OLD blocks.
    ''' </summary>
    Private _PTC_NEWLOADD1 As String = ""
    Public Property PTC_NEWLOADD1() As String
        Get
            Return _PTC_NEWLOADD1
        End Get
        Set(ByVal Value As String)
            _PTC_NEWLOADD1 = Value
        End Set
    End Property
    Private _PTC_NEWLOADD2 As String = ""
    Public Property PTC_NEWLOADD2() As String
        Get
            Return _PTC_NEWLOADD2
        End Get
        Set(ByVal Value As String)
            _PTC_NEWLOADD2 = Value
        End Set
    End Property
    Private _PTC_NEWLOADD3 As String = ""
    Public Property PTC_NEWLOADD3() As String
        Get
            Return _PTC_NEWLOADD3
        End Get
        Set(ByVal Value As String)
            _PTC_NEWLOADD3 = Value
        End Set
    End Property
    Private _PTC_NEWLOADD4 As String = ""
    Public Property PTC_NEWLOADD4() As String
        Get
            Return _PTC_NEWLOADD4
        End Get
        Set(ByVal Value As String)
            _PTC_NEWLOADD4 = Value
        End Set
    End Property
    ''' <summary>
    ''' A caller that sets only PTC_NEWPTNAME leaves PTC_OLDPTNAME as "". Code reading the pair then
    ''' cannot tell an empty old value from one that was never filled.
    ''' </summary>
    Private _PTC_NEWPTNAME As String = ""
    Public Property PTC_NEWPTNAME() As String
        Get
            Return _PTC_NEWPTNAME
        End Get
        Set(ByVal Value As String)
            _PTC_NEWPTNAME = Value
        End Set
    End Property
    Private _PTC_NEWSACODE As String = ""
    Public Property PTC_NEWSACODE() As String
        Get
            Return _PTC_NEWSACODE
        End Get
        Set(ByVal Value As String)
            _PTC_NEWSACODE = Value
        End Set
    End Property
    Private _PTC_NEWSEX As String = ""
    Public Property PTC_NEWSEX() As String
        Get
            Return _PTC_NEWSEX
        End Get
        Set(ByVal Value As String)
            _PTC_NEWSEX = Value
        End Set
    End Property
    ''' <summary>
    ''' This OLD block mirrors the NEW block above field for field: GUARDIAN, LOADD1 to LOADD4,
    ''' PTNAME, SACODE and SEX. Keep the two blocks matched when adding or removing a field, because
    ''' nothing in the class ties a pair together except the shared suffix.
    ''' </summary>
    Private _PTC_OLDGUARDIAN As String = ""
    Public Property PTC_OLDGUARDIAN() As String
        Get
            Return _PTC_OLDGUARDIAN
        End Get
        Set(ByVal Value As String)
            _PTC_OLDGUARDIAN = Value
        End Set
    End Property
    Private _PTC_OLDLOADD1 As String = ""
    Public Property PTC_OLDLOADD1() As String
        Get
            Return _PTC_OLDLOADD1
        End Get
        Set(ByVal Value As String)
            _PTC_OLDLOADD1 = Value
        End Set
    End Property
    Private _PTC_OLDLOADD2 As String = ""
    Public Property PTC_OLDLOADD2() As String
        Get
            Return _PTC_OLDLOADD2
        End Get
        Set(ByVal Value As String)
            _PTC_OLDLOADD2 = Value
        End Set
    End Property
    Private _PTC_OLDLOADD3 As String = ""
    Public Property PTC_OLDLOADD3() As String
        Get
            Return _PTC_OLDLOADD3
        End Get
        Set(ByVal Value As String)
            _PTC_OLDLOADD3 = Value
        End Set
    End Property
    Private _PTC_OLDLOADD4 As String = ""
    Public Property PTC_OLDLOADD4() As String
        Get
            Return _PTC_OLDLOADD4
        End Get
        Set(ByVal Value As String)
            _PTC_OLDLOADD4 = Value
        End Set
    End Property
    Private _PTC_OLDPTNAME As String = ""
    Public Property PTC_OLDPTNAME() As String
        Get
            Return _PTC_OLDPTNAME
        End Get
        Set(ByVal Value As String)
            _PTC_OLDPTNAME = Value
        End Set
    End Property
    Private _PTC_OLDSACODE As String = ""
    Public Property PTC_OLDSACODE() As String
        Get
            Return _PTC_OLDSACODE
        End Get
        Set(ByVal Value As String)
            _PTC_OLDSACODE = Value
        End Set
    End Property
    Private _PTC_OLDSEX As String = ""
    Public Property PTC_OLDSEX() As String
        Get
            Return _PTC_OLDSEX
        End Get
        Set(ByVal Value As String)
            _PTC_OLDSEX = Value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the strings, the Date fields have no initializer, so an unset PTD_NEWDOB holds the
    ''' Date default (Date.MinValue), not an empty value. Date is a value type and cannot be
    ''' Nothing, so "not set" can only be detected by comparing with that default.
    ''' </summary>
    Private _PTD_NEWDOB As Date
    Public Property PTD_NEWDOB() As Date
        Get
            Return _PTD_NEWDOB
        End Get
        Set(ByVal Value As Date)
            _PTD_NEWDOB = Value
        End Set
    End Property
    ''' <summary>
    ''' The same default applies to PTD_OLDDOB. If neither date was assigned, PTD_OLDDOB =
    ''' PTD_NEWDOB is True even though no date was ever recorded.
    ''' </summary>
    Private _PTD_OLDDOB As Date
    Public Property PTD_OLDDOB() As Date
        Get
            Return _PTD_OLDDOB
        End Get
        Set(ByVal Value As Date)
            _PTD_OLDDOB = Value
        End Set
    End Property
    ''' <summary>
    ''' PTD_TRANSDATE is a single Date, not a pair. It keeps the Date default until a caller assigns
    ''' it, since no constructor or setter here fills it.
    ''' </summary>
    Private _PTD_TRANSDATE As Date
    Public Property PTD_TRANSDATE() As Date
        Get
            Return _PTD_TRANSDATE
        End Get
        Set(ByVal Value As Date)
            _PTD_TRANSDATE = Value
        End Set
    End Property
    ''' <summary>
    ''' US_CODE, PTC_SCREEN and PTC_MODULE are single-valued strings like PT_NO. They default to ""
    ''' and are not checked against each other or against any pair.
    ''' </summary>
    Private _US_CODE As String = ""
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal Value As String)
            _US_CODE = Value
        End Set
    End Property
    Private _PTC_SCREEN As String = ""
    Public Property PTC_SCREEN() As String
        Get
            Return _PTC_SCREEN
        End Get
        Set(ByVal Value As String)
            _PTC_SCREEN = Value
        End Set
    End Property
    Private _PTC_MODULE As String = ""
    Public Property PTC_MODULE() As String
        Get
            Return _PTC_MODULE
        End Get
        Set(ByVal Value As String)
            _PTC_MODULE = Value
        End Set
    End Property
    ''' <summary>
    ''' From here on, each OLD property sits directly next to its NEW twin, and the two are matched
    ''' only by their shared suffix.
    ''' </summary>
    Private _PTC_OLDPTCODE As String = ""
    Public Property PTC_OLDPTCODE() As String
        Get
            Return _PTC_OLDPTCODE
        End Get
        Set(ByVal Value As String)
            _PTC_OLDPTCODE = Value
        End Set
    End Property
    Private _PTC_NEWPTCODE As String = ""
    Public Property PTC_NEWPTCODE() As String
        Get
            Return _PTC_NEWPTCODE
        End Get
        Set(ByVal Value As String)
            _PTC_NEWPTCODE = Value
        End Set
    End Property
    Private _PTC_OLDMSCODE As String = ""
    Public Property PTC_OLDMSCODE() As String
        Get
            Return _PTC_OLDMSCODE
        End Get
        Set(ByVal Value As String)
            _PTC_OLDMSCODE = Value
        End Set
    End Property
    Private _PTC_NEWMSCODE As String = ""
    Public Property PTC_NEWMSCODE() As String
        Get
            Return _PTC_NEWMSCODE
        End Get
        Set(ByVal Value As String)
            _PTC_NEWMSCODE = Value
        End Set
    End Property
    Private _PTC_OLDSCCODE As String = ""
    Public Property PTC_OLDSCCODE() As String
        Get
            Return _PTC_OLDSCCODE
        End Get
        Set(ByVal Value As String)
            _PTC_OLDSCCODE = Value
        End Set
    End Property
    Private _PTC_NEWSCCODE As String = ""
    Public Property PTC_NEWSCCODE() As String
        Get
            Return _PTC_NEWSCCODE
        End Get
        Set(ByVal Value As String)
            _PTC_NEWSCCODE = Value
        End Set
    End Property
    Private _PTC_OLDLANGUAGE As String = ""
    Public Property PTC_OLDLANGUAGE() As String
        Get
            Return _PTC_OLDLANGUAGE
        End Get
        Set(ByVal Value As String)
            _PTC_OLDLANGUAGE = Value
        End Set
    End Property
    Private _PTC_NEWLANGUAGE As String = ""
    Public Property PTC_NEWLANGUAGE() As String
        Get
            Return _PTC_NEWLANGUAGE
        End Get
        Set(ByVal Value As String)
            _PTC_NEWLANGUAGE = Value
        End Set
    End Property
    Private _PTC_OLDPTTYPE As String = ""
    Public Property PTC_OLDPTTYPE() As String
        Get
            Return _PTC_OLDPTTYPE
        End Get
        Set(ByVal Value As String)
            _PTC_OLDPTTYPE = Value
        End Set
    End Property
    Private _PTC_NEWPTTYPE As String = ""
    Public Property PTC_NEWPTTYPE() As String
        Get
            Return _PTC_NEWPTTYPE
        End Get
        Set(ByVal Value As String)
            _PTC_NEWPTTYPE = Value
        End Set
    End Property
    Private _PTC_OLDLOPIN As String = ""
    Public Property PTC_OLDLOPIN() As String
        Get
            Return _PTC_OLDLOPIN
        End Get
        Set(ByVal Value As String)
            _PTC_OLDLOPIN = Value
        End Set
    End Property
    Private _PTC_NEWLOPIN As String = ""
    Public Property PTC_NEWLOPIN() As String
        Get
            Return _PTC_NEWLOPIN
        End Get
        Set(ByVal Value As String)
            _PTC_NEWLOPIN = Value
        End Set
    End Property
    Private _PTC_OLDLOPHONE As String = ""
    Public Property PTC_OLDLOPHONE() As String
        Get
            Return _PTC_OLDLOPHONE
        End Get
        Set(ByVal Value As String)
            _PTC_OLDLOPHONE = Value
        End Set
    End Property
    Private _PTC_NEWLOPHONE As String = ""
    Public Property PTC_NEWLOPHONE() As String
        Get
            Return _PTC_NEWLOPHONE
        End Get
        Set(ByVal Value As String)
            _PTC_NEWLOPHONE = Value
        End Set
    End Property
    Private _PTC_OLDFILETYPE As String = ""
    Public Property PTC_OLDFILETYPE() As String
        Get
            Return _PTC_OLDFILETYPE
        End Get
        Set(ByVal Value As String)
            _PTC_OLDFILETYPE = Value
        End Set
    End Property
    Private _PTC_NEWFILETYPE As String = ""
    Public Property PTC_NEWFILETYPE() As String
        Get
            Return _PTC_NEWFILETYPE
        End Get
        Set(ByVal Value As String)
            _PTC_NEWFILETYPE = Value
        End Set
    End Property
    ''' <summary>
    ''' Although their prefix is PTN, the age fields are String, so they start as "" and accept any
    ''' text. A caller converting them must handle "" and non-numeric input. For example,
    ''' CInt(PTN_NEWYEARAGE) on a fresh instance throws an InvalidCastException.
    ''' </summary>
    Private _PTN_OLDYEARAGE As String = ""
    Public Property PTN_OLDYEARAGE() As String
        Get
            Return _PTN_OLDYEARAGE
        End Get
        Set(ByVal Value As String)
            _PTN_OLDYEARAGE = Value
        End Set
    End Property
    Private _PTN_NEWYEARAGE As String = ""
    Public Property PTN_NEWYEARAGE() As String
        Get
            Return _PTN_NEWYEARAGE
        End Get
        Set(ByVal Value As String)
            _PTN_NEWYEARAGE = Value
        End Set
    End Property
    ''' <summary>
    ''' The month and day parts are stored apart from the year part and from each other. Setting
    ''' PTN_NEWYEARAGE does not change PTN_NEWMONTHAGE or PTN_NEWDAYAGE, so callers must fill all
    ''' three that apply.
    ''' </summary>
    Private _PTN_OLDMONTHAGE As String = ""
    Public Property PTN_OLDMONTHAGE() As String
        Get
            Return _PTN_OLDMONTHAGE
        End Get
        Set(ByVal Value As String)
            _PTN_OLDMONTHAGE = Value
        End Set
    End Property
    Private _PTN_NEWMONTHAGE As String = ""
    Public Property PTN_NEWMONTHAGE() As String
        Get
            Return _PTN_NEWMONTHAGE
        End Get
        Set(ByVal Value As String)
            _PTN_NEWMONTHAGE = Value
        End Set
    End Property
    Private _PTN_OLDDAYAGE As String = ""
    Public Property PTN_OLDDAYAGE() As String
        Get
            Return _PTN_OLDDAYAGE
        End Get
        Set(ByVal Value As String)
            _PTN_OLDDAYAGE = Value
        End Set
    End Property
    Private _PTN_NEWDAYAGE As String = ""
    Public Property PTN_NEWDAYAGE() As String
        Get
            Return _PTN_NEWDAYAGE
        End Get
        Set(ByVal Value As String)
            _PTN_NEWDAYAGE = Value
        End Set
    End Property
    ''' <summary>
    ''' This is the last pair in upper-case naming. The members that follow switch to mixed case.
    ''' </summary>
    Private _PTC_OLDBGCODE As String = ""
    Public Property PTC_OLDBGCODE() As String
        Get
            Return _PTC_OLDBGCODE
        End Get
        Set(ByVal Value As String)
            _PTC_OLDBGCODE = Value
        End Set
    End Property
    Private _PTC_NEWBGCODE As String = ""
    Public Property PTC_NEWBGCODE() As String
        Get
            Return _PTC_NEWBGCODE
        End Get
        Set(ByVal Value As String)
            _PTC_NEWBGCODE = Value
        End Set
    End Property
    ''' <summary>
    ''' Visual Basic identifiers ignore case, so Ptc_Newrelation and PTC_NEWRELATION would be the
    ''' same name. Adding a member that differs from an existing one only by case causes a
    ''' duplicate-declaration error rather than creating a new property.
    ''' </summary>
    Private _Ptc_Newrelation As String = ""
    Public Property Ptc_Newrelation() As String
        Get
            Return _Ptc_Newrelation
        End Get
        Set(ByVal Value As String)
            _Ptc_Newrelation = Value
        End Set
    End Property
    Private _Ptc_Oldrelation As String = ""
    Public Property Ptc_Oldrelation() As String
        Get
            Return _Ptc_Oldrelation
        End Get
        Set(ByVal Value As String)
            _Ptc_Oldrelation = Value
        End Set
    End Property
    Private _Ptc_Newfathername As String = ""
    Public Property Ptc_Newfathername() As String
        Get
            Return _Ptc_Newfathername
        End Get
        Set(ByVal Value As String)
            _Ptc_Newfathername = Value
        End Set
    End Property
    Private _Ptc_Oldfathername As String = ""
    Public Property Ptc_Oldfathername() As String
        Get
            Return _Ptc_Oldfathername
        End Get
        Set(ByVal Value As String)
            _Ptc_Oldfathername = Value
        End Set
    End Property
    Private _Ptc_Newmothername As String = ""
    Public Property Ptc_Newmothername() As String
        Get
            Return _Ptc_Newmothername
        End Get
        Set(ByVal Value As String)
            _Ptc_Newmothername = Value
        End Set
    End Property
    Private _Ptc_Oldmothername As String = ""
    Public Property Ptc_Oldmothername() As String
        Get
            Return _Ptc_Oldmothername
        End Get
        Set(ByVal Value As String)
            _Ptc_Oldmothername = Value
        End Set
    End Property
    ''' <summary>
    ''' Ptc_Newspousequalification and Ptc_Newqualification are separate pairs with separate fields.
    ''' Setting one never affects the other.
    ''' </summary>
    Private _Ptc_Newspousequalification As String = ""
    Public Property Ptc_Newspousequalification() As String
        Get
            Return _Ptc_Newspousequalification
        End Get
        Set(ByVal Value As String)
            _Ptc_Newspousequalification = Value
        End Set
    End Property
    Private _Ptc_Oldspousequalification As String = ""
    Public Property Ptc_Oldspousequalification() As String
        Get
            Return _Ptc_Oldspousequalification
        End Get
        Set(ByVal Value As String)
            _Ptc_Oldspousequalification = Value
        End Set
    End Property
    Private _Ptc_Newqualification As String = ""
    Public Property Ptc_Newqualification() As String
        Get
            Return _Ptc_Newqualification
        End Get
        Set(ByVal Value As String)
            _Ptc_Newqualification = Value
        End Set
    End Property
    Private _Ptc_Oldqualification As String = ""
    Public Property Ptc_Oldqualification() As String
        Get
            Return _Ptc_Oldqualification
        End Get
        Set(ByVal Value As String)
            _Ptc_Oldqualification = Value
        End Set
    End Property
    ''' <summary>
    ''' Ptc_Newrecode/Ptc_Oldrecode and Ptc_Newguard_Recode/Ptc_Oldguard_Recode are two independent
    ''' pairs. A caller that fills the guard pair must still set this pair on its own, and the
    ''' reverse holds too.
    ''' </summary>
    Private _Ptc_Newrecode As String = ""
    Public Property Ptc_Newrecode() As String
        Get
            Return _Ptc_Newrecode
        End Get
        Set(ByVal Value As String)
            _Ptc_Newrecode = Value
        End Set
    End Property
    Private _Ptc_Oldrecode As String = ""
    Public Property Ptc_Oldrecode() As String
        Get
            Return _Ptc_Oldrecode
        End Get
        Set(ByVal Value As String)
            _Ptc_Oldrecode = Value
        End Set
    End Property
    Private _Ptc_Newguard_Recode As String = ""
    Public Property Ptc_Newguard_Recode() As String
        Get
            Return _Ptc_Newguard_Recode
        End Get
        Set(ByVal Value As String)
            _Ptc_Newguard_Recode = Value
        End Set
    End Property
    Private _Ptc_Oldguard_Recode As String = ""
    Public Property Ptc_Oldguard_Recode() As String
        Get
            Return _Ptc_Oldguard_Recode
        End Get
        Set(ByVal Value As String)
            _Ptc_Oldguard_Recode = Value
        End Set
    End Property
    Private _Ptc_Newspouse As String = ""
    Public Property Ptc_Newspouse() As String
        Get
            Return _Ptc_Newspouse
        End Get
        Set(ByVal Value As String)
            _Ptc_Newspouse = Value
        End Set
    End Property
    Private _Ptc_Oldspouse As String = ""
    Public Property Ptc_Oldspouse() As String
        Get
            Return _Ptc_Oldspouse
        End Get
        Set(ByVal Value As String)
            _Ptc_Oldspouse = Value
        End Set
    End Property
    Private _Ptc_Newoccode As String = ""
    Public Property Ptc_Newoccode() As String
        Get
            Return _Ptc_Newoccode
        End Get
        Set(ByVal Value As String)
            _Ptc_Newoccode = Value
        End Set
    End Property
    Private _Ptc_Oldoccode As String = ""
    Public Property Ptc_Oldoccode() As String
        Get
            Return _Ptc_Oldoccode
        End Get
        Set(ByVal Value As String)
            _Ptc_Oldoccode = Value
        End Set
    End Property
    ''' <summary>
    ''' The marriage-age pair is String like the other age fields. It starts as "", carries no
    ''' numeric check, and any conversion needs the same care with empty or non-numeric text.
    ''' </summary>
    Private _Ptn_Newmarriageage As String = ""
    Public Property Ptn_Newmarriageage() As String
        Get
            Return _Ptn_Newmarriageage
        End Get
        Set(ByVal Value As String)
            _Ptn_Newmarriageage = Value
        End Set
    End Property
    Private _Ptn_Oldmarriageage As String = ""
    Public Property Ptn_Oldmarriageage() As String
        Get
            Return _Ptn_Oldmarriageage
        End Get
        Set(ByVal Value As String)
            _Ptn_Oldmarriageage = Value
        End Set
    End Property
    Private _Ptc_Newnationality As String = ""
    Public Property Ptc_Newnationality() As String
        Get
            Return _Ptc_Newnationality
        End Get
        Set(ByVal Value As String)
            _Ptc_Newnationality = Value
        End Set
    End Property
    Private _Ptc_Oldnationality As String = ""
    Public Property Ptc_Oldnationality() As String
        Get
            Return _Ptc_Oldnationality
        End Get
        Set(ByVal Value As String)
            _Ptc_Oldnationality = Value
        End Set
    End Property
    Private _Ptc_Newrlcode As String = ""
    Public Property Ptc_Newrlcode() As String
        Get
            Return _Ptc_Newrlcode
        End Get
        Set(ByVal Value As String)
            _Ptc_Newrlcode = Value
        End Set
    End Property

    ''' <summary>
    ''' The rlcode pair is declared New first, then Old, as most mixed-case pairs above are. The
    ''' mobile pair below reverses that order, which changes nothing at run time.
    ''' </summary>
    Private _Ptc_Oldrlcode As String = ""
    Public Property Ptc_Oldrlcode() As String
        Get
            Return _Ptc_Oldrlcode
        End Get
        Set(ByVal Value As String)
            _Ptc_Oldrlcode = Value
        End Set
    End Property
    Private _Ptc_Oldmobile As String = ""
    Public Property Ptc_Oldmobile() As String
        Get
            Return _Ptc_Oldmobile
        End Get
        Set(ByVal Value As String)
            _Ptc_Oldmobile = Value
        End Set
    End Property
    Private _Ptc_Newmobile As String = ""
    Public Property Ptc_Newmobile() As String
        Get
            Return _Ptc_Newmobile
        End Get
        Set(ByVal Value As String)
            _Ptc_Newmobile = Value
        End Set
    End Property
    ''' <summary>
    ''' The list is created with New at construction, so a fresh instance returns an empty list and
    ''' callers can call Add without creating one first. The setter stores the reference it is
    ''' given, so after assignment this object and the caller share one list and changes made
    ''' through either are seen by both. Assigning Nothing makes the getter return Nothing, and a
    ''' later Add through this property then throws a NullReferenceException.
    ''' </summary>
    Private _pateditdetlist As New List(Of patienteditdetllog)
    Public Property pateditdetlist() As List(Of patienteditdetllog)
        Get
            Return _pateditdetlist
        End Get
        Set(ByVal Value As List(Of patienteditdetllog))
            _pateditdetlist = Value
        End Set
    End Property

    ''' <summary>
    ''' CformList uses the same element type and the same eager initialization as pateditdetlist,
    ''' but it is a separate list object. The class does not link the two lists: an item added to
    ''' one is not added to the other, and the same patienteditdetllog instance may be placed in
    ''' both.
    ''' </summary>
    Private _CformList As New List(Of patienteditdetllog)
    Public Property CformList() As List(Of patienteditdetllog)
        Get
            Return _CformList
        End Get
        Set(ByVal Value As List(Of patienteditdetllog))
            _CformList = Value
        End Set
    End Property

End Class
