''' <summary>
''' Carries one rate-editing entry: expiry date, purchase and MRP types and rates, original MRP, tax
''' code, document number, date, type and serial, and a PrevValue/CurrValue string pair. Every
''' property passes its value through unchanged, with no validation or derived fields.
''' </summary>
Public Class OutletRateEditingDto
   
    Public Property ExpDate() As DateTime
        Get
            Return _ExpDate
        End Get
        Set(ByVal value As DateTime)
            _ExpDate = value
        End Set
    End Property
    ''' <summary>
    ''' Dim at class level is a private field. With no initializer it reads DateTime.MinValue until
    ''' set.
    ''' </summary>
    Dim _ExpDate As DateTime
   
    Public Property PurType() As Char
        Get
            Return _PurType
        End Get
        Set(ByVal value As Char)
            _PurType = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing assigned to a Char gives ChrW(0), and assigned to a Double gives 0. These
    ''' initializers therefore equal the type defaults, and an unset value cannot be told from an
    ''' explicit ChrW(0) or 0.
    ''' </summary>
    Private _PurType As Char = Nothing

    Public Property PurRate() As Double
        Get
            Return _PurRate
        End Get
        Set(ByVal value As Double)
            _PurRate = value
        End Set
    End Property
    Private _PurRate As Double = Nothing

   
    Public Property MrpType() As Char
        Get
            Return _MrpType
        End Get
        Set(ByVal value As Char)
            _MrpType = value
        End Set
    End Property
    Private _MrpType As Char = Nothing
   
    Public Property Mrp() As Double
        Get
            Return _Mrp
        End Get
        Set(ByVal value As Double)
            _Mrp = value
        End Set
    End Property
    Private _Mrp As Double = Nothing
   
    Public Property OriginalMrp() As Double
        Get
            Return _OriginalMrp
        End Get
        Set(ByVal value As Double)
            _OriginalMrp = value
        End Set
    End Property
    Private _OriginalMrp As Double = Nothing

  
    Public Property TaxCode() As String
        Get
            Return _TaxCode
        End Get
        Set(ByVal value As String)
            _TaxCode = value
        End Set
    End Property
    Private _TaxCode As String = ""

    
    Public Property ItemDocNo() As String
        Get
            Return _ItemDocNo
        End Get
        Set(ByVal value As String)
            _ItemDocNo = value
        End Set
    End Property
    Private _ItemDocNo As String = ""
   
    ''' <summary>
    ''' DocDate is a String here, unlike ExpDate, so no parsing or validation happens and its format
    ''' is whatever the caller supplies. It starts as "".
    ''' </summary>
    Public Property DocDate() As String
        Get
            Return _DocDate
        End Get
        Set(ByVal value As String)
            _DocDate = value
        End Set
    End Property
    Private _DocDate As String = ""
  
    Public Property DocType() As Char
        Get
            Return _DocType
        End Get
        Set(ByVal value As Char)
            _DocType = value
        End Set
    End Property
    Private _DocType As Char = Nothing
   
    Public Property SlNo() As String
        Get
            Return _SlNo
        End Get
        Set(ByVal value As String)
            _SlNo = value
        End Set
    End Property
    Private _SlNo As String = ""
   
    ''' <summary>
    ''' PrevValue and CurrValue are Strings, so numeric rates must be formatted into them and parsed
    ''' back by callers. Both start as "", and nothing here compares them or keeps them in step with
    ''' PurRate or Mrp.
    ''' </summary>
    Public Property PrevValue() As String
        Get
            Return _PrevValue
        End Get
        Set(ByVal value As String)
            _PrevValue = value
        End Set
    End Property
    Private _PrevValue As String = ""
   
    Public Property CurrValue() As String
        Get
            Return _CurrValue
        End Get
        Set(ByVal value As String)
            _CurrValue = value
        End Set
    End Property
    Private _CurrValue As String = ""
End Class
