''' <summary>
''' Holds one record of before-and-after values as plain properties. Each Old property is paired
''' with a New property of the same type and suffix, and PT_NO, US_CODE and PTD_TRANSDATE stand
''' alone. No member reads or writes another, so values enter only through the setters and leave
''' only through the getters, and the order of assignment never changes the result. String fields
''' start as an empty string and the three Date fields start at Date.MinValue, so a new instance
''' returns Nothing only after a caller stores it. Unlike LeadPtMapping, this class does not inherit
''' DTO.
''' </summary>
Public Class Leadmgmteditlog

    ''' <summary>
    ''' PT_NO has no Old or New partner, so one instance holds the before-and-after values for a
    ''' single PT_NO string.
    ''' </summary>
    Private _PT_NO As String = ""
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get

        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property

    ''' <summary>
    ''' Begins the New half of the upper-case pairs, whose Old partners come further down. For
    ''' example, PTC_NEWGUARDIAN is compared against PTC_OLDGUARDIAN.
    ''' </summary>
    Private _PTC_NEWGUARDIAN As String = ""
    Public Property PTC_NEWGUARDIAN() As String
        Get
            Return _PTC_NEWGUARDIAN
        End Get

        Set(ByVal value As String)
            _PTC_NEWGUARDIAN = value
        End Set
    End Property

    ''' <summary>
    ''' The four numbered LOADD fields are separate strings that nothing joins or trims. A caller
    ''' checking for a change must compare each New field with its own Old field, for example
    ''' PTC_NEWLOADD2 against PTC_OLDLOADD2.
    ''' </summary>
    Private _PTC_NEWLOADD1 As String = ""
    Public Property PTC_NEWLOADD1() As String
        Get
            Return _PTC_NEWLOADD1
        End Get

        Set(ByVal value As String)
            _PTC_NEWLOADD1 = value
        End Set
    End Property

    ''' <summary>
    ''' Like LOADD1, this field is independent: setting it does not clear or shift the other
    ''' numbered fields.
    ''' </summary>
    Private _PTC_NEWLOADD2 As String = ""
    Public Property PTC_NEWLOADD2() As String
        Get
            Return _PTC_NEWLOADD2
        End Get

        Set(ByVal value As String)
            _PTC_NEWLOADD2 = value
        End Set
    End Property

    Private _PTC_NEWLOADD3 As String = ""
    Public Property PTC_NEWLOADD3() As String
        Get
            Return _PTC_NEWLOADD3
        End Get

        Set(ByVal value As String)
            _PTC_NEWLOADD3 = value
        End Set
    End Property

    Private _PTC_NEWLOADD4 As String = ""
    Public Property PTC_NEWLOADD4() As String
        Get
            Return _PTC_NEWLOADD4
        End Get

        Set(ByVal value As String)
            _PTC_NEWLOADD4 = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored string exactly as assigned, with no trimming or case change,
    ''' so "abc" and "ABC " count as different values.
    ''' </summary>
    Private _PTC_NEWPTNAME As String = ""
    Public Property PTC_NEWPTNAME() As String
        Get
            Return _PTC_NEWPTNAME
        End Get

        Set(ByVal value As String)
            _PTC_NEWPTNAME = value
        End Set
    End Property

    Private _PTC_NEWSACODE As String = ""
    Public Property PTC_NEWSACODE() As String
        Get
            Return _PTC_NEWSACODE
        End Get

        Set(ByVal value As String)
            _PTC_NEWSACODE = value
        End Set
    End Property

    ''' <summary>
    ''' This is a String, not an enum, so any text is accepted and the setter checks nothing.
    ''' </summary>
    Private _PTC_NEWSEX As String = ""
    Public Property PTC_NEWSEX() As String
        Get
            Return _PTC_NEWSEX
        End Get

        Set(ByVal value As String)
            _PTC_NEWSEX = value
        End Set
    End Property

    ''' <summary>
    ''' The Old half of the upper-case pairs starts here. Each property mirrors a New one above with
    ''' the same suffix, for example PTC_OLDSEX against PTC_NEWSEX.
    ''' </summary>
    Private _PTC_OLDGUARDIAN As String = ""
    Public Property PTC_OLDGUARDIAN() As String
        Get
            Return _PTC_OLDGUARDIAN
        End Get

        Set(ByVal value As String)
            _PTC_OLDGUARDIAN = value
        End Set
    End Property

    ''' <summary>
    ''' This has the same "" default as PTC_NEWLOADD1, so comparing the pair on a new instance finds
    ''' them equal.
    ''' </summary>
    Private _PTC_OLDLOADD1 As String = ""
    Public Property PTC_OLDLOADD1() As String
        Get
            Return _PTC_OLDLOADD1
        End Get

        Set(ByVal value As String)
            _PTC_OLDLOADD1 = value
        End Set
    End Property

    Private _PTC_OLDLOADD2 As String = ""
    Public Property PTC_OLDLOADD2() As String
        Get
            Return _PTC_OLDLOADD2
        End Get

        Set(ByVal value As String)
            _PTC_OLDLOADD2 = value
        End Set
    End Property

    Private _PTC_OLDLOADD3 As String = ""
    Public Property PTC_OLDLOADD3() As String
        Get
            Return _PTC_OLDLOADD3
        End Get

        Set(ByVal value As String)
            _PTC_OLDLOADD3 = value
        End Set
    End Property

    Private _PTC_OLDLOADD4 As String = ""
    Public Property PTC_OLDLOADD4() As String
        Get
            Return _PTC_OLDLOADD4
        End Get

        Set(ByVal value As String)
            _PTC_OLDLOADD4 = value
        End Set
    End Property

    Private _PTC_OLDPTNAME As String = ""
    Public Property PTC_OLDPTNAME() As String
        Get
            Return _PTC_OLDPTNAME
        End Get

        Set(ByVal value As String)
            _PTC_OLDPTNAME = value
        End Set
    End Property

    Private _PTC_OLDSACODE As String = ""
    Public Property PTC_OLDSACODE() As String
        Get
            Return _PTC_OLDSACODE
        End Get

        Set(ByVal value As String)
            _PTC_OLDSACODE = value
        End Set
    End Property

    Private _PTC_OLDSEX As String = ""
    Public Property PTC_OLDSEX() As String
        Get
            Return _PTC_OLDSEX
        End Get

        Set(ByVal value As String)
            _PTC_OLDSEX = value
        End Set
    End Property

    ''' <summary>
    ''' Date is a value type, so without an initializer this field starts at Date.MinValue (1/1/0001
    ''' 00:00:00) rather than Nothing. No other flag records whether it was ever set.
    ''' </summary>
    Private _PTD_NEWDOB As Date
    Public Property PTD_NEWDOB() As Date
        Get
            Return _PTD_NEWDOB
        End Get

        Set(ByVal value As Date)
            _PTD_NEWDOB = value
        End Set
    End Property

    ''' <summary>
    ''' This has the same default as PTD_NEWDOB. On a new instance the two compare equal, so an
    ''' unset pair reads the same as an unchanged one.
    ''' </summary>
    Private _PTD_OLDDOB As Date
    Public Property PTD_OLDDOB() As Date
        Get
            Return _PTD_OLDDOB
        End Get

        Set(ByVal value As Date)
            _PTD_OLDDOB = value
        End Set
    End Property

    ''' <summary>
    ''' This unpaired Date also defaults to Date.MinValue. Nothing here sets it when other
    ''' properties are assigned, so whoever fills the object must store it explicitly.
    ''' </summary>
    Private _PTD_TRANSDATE As Date
    Public Property PTD_TRANSDATE() As Date
        Get
            Return _PTD_TRANSDATE
        End Get

        Set(ByVal value As Date)
            _PTD_TRANSDATE = value
        End Set
    End Property

    ''' <summary>
    ''' US_CODE is unpaired, and the setter stores it as given, with no format or length check.
    ''' </summary>
    Private _US_CODE As String = ""
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get

        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' From here each upper-case pair is declared Old first, then New. Declaration order has no
    ''' runtime effect, because no member depends on another.
    ''' </summary>
    Private _PTC_OLDMSCODE As String = ""
    Public Property PTC_OLDMSCODE() As String
        Get
            Return _PTC_OLDMSCODE
        End Get

        Set(ByVal value As String)
            _PTC_OLDMSCODE = value
        End Set
    End Property

    Private _PTC_NEWMSCODE As String = ""
    Public Property PTC_NEWMSCODE() As String
        Get
            Return _PTC_NEWMSCODE
        End Get

        Set(ByVal value As String)
            _PTC_NEWMSCODE = value
        End Set
    End Property

    Private _PTC_OLDSCCODE As String = ""
    Public Property PTC_OLDSCCODE() As String
        Get
            Return _PTC_OLDSCCODE
        End Get

        Set(ByVal value As String)
            _PTC_OLDSCCODE = value
        End Set
    End Property

    Private _PTC_NEWSCCODE As String = ""
    Public Property PTC_NEWSCCODE() As String
        Get
            Return _PTC_NEWSCCODE
        End Get

        Set(ByVal value As String)
            _PTC_NEWSCCODE = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a String, so leading zeros and any separators survive exactly as the caller supplied
    ''' them.
    ''' </summary>
    Private _PTC_OLDLOPIN As String = ""
    Public Property PTC_OLDLOPIN() As String
        Get
            Return _PTC_OLDLOPIN
        End Get

        Set(ByVal value As String)
            _PTC_OLDLOPIN = value
        End Set
    End Property

    Private _PTC_NEWLOPIN As String = ""
    Public Property PTC_NEWLOPIN() As String
        Get
            Return _PTC_NEWLOPIN
        End Get

        Set(ByVal value As String)
            _PTC_NEWLOPIN = value
        End Set
    End Property

    ''' <summary>
    ''' As with the LOPIN pair, the value is a String and is never parsed here.
    ''' </summary>
    Private _PTC_OLDLOPHONE As String = ""
    Public Property PTC_OLDLOPHONE() As String
        Get
            Return _PTC_OLDLOPHONE
        End Get

        Set(ByVal value As String)
            _PTC_OLDLOPHONE = value
        End Set
    End Property

    Private _PTC_NEWLOPHONE As String = ""
    Public Property PTC_NEWLOPHONE() As String
        Get
            Return _PTC_NEWLOPHONE
        End Get

        Set(ByVal value As String)
            _PTC_NEWLOPHONE = value
        End Set
    End Property

    ''' <summary>
    ''' The age parts are Strings, not numbers. An unset value is "", and CInt("") throws
    ''' InvalidCastException, so readers that convert these values must handle the empty case. For
    ''' example, 2 years 3 months 10 days would be held as "2", "3" and "10" across the YEARAGE,
    ''' MONTHAGE and DAYAGE pairs.
    ''' </summary>
    Private _PTN_OLDYEARAGE As String = ""
    Public Property PTN_OLDYEARAGE() As String
        Get
            Return _PTN_OLDYEARAGE
        End Get

        Set(ByVal value As String)
            _PTN_OLDYEARAGE = value
        End Set
    End Property

    Private _PTN_NEWYEARAGE As String = ""
    Public Property PTN_NEWYEARAGE() As String
        Get
            Return _PTN_NEWYEARAGE
        End Get

        Set(ByVal value As String)
            _PTN_NEWYEARAGE = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing ties this to the year and day parts, so a value such as "14" is stored as given,
    ''' with no rollover into years.
    ''' </summary>
    Private _PTN_OLDMONTHAGE As String = ""
    Public Property PTN_OLDMONTHAGE() As String
        Get
            Return _PTN_OLDMONTHAGE
        End Get

        Set(ByVal value As String)
            _PTN_OLDMONTHAGE = value
        End Set
    End Property

    Private _PTN_NEWMONTHAGE As String = ""
    Public Property PTN_NEWMONTHAGE() As String
        Get
            Return _PTN_NEWMONTHAGE
        End Get

        Set(ByVal value As String)
            _PTN_NEWMONTHAGE = value
        End Set
    End Property

    ''' <summary>
    ''' The same empty-string default and conversion caveat apply as for the year and month parts.
    ''' </summary>
    Private _PTN_OLDDAYAGE As String = ""
    Public Property PTN_OLDDAYAGE() As String
        Get
            Return _PTN_OLDDAYAGE
        End Get

        Set(ByVal value As String)
            _PTN_OLDDAYAGE = value
        End Set
    End Property

    Private _PTN_NEWDAYAGE As String = ""
    Public Property PTN_NEWDAYAGE() As String
        Get
            Return _PTN_NEWDAYAGE
        End Get

        Set(ByVal value As String)
            _PTN_NEWDAYAGE = value
        End Set
    End Property


    ''' <summary>
    ''' The setter parameter is spelled Value rather than value. VB identifiers are
    ''' case-insensitive, so it behaves the same as every other setter.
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
    ''' The mixed-case names work like the upper-case ones. Because VB is case-insensitive,
    ''' Ptc_Newrecode and PTC_NEWRECODE name the same member, so no second property with the
    ''' upper-case spelling can be declared in this class. These pairs are declared New first, then
    ''' Old.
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
    ''' <summary>
    ''' This pair is separate from the PTC_NEWGUARDIAN/PTC_OLDGUARDIAN pair: assigning one never
    ''' updates the other.
    ''' </summary>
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


    ''' <summary>
    ''' This is a plain String pair with the usual "" default, and the setter accepts Nothing.
    ''' </summary>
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

    ''' <summary>
    ''' Like the other code fields, this is free text with no lookup or validation in this class.
    ''' </summary>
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
    ''' This is a String like the age fields above, so "" means unset, and numeric conversion of
    ''' that value throws.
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

    ''' <summary>
    ''' The getter returns exactly what the setter stored.
    ''' </summary>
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
    ''' <summary>
    ''' This is the last New-first pair in the mixed-case group.
    ''' </summary>
    Private _Ptc_Newrlcode As String = ""
    Public Property Ptc_Newrlcode() As String
        Get

            Return _Ptc_Newrlcode

        End Get

        Set(ByVal Value As String)

            _Ptc_Newrlcode = Value

        End Set

    End Property

    Private _Ptc_Oldrlcode As String = ""
    Public Property Ptc_Oldrlcode() As String
        Get

            Return _Ptc_Oldrlcode

        End Get

        Set(ByVal Value As String)

            _Ptc_Oldrlcode = Value

        End Set

    End Property
    ''' <summary>
    ''' The mobile pair reverses the mixed-case order, declaring Old before New. Its values are
    ''' Strings, so formatting such as leading zeros or a plus sign is kept as given.
    ''' </summary>
    Private _Ptc_Oldmobile As String = ""
    Public Property Ptc_Oldmobile() As String
        Get

            Return _Ptc_Oldmobile

        End Get

        Set(ByVal Value As String)

            _Ptc_Oldmobile = Value

        End Set

    End Property
    ''' <summary>
    ''' This is the last member. Assigning Nothing here, or to any other String property, replaces
    ''' the "" default, so code that calls string methods on these values cannot assume they are
    ''' non-null.
    ''' </summary>
    Private _Ptc_Newmobile As String = ""
    Public Property Ptc_Newmobile() As String
        Get

            Return _Ptc_Newmobile

        End Get

        Set(ByVal Value As String)

            _Ptc_Newmobile = Value

        End Set

    End Property


End Class
