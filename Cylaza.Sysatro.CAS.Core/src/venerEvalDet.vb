''' <summary>
''' Holds one entry of reference, code, score and date values with no logic. Each property stores
''' and returns its backing field, and no value is checked or derived. The class does not require
''' VED_FDATE to come before VED_TDATE. No field has an initializer, so strings start as Nothing,
''' the Decimal and Integer fields start at 0, and the dates start at Date.MinValue.
''' </summary>
Public Class venerEvalDet

    ''' <summary>
    ''' Declaring a field with Dim inside a class makes it Private, like the fields declared with
    ''' Private below. _VEN_SLNO is an Integer while SLNO is a String, so the two values are kept
    ''' apart and never converted into each other here.
    ''' </summary>
    Dim _VEN_SLNO As Integer
    Private _VEC_REFNO As String
    Private _VED_REFDATE As Date
    Private _VEC_SU_CODE As String
    Private _VEC_SUPPCODE As String
    Private _VEC_BILLNO As String
    Private _VEC_POREF As String
    ''' <summary>
    ''' VEN_PLACEMENT is a String despite its VEN prefix, while VEC_PRICE, VEC_PORDUCT and
    ''' VEC_FLEXIBLITY are Decimal. The prefix therefore does not reveal the type, so check each
    ''' declaration before doing arithmetic on a field.
    ''' </summary>
    Private _VEN_PLACEMENT As String
    Private _VEC_PRICE As Decimal
    Private _VEC_PORDUCT As Decimal
    Private _VEC_FLEXIBLITY As Decimal
    Private _VED_TDATE As Date
    Private _VED_FDATE As Date
    Private _ST_CODE As String
    Private _SLNO As String
    Private _US_CODE As String
    ''' <summary>
    ''' VEC_CRPERIOD is a String, so a period value must be parsed before it can be compared or
    ''' added to a date.
    ''' </summary>
    Private _VEC_CRPERIOD As String
    ''' <summary>
    ''' VEC_SERVICE is an Integer, so fractional values cannot be kept. Assigning a Double rounds
    ''' halves to the even integer, so 2.5 is stored as 2 and 3.5 as 4.
    ''' </summary>
    Private _VEC_SERVICE As Integer
    Private _VED_DELIVERYDATE As Date
    Private _VEC_MHCODE As String

    Public Property VEN_SLNO() As Integer
        Get
            Return _VEN_SLNO
        End Get
        Set(ByVal value As Integer)
            _VEN_SLNO = value
        End Set
    End Property
    Public Property VEC_REFNO() As String
        Get
            Return _VEC_REFNO
        End Get
        Set(ByVal value As String)
            _VEC_REFNO = value
        End Set
    End Property
    Public Property VED_REFDATE() As Date
        Get
            Return _VED_REFDATE
        End Get
        Set(ByVal value As Date)
            _VED_REFDATE = value
        End Set
    End Property

    Public Property VEC_SU_CODE() As String
        Get
            Return _VEC_SU_CODE
        End Get
        Set(ByVal value As String)
            _VEC_SU_CODE = value
        End Set
    End Property

    Public Property VEC_SUPPCODE() As String
        Get
            Return _VEC_SUPPCODE
        End Get
        Set(ByVal value As String)
            _VEC_SUPPCODE = value
        End Set
    End Property

    Public Property VEC_BILLNO() As String
        Get
            Return _VEC_BILLNO
        End Get
        Set(ByVal value As String)
            _VEC_BILLNO = value
        End Set
    End Property

    Public Property VEC_POREF() As String
        Get
            Return _VEC_POREF
        End Get
        Set(ByVal value As String)
            _VEC_POREF = value
        End Set
    End Property

    Public Property VEN_PLACEMENT() As String
        Get
            Return _VEN_PLACEMENT
        End Get
        Set(ByVal value As String)
            _VEN_PLACEMENT = value
        End Set
    End Property

    Public Property VEC_PRICE() As Decimal
        Get
            Return _VEC_PRICE
        End Get
        Set(ByVal value As Decimal)
            _VEC_PRICE = value
        End Set
    End Property
    Public Property VEC_PORDUCT() As Decimal
        Get
            Return _VEC_PORDUCT
        End Get
        Set(ByVal value As Decimal)
            _VEC_PORDUCT = value
        End Set
    End Property
    Public Property VEC_FLEXIBLITY() As Decimal
        Get
            Return _VEC_FLEXIBLITY
        End Get
        Set(ByVal value As Decimal)
            _VEC_FLEXIBLITY = value
        End Set
    End Property
    Public Property VED_TDATE() As Date
        Get
            Return _VED_TDATE
        End Get
        Set(ByVal value As Date)
            _VED_TDATE = value
        End Set
    End Property
    Public Property VED_FDATE() As Date
        Get
            Return _VED_FDATE
        End Get
        Set(ByVal value As Date)
            _VED_FDATE = value
        End Set
    End Property
    Public Property ST_CODE() As String
        Get
            Return _ST_CODE
        End Get
        Set(ByVal value As String)
            _ST_CODE = value
        End Set
    End Property
    Public Property SLNO() As String
        Get
            Return _SLNO
        End Get
        Set(ByVal value As String)
            _SLNO = value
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
    Public Property VEC_CRPERIOD() As String
        Get
            Return _VEC_CRPERIOD
        End Get
        Set(ByVal value As String)
            _VEC_CRPERIOD = value
        End Set
    End Property
    Public Property VEC_SERVICE() As Integer
        Get
            Return _VEC_SERVICE
        End Get
        Set(ByVal value As Integer)
            _VEC_SERVICE = value
        End Set
    End Property
    Public Property VED_DELIVERYDATE() As Date
        Get
            Return _VED_DELIVERYDATE
        End Get
        Set(ByVal value As Date)
            _VED_DELIVERYDATE = value
        End Set
    End Property
    Public Property VEC_MHCODE() As String
        Get
            Return _VEC_MHCODE
        End Get
        Set(ByVal value As String)
            _VEC_MHCODE = value
        End Set
    End Property

End Class
