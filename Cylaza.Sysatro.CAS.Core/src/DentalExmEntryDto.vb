' Holds one record's worth of values as plain read/write properties, with no logic between them: a
' caller fills an instance through the setters and later reads it back through the getters. Each
' property is backed by its own private field, so the properties share no state and can be set in
' any order. One serial number is held as a Long and every other value is free text. The
' properties are grouped by name prefix (LYM_, IO_, PS_, P_, PCC_ and others); the code treats
' each group no differently from the rest.
Imports System.Data.SqlClient

Public Class DentalExmEntryDto

    ''' <summary>
    ''' This is the only numeric field, so a new instance reports 0 here until it is assigned, and
    ''' code reading it cannot tell an explicit 0 from a value never set.
    ''' </summary>
    Private _GISlno As Long
    Public Property GISlno() As Long
        Get
            Return _GISlno
        End Get
        Set(value As Long)
            _GISlno = value
        End Set
    End Property

    ''' <summary>
    ''' The string fields start out as Nothing rather than an empty string, so a reader must handle
    ''' Nothing for any property that was never assigned.
    ''' </summary>
    Private _LYM_SYMM As String
    Public Property LYM_SYMM() As String
        Get
            Return _LYM_SYMM
        End Get
        Set(value As String)
            ' Setters store the value exactly as given, with no trimming, length limit or null
            ' check; the same holds for every property in the class, so any such rule has to be
            ' applied by the code that fills or saves the object.
            _LYM_SYMM = value
        End Set
    End Property

    Private _LYM_SWEL As String
    Public Property LYM_SWEL() As String
        Get
            Return _LYM_SWEL
        End Get
        Set(value As String)
            _LYM_SWEL = value
        End Set
    End Property

    Private _LYM_PAIN As String
    Public Property LYM_PAIN() As String
        Get
            Return _LYM_PAIN
        End Get
        Set(value As String)
            _LYM_PAIN = value
        End Set
    End Property

    Private _LYM_OTH As String
    Public Property LYM_OTH() As String
        Get
            Return _LYM_OTH
        End Get
        Set(value As String)
            _LYM_OTH = value
        End Set
    End Property

    ''' <summary>
    ''' The IO_ group has six string properties that follow the same backing-field pattern as the
    ''' LYM_ group above.
    ''' </summary>
    Private _IO_LIPS As String
    Public Property IO_LIPS() As String
        Get
            Return _IO_LIPS
        End Get
        Set(value As String)
            _IO_LIPS = value
        End Set
    End Property

    Private _IO_CHEEKS As String
    Public Property IO_CHEEKS() As String
        Get
            Return _IO_CHEEKS
        End Get
        Set(value As String)
            _IO_CHEEKS = value
        End Set
    End Property
    ''' <summary>
    ''' Callers refer to this property by its name exactly as spelled, so renaming it breaks every
    ''' caller that uses it.
    ''' </summary>
    Private _IO_TONQUE As String
    Public Property IO_TONQUE() As String
        Get
            Return _IO_TONQUE
        End Get
        Set(value As String)
            _IO_TONQUE = value
        End Set
    End Property

    Private _IO_PHARYNX As String
    Public Property IO_PHARYNX() As String
        Get
            Return _IO_PHARYNX
        End Get
        Set(value As String)
            _IO_PHARYNX = value
        End Set
    End Property

    Private _IO_FOM As String
    Public Property IO_FOM() As String
        Get
            Return _IO_FOM
        End Get
        Set(value As String)
            _IO_FOM = value
        End Set
    End Property

    Private _IO_OTHERS As String
    Public Property IO_OTHERS() As String
        Get
            Return _IO_OTHERS
        End Get
        Set(value As String)
            _IO_OTHERS = value
        End Set
    End Property

    ''' <summary>
    ''' GST_ENTRY stands alone rather than in a group, but it is stored the same way as the other
    ''' text properties.
    ''' </summary>
    Private _GST_ENTRY As String
    Public Property GST_ENTRY() As String
        Get
            Return _GST_ENTRY
        End Get
        Set(value As String)
            _GST_ENTRY = value
        End Set
    End Property

    ''' <summary>
    ''' The PS_ group has five string properties, each independent of the others.
    ''' </summary>
    Private _PS_COLOR As String
    Public Property PS_COLOR() As String
        Get
            Return _PS_COLOR
        End Get
        Set(value As String)
            _PS_COLOR = value
        End Set
    End Property

    Private _PS_MARGINS As String
    Public Property PS_MARGINS() As String
        Get
            Return _PS_MARGINS
        End Get
        Set(value As String)
            _PS_MARGINS = value
        End Set
    End Property

    Private _PS_PAPILLAE As String
    Public Property PS_PAPILLAE() As String
        Get
            Return _PS_PAPILLAE
        End Get
        Set(value As String)
            _PS_PAPILLAE = value
        End Set
    End Property

    Private _PS_CONSISTANCY As String
    Public Property PS_CONSISTANCY() As String
        Get
            Return _PS_CONSISTANCY
        End Get
        Set(value As String)
            _PS_CONSISTANCY = value
        End Set
    End Property


    Private _PS_ARCHI As String
    Public Property PS_ARCHI() As String
        Get
            Return _PS_ARCHI
        End Get
        Set(value As String)
            _PS_ARCHI = value
        End Set
    End Property


    Private _P_BLEEDING As String
    Public Property P_BLEEDING() As String
        Get
            Return _P_BLEEDING
        End Get
        Set(value As String)
            _P_BLEEDING = value
        End Set
    End Property
    ''' <summary>
    ''' Like its neighbours, this property accepts any text, so nothing ties its value to P_BLEEDING
    ''' or P_POCKETING.
    ''' </summary>
    Private _P_SUPRESSION As String
    Public Property P_SUPRESSION() As String
        Get
            Return _P_SUPRESSION
        End Get
        Set(value As String)
            _P_SUPRESSION = value
        End Set
    End Property
    Private _P_POCKETING As String
    Public Property P_POCKETING() As String
        Get
            Return _P_POCKETING
        End Get
        Set(value As String)
            _P_POCKETING = value
        End Set
    End Property

    ''' <summary>
    ''' The two PCC_ properties are separate fields, so setting one never changes the other.
    ''' </summary>
    Private _PCC_EXAMMINATION As String
    Public Property PCC_EXAMMINATION() As String
        Get
            Return _PCC_EXAMMINATION
        End Get
        Set(value As String)
            _PCC_EXAMMINATION = value
        End Set
    End Property

    Private _PCC_PREVEXAMINREMARKS As String
    Public Property PCC_PREVEXAMINREMARKS() As String
        Get
            Return _PCC_PREVEXAMINREMARKS
        End Get
        Set(value As String)
            _PCC_PREVEXAMINREMARKS = value
        End Set
    End Property

    ''' <summary>
    ''' RH_CODE is kept as text, so whatever string is assigned is returned unchanged, with no
    ''' parsing or format check.
    ''' </summary>
    Private _RH_CODE As String
    Public Property RH_CODE() As String
        Get
            Return _RH_CODE
        End Get
        Set(value As String)
            _RH_CODE = value
        End Set
    End Property

End Class
