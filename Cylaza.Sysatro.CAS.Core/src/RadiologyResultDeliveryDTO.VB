Public Class RadiologyResultDeliveryDTO

    ''' <summary>
    ''' Bill Billing sl no.
    ''' </summary>
    Private _BmcSlno As String
    ''' <summary>
    ''' Bill Count no. 
    ''' </summary>
    Private _BmcCnt As String


    Private _ApplayAllBills As Char = "N"
    Private _AllFilimDetails As Char = "N"

    Private _PtNo As String
    Private _UsCode As String
    Private _PdCode As String
    Private _DeliverdTo As String

    Private _FilmCode As String = ""

    Public Property BmcSlno As String
        Get
            Return _BmcSlno
        End Get
        Set(value As String)
            _BmcSlno = value
        End Set
    End Property

    Public Property BmcCnt As String
        Get
            Return _BmcCnt
        End Get
        Set(value As String)
            _BmcCnt = value
        End Set
    End Property

    Public Property ApplayAllBills As Char
        Get
            Return _ApplayAllBills
        End Get
        Set(value As Char)
            _ApplayAllBills = value
        End Set
    End Property

    Public Property AllFilimDetails As Char
        Get
            Return _AllFilimDetails
        End Get
        Set(value As Char)
            _AllFilimDetails = value
        End Set
    End Property

    Public Property PtNo As String
        Get
            Return _PtNo
        End Get
        Set(value As String)
            _PtNo = value
        End Set
    End Property

    Public Property UsCode As String
        Get
            Return _UsCode
        End Get
        Set(value As String)
            _UsCode = value
        End Set
    End Property

    Public Property PdCode As String
        Get
            Return _PdCode
        End Get
        Set(value As String)
            _PdCode = value
        End Set
    End Property

    Public Property DeliverdTo As String
        Get
            Return _DeliverdTo
        End Get
        Set(value As String)
            _DeliverdTo = value
        End Set
    End Property

    Public Property FilmCode As String
        Get
            Return _FilmCode
        End Get
        Set(value As String)
            _FilmCode = value
        End Set
    End Property

End Class
