''' <summary>
''' Holds one detail row as plain fields with pass-through properties and no validation. It shares
''' the DPN_SLNO Integer with DisbeticPassport, so the two can be matched. It offers both a Date
''' slot and a text slot for a value, and callers decide which one to fill.
''' </summary>
Public Class DisbeticPassportDetails

    Private _DDN_SLNO As Integer
    Public Property DDN_SLNO() As Integer
        Get
            Return _DDN_SLNO
        End Get
        Set(ByVal value As Integer)
            _DDN_SLNO = value
        End Set
    End Property

    Private _DPN_SLNO As Integer
    Public Property DPN_SLNO() As Integer
        Get
            Return _DPN_SLNO
        End Get
        Set(ByVal value As Integer)
            _DPN_SLNO = value
        End Set
    End Property

    ''' <summary>
    ''' VSC_SLNO is a String, unlike the two Integer serial numbers above, so it compares as text
    ''' and defaults to an empty string.
    ''' </summary>
    Private _VSC_SLNO As String = ""
    Public Property VSC_SLNO() As String
        Get
            Return _VSC_SLNO
        End Get
        Set(ByVal value As String)
            _VSC_SLNO = value
        End Set
    End Property

    Private _DO_CODE As String = ""
    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal value As String)
            _DO_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to Date.MinValue, so an unset date cannot be told apart from an explicit 1 January
    ''' 0001.
    ''' </summary>
    Private _DDD_DATEVALUE As Date
    Public Property DDD_DATEVALUE() As Date
        Get
            Return _DDD_DATEVALUE
        End Get
        Set(ByVal value As Date)
            _DDD_DATEVALUE = value
        End Set
    End Property

    Private _DDC_TEXTVALUE As String = ""
    Public Property DDC_TEXTVALUE() As String
        Get
            Return _DDC_TEXTVALUE
        End Get
        Set(ByVal value As String)
            _DDC_TEXTVALUE = value
        End Set
    End Property

    Private _PT_NO As String = ""
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property

End Class
