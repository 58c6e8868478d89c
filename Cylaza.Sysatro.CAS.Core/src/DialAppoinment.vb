''' <summary>
''' Carries one record's values as plain properties on top of its DTO base. Each property's Get
''' returns its private field, and each Set stores the given value unchanged. No property validates,
''' converts, trims or raises a notification, and none reads or writes another property's field.
''' Related values, such as the date of birth and the three age counts, or the from and to times,
''' therefore stay consistent only if callers set them together. A new object gets its values only
''' from the field initializers, so it mixes empty strings, Nothing, zero, the character N and
''' DateTime.MinValue.
''' </summary>
Public Class DialAppoinment : Inherits DTO
    ''' <summary>
    ''' Starts at 0 until set. The setter accepts any Integer, so zero or a negative value is stored
    ''' as given, and callers cannot tell an unset number from an explicit 0.
    ''' </summary>
    Private _DBN_SLNO As Integer
    ''' <summary>
    ''' This field and _EQ_TYPE_CODE have no initializer, so they start as Nothing, whereas most
    ''' other String fields here start as an empty string; code that calls string methods on them
    ''' before they are set must allow for Nothing.
    ''' </summary>
    Private _EQ_CODE As String
    Private _EQ_TYPE_CODE As String
    Private _DBC_REFDOCODE As String = ""
    Private _RD_CODE As String = ""
    Private _PT_NO As String = ""
    Private _SA_CODE As String = ""
    Private _DBC_PTNAME As String = ""
    Private _DBC_PTADD1 As String = ""
    Private _DBC_PTADD2 As String = ""
    Private _DBC_PTMOBILE As String = ""
    Private _DBC_PTEMAIL As String = ""
    ''' <summary>
    ''' Has no initializer, so it holds ChrW(0) rather than a letter until set; _DBC_CONFIRM below
    ''' behaves the same, unlike the Char fields that start as N.
    ''' </summary>
    Private _DBC_PTSEX As Char
    Private _DBC_PTPREFIX As String = ""
    ''' <summary>
    ''' This and the other DateTime fields have no initializer, so they start at DateTime.MinValue;
    ''' since the type is not nullable, a caller that needs to know whether a date was set must
    ''' compare against that value.
    ''' </summary>
    Private _DBD_PTDOB As DateTime
    ''' <summary>
    ''' The three age counts are independent Integers that start at 0; nothing here derives them
    ''' from _DBD_PTDOB or updates them when it changes, so a caller that sets one must set the
    ''' others to match.
    ''' </summary>
    Private _DBN_PTDAYAGE As Integer
    Private _DBN_PTMONTHAGE As Integer
    Private _DBN_PTYEARAGE As Integer
    ''' <summary>
    ''' Free-text fields like this one start as an empty string, so reading one on a new object
    ''' gives empty text rather than Nothing, unless a caller later assigns Nothing through the
    ''' setter.
    ''' </summary>
    Private _DBC_REMARKS As String = ""
    Private _DBC_CONFIRM As Char
    Private _DBC_CONFIRMREMARKS As String = ""
    Private _DBC_RDNOTES As String = ""
    ''' <summary>
    ''' The date and the from and to times are three separate DateTime values; the class keeps no
    ''' rule that the to time follows the from time or that their date parts agree.
    ''' </summary>
    Private _DBD_BOOKDATE As DateTime
    Private _DBD_BOOKFRMTIME As DateTime
    Private _DBD_BOOKTOTIME As DateTime
    ''' <summary>
    ''' Starts as the character N, as do _DBC_BOOKCANCEL, _DBC_ISDNA, _DBC_MARK and
    ''' _DBC_EMERGENCYMARK; their setters accept any Char, so no set of allowed letters is enforced
    ''' here.
    ''' </summary>
    Private _DBC_BOOKSTATUS As Char = "N"
    Private _DBC_BOOKCANCEL As Char = "N"
    Private _DBC_ISDNA As Char = "N"
    Private _DBD_COMPLETEDTIME As DateTime
    Private _DBD_ARRIVEDTIME As DateTime
    ''' <summary>
    ''' Held as a String, unlike the Integer _DBN_SLNO, so comparing the two needs an explicit
    ''' conversion.
    ''' </summary>
    Private _DV_SLNO As String = ""
    Private _RH_CODE As String = ""
    Private _DBD_ENTDATE As DateTime
    Private _DBD_EDITDATE As DateTime
    Private _US_CODE As String = ""
    Private _DBC_MARK As Char = "N"
    Private _IP_NO As String = ""
    Private _DBC_EMERGENCYMARK As Char = "N"
    ''' <summary>
    ''' Declared As Date, which in Visual Basic is the same type as DateTime, so it behaves like the
    ''' other date fields and also starts at DateTime.MinValue.
    ''' </summary>
    Private _DBD_ADVEDDATE As Date
    Private _DBC_PROCCOMPLETEREMARKS As String = ""
    Private _EQ_NAME As String = ""
    Private _EQ_TYPE As String = ""
    ''' <summary>
    ''' Plain String that starts empty; nothing here limits which values it may take or acts on it,
    ''' so any meaning of a given value lives in the code that sets and reads it.
    ''' </summary>
    Private _EditMode As String = ""
    ''' <summary>
    ''' Kept apart from _DBD_BOOKTOTIME, and setting either leaves the other unchanged; to hold a
    ''' previous to time alongside a new one, the caller must copy it here before overwriting.
    ''' </summary>
    Private _OldToTime As DateTime
    Public Property DBN_SLNO() As Integer
        Get
            Return _DBN_SLNO
        End Get
        Set(ByVal value As Integer)
            _DBN_SLNO = value
        End Set
    End Property
    Public Property EQ_CODE() As String
        Get
            Return _EQ_CODE
        End Get
        Set(ByVal value As String)
            _EQ_CODE = value
        End Set
    End Property
    Public Property EQ_TYPE_CODE() As String
        Get
            Return _EQ_TYPE_CODE
        End Get
        Set(ByVal value As String)
            _EQ_TYPE_CODE = value
        End Set
    End Property
    Public Property DBC_REFDOCODE() As String
        Get
            Return _DBC_REFDOCODE
        End Get
        Set(ByVal value As String)
            _DBC_REFDOCODE = value
        End Set
    End Property
    Public Property RD_CODE() As String
        Get
            Return _RD_CODE
        End Get
        Set(ByVal value As String)
            _RD_CODE = value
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
    Public Property SA_CODE() As String
        Get
            Return _SA_CODE
        End Get
        Set(ByVal value As String)
            _SA_CODE = value
        End Set
    End Property
    Public Property DBC_PTNAME() As String
        Get
            Return _DBC_PTNAME
        End Get
        Set(ByVal value As String)
            _DBC_PTNAME = value
        End Set
    End Property
    Public Property DBC_PTADD1() As String
        Get
            Return _DBC_PTADD1
        End Get
        Set(ByVal value As String)
            _DBC_PTADD1 = value
        End Set
    End Property
    Public Property DBC_PTADD2() As String
        Get
            Return _DBC_PTADD2
        End Get
        Set(ByVal value As String)
            _DBC_PTADD2 = value
        End Set
    End Property
    Public Property DBC_PTMOBILE() As String
        Get
            Return _DBC_PTMOBILE
        End Get
        Set(ByVal value As String)
            _DBC_PTMOBILE = value
        End Set
    End Property
    Public Property DBC_PTEMAIL() As String
        Get
            Return _DBC_PTEMAIL
        End Get
        Set(ByVal value As String)
            _DBC_PTEMAIL = value
        End Set
    End Property
    ''' <summary>
    ''' Accepts any Char, including ChrW(0), with no check against a set of letters.
    ''' </summary>
    Public Property DBC_PTSEX() As Char
        Get
            Return _DBC_PTSEX
        End Get
        Set(ByVal value As Char)
            _DBC_PTSEX = value
        End Set
    End Property
    Public Property DBC_PTPREFIX() As String
        Get
            Return _DBC_PTPREFIX
        End Get
        Set(ByVal value As String)
            _DBC_PTPREFIX = value
        End Set
    End Property
    ''' <summary>
    ''' Storing a new date of birth does not recompute DBN_PTDAYAGE, DBN_PTMONTHAGE or
    ''' DBN_PTYEARAGE.
    ''' </summary>
    Public Property DBD_PTDOB() As DateTime
        Get
            Return _DBD_PTDOB
        End Get
        Set(ByVal value As DateTime)
            _DBD_PTDOB = value
        End Set
    End Property
    Public Property DBN_PTDAYAGE() As Integer
        Get
            Return _DBN_PTDAYAGE
        End Get
        Set(ByVal value As Integer)
            _DBN_PTDAYAGE = value
        End Set
    End Property
    Public Property DBN_PTMONTHAGE() As Integer
        Get
            Return _DBN_PTMONTHAGE
        End Get
        Set(ByVal value As Integer)
            _DBN_PTMONTHAGE = value
        End Set
    End Property
    Public Property DBN_PTYEARAGE() As Integer
        Get
            Return _DBN_PTYEARAGE
        End Get
        Set(ByVal value As Integer)
            _DBN_PTYEARAGE = value
        End Set
    End Property
    Public Property DBC_REMARKS() As String
        Get
            Return _DBC_REMARKS
        End Get
        Set(ByVal value As String)
            _DBC_REMARKS = value
        End Set
    End Property
    Public Property DBC_CONFIRM() As Char
        Get
            Return _DBC_CONFIRM
        End Get
        Set(ByVal value As Char)
            _DBC_CONFIRM = value
        End Set
    End Property
    Public Property DBC_CONFIRMREMARKS() As String
        Get
            Return _DBC_CONFIRMREMARKS
        End Get
        Set(ByVal value As String)
            _DBC_CONFIRMREMARKS = value
        End Set
    End Property
    Public Property DBC_RDNOTES() As String
        Get
            Return _DBC_RDNOTES
        End Get
        Set(ByVal value As String)
            _DBC_RDNOTES = value
        End Set
    End Property
    Public Property DBD_BOOKDATE() As DateTime
        Get
            Return _DBD_BOOKDATE
        End Get
        Set(ByVal value As DateTime)
            _DBD_BOOKDATE = value
        End Set
    End Property
    Public Property DBD_BOOKFRMTIME() As DateTime
        Get
            Return _DBD_BOOKFRMTIME
        End Get
        Set(ByVal value As DateTime)
            _DBD_BOOKFRMTIME = value
        End Set
    End Property
    ''' <summary>
    ''' The setter does not compare the value with DBD_BOOKFRMTIME, nor does it copy the old value
    ''' into OldToTime.
    ''' </summary>
    Public Property DBD_BOOKTOTIME() As DateTime
        Get
            Return _DBD_BOOKTOTIME
        End Get
        Set(ByVal value As DateTime)
            _DBD_BOOKTOTIME = value
        End Set
    End Property
    Public Property DBC_BOOKSTATUS() As Char
        Get
            Return _DBC_BOOKSTATUS
        End Get
        Set(ByVal value As Char)
            _DBC_BOOKSTATUS = value
        End Set
    End Property
    Public Property DBC_BOOKCANCEL() As Char
        Get
            Return _DBC_BOOKCANCEL
        End Get
        Set(ByVal value As Char)
            _DBC_BOOKCANCEL = value
        End Set
    End Property
    Public Property DBC_ISDNA() As Char
        Get
            Return _DBC_ISDNA
        End Get
        Set(ByVal value As Char)
            _DBC_ISDNA = value
        End Set
    End Property
    Public Property DBD_COMPLETEDTIME() As DateTime
        Get
            Return _DBD_COMPLETEDTIME
        End Get
        Set(ByVal value As DateTime)
            _DBD_COMPLETEDTIME = value
        End Set
    End Property
    Public Property DBD_ARRIVEDTIME() As DateTime
        Get
            Return _DBD_ARRIVEDTIME
        End Get
        Set(ByVal value As DateTime)
            _DBD_ARRIVEDTIME = value
        End Set
    End Property

    Public Property DV_SLNO() As String
        Get
            Return _DV_SLNO
        End Get
        Set(ByVal value As String)
            _DV_SLNO = value
        End Set
    End Property

    Public Property RH_CODE() As String
        Get
            Return _RH_CODE
        End Get
        Set(ByVal value As String)
            _RH_CODE = value
        End Set
    End Property
    Public Property DBD_ENTDATE() As DateTime
        Get
            Return _DBD_ENTDATE
        End Get
        Set(ByVal value As DateTime)
            _DBD_ENTDATE = value
        End Set
    End Property
    Public Property DBD_EDITDATE() As DateTime
        Get
            Return _DBD_EDITDATE
        End Get
        Set(ByVal value As DateTime)
            _DBD_EDITDATE = value
        End Set
    End Property
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property
    Public Property DBC_MARK() As Char
        Get
            Return _DBC_MARK
        End Get
        Set(ByVal value As Char)
            _DBC_MARK = value
        End Set
    End Property

    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(ByVal value As String)
            _IP_NO = value
        End Set
    End Property
    Public Property DBC_EMERGENCYMARK() As Char
        Get
            Return _DBC_EMERGENCYMARK
        End Get
        Set(ByVal value As Char)
            _DBC_EMERGENCYMARK = value
        End Set
    End Property
    Public Property DBD_ADVEDDATE() As Date
        Get
            Return _DBD_ADVEDDATE
        End Get
        Set(ByVal value As Date)
            _DBD_ADVEDDATE = value
        End Set
    End Property

    Public Property DBC_PROCCOMPLETEREMARKS() As String
        Get
            Return _DBC_PROCCOMPLETEREMARKS
        End Get
        Set(ByVal value As String)
            _DBC_PROCCOMPLETEREMARKS = value
        End Set
    End Property

    Public Property EQ_NAME() As String
        Get
            Return _EQ_NAME
        End Get
        Set(ByVal value As String)
            _EQ_NAME = value
        End Set
    End Property
    Public Property EQ_TYPE() As String
        Get
            Return _EQ_TYPE
        End Get
        Set(ByVal value As String)
            _EQ_TYPE = value
        End Set
    End Property

    Public Property EditMode() As String
        Get
            Return _EditMode
        End Get
        Set(ByVal value As String)
            _EditMode = value
        End Set
    End Property

    ''' <summary>
    ''' The setter's parameter omits ByVal, which is the Visual Basic default anyway, so it is
    ''' passed the same way as in the other setters.
    ''' </summary>
    Public Property OldToTime() As DateTime
        Get
            Return _OldToTime
        End Get
        Set(value As DateTime)
            _OldToTime = value
        End Set
    End Property
End Class
