''' <summary>
''' Holds seven values that can each be set on their own, six strings and one Date, behind
''' read-write properties that only store and return their backing fields. Nothing is computed or
''' validated, so instances can be filled in any order, and every value reads back exactly as it was
''' last set.
''' </summary>
Public Class MRDAdvancdeBookChartDto
    ''' <summary>
    ''' Each string field starts as an empty string, so a property that is never set reads as ""
    ''' rather than Nothing; assigning Nothing replaces that default.
    ''' </summary>
    Private _DoCode As String = ""
    Private _CSCode As String = ""
    Private _DonToken As String = ""
    ''' <summary>
    ''' This field has no initializer, so PTDDate holds the Date default, DateTime.MinValue, until a
    ''' caller assigns it.
    ''' </summary>
    Private _PTDDate As Date
    Private _PTNO As String = ""
    Private _TakenBy As String = ""
    Private _Remarks As String = ""

    Public Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(ByVal value As String)
            _DoCode = value
        End Set
    End Property
    Public Property CSCode() As String
        Get
            Return _CSCode
        End Get
        Set(ByVal value As String)
            _CSCode = value
        End Set
    End Property
    Public Property DonToken() As String
        Get
            Return _DonToken
        End Get
        Set(ByVal value As String)
            _DonToken = value
        End Set
    End Property
    Public Property PTDDate() As Date
        Get
            Return _PTDDate
        End Get
        Set(ByVal value As Date)
            _PTDDate = value
        End Set
    End Property
    Public Property PTNO() As String
        Get
            Return _PTNO
        End Get
        Set(ByVal value As String)
            _PTNO = value
        End Set
    End Property
    Public Property TakenBy() As String
        Get
            Return _TakenBy
        End Get
        Set(ByVal value As String)
            _TakenBy = value
        End Set
    End Property
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property

End Class
