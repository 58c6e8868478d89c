''' <summary>
''' Carries a missing chart record.
''' </summary>
Public Class MRDMissingChartDto
    Inherits DTO
    ''' <summary>
    ''' Each string field starts as "", so a new record's getters return empty strings rather than
    ''' Nothing. The setters store whatever they are given, including Nothing, so that guarantee
    ''' lasts only until a field is assigned.
    ''' </summary>
    Private _PTNO As String = ""
    Private _USCODE As String = ""
    Private _CHCMHCODE As String = ""
    ''' <summary>
    ''' Defaults to Date.MinValue if never assigned.
    ''' </summary>
    Private _CHDOUT As Date
    Private _VSCSLNO As String = ""
    Private _CHCTYPE As String = ""
    Private _DOCODE As String = ""
    ''' <summary>
    ''' RSCODE and RSDESC are set independently. Nothing here checks that the description matches
    ''' the code, so both must be assigned together.
    ''' </summary>
    Private _RSCODE As String = ""
    Private _RSDESC As String = ""
 

    ''' <summary>
    ''' PTNO and every other property here pass values straight to their backing fields, with no
    ''' trimming, validation or change notice. Any format or length rules must be applied by the
    ''' code that fills or reads the record.
    ''' </summary>
    Public Property PTNO() As String
        Get
            Return _PTNO
        End Get
        Set(ByVal value As String)
            _PTNO = value
        End Set
    End Property


    Public Property USCODE() As String
        Get
            Return _USCODE
        End Get
        Set(ByVal value As String)
            _USCODE = value
        End Set
    End Property
    Public Property CHCMHCODE() As String
        Get
            Return _CHCMHCODE
        End Get
        Set(ByVal value As String)
            _CHCMHCODE = value
        End Set
    End Property
    ''' <summary>
    ''' Date is a value type, so assigning Nothing to CHDOUT also stores Date.MinValue. A cleared
    ''' date therefore cannot be told apart from one that was never set.
    ''' </summary>
    Public Property CHDOUT() As Date
        Get
            Return _CHDOUT
        End Get
        Set(ByVal value As Date)
            _CHDOUT = value
        End Set
    End Property
    Public Property VSCSLNO() As String
        Get
            Return _VSCSLNO
        End Get
        Set(ByVal value As String)
            _VSCSLNO = value
        End Set
    End Property
    Public Property CHCTYPE() As String
        Get
            Return _CHCTYPE
        End Get
        Set(ByVal value As String)
            _CHCTYPE = value
        End Set
    End Property
    Public Property DOCODE() As String
        Get
            Return _DOCODE
        End Get
        Set(ByVal value As String)
            _DOCODE = value
        End Set
    End Property
    Public Property RSCODE() As String
        Get
            Return _RSCODE
        End Get
        Set(ByVal value As String)
            _RSCODE = value
        End Set
    End Property

    ''' <summary>
    ''' Setting RSDESC leaves RSCODE as it was, so after reassigning one the pair can disagree until
    ''' the other is set too.
    ''' </summary>
    Public Property RSDESC() As String
        Get
            Return _RSDESC
        End Get
        Set(ByVal value As String)
            _RSDESC = value
        End Set
    End Property

End Class
