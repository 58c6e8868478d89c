' Holds one package record on top of the DTO base: three string codes initialized to "", a start
' date, an Integer duration, an end date and three Double amounts. The properties only store
' values. Nothing computes EndDate from StartDate and Duration, so a caller that changes Duration
' must set EndDate itself.
Option Strict On

Public Class PatientPackageDto
    Inherits DTO

    Private _Ipno As String = ""
    Public Property Ipno() As String
        Get
            Return _Ipno
        End Get
        Set(value As String)
            _Ipno = value
        End Set
    End Property

    Private _Ptno As String = ""
    Public Property Ptno() As String
        Get
            Return _Ptno
        End Get
        Set(value As String)
            _Ptno = value
        End Set
    End Property

    Private _Pkcode As String = ""
    Public Property Pkcode() As String
        Get
            Return _Pkcode
        End Get
        Set(value As String)
            _Pkcode = value
        End Set
    End Property

    Private _StartDate As Date
    Public Property StartDate() As Date
        Get
            Return _StartDate
        End Get
        Set(value As Date)
            _StartDate = value
        End Set
    End Property

    Private _Duration As Integer
    Public Property Duration() As Integer
        Get
            Return _Duration
        End Get
        Set(value As Integer)
            _Duration = value
        End Set
    End Property

    Private _PknAmount As Double
    Public Property PknAmount() As Double
        Get
            Return _PknAmount
        End Get
        Set(value As Double)
            _PknAmount = value
        End Set
    End Property

    Private _EndDate As Date
    Public Property EndDate() As Date
        Get
            Return _EndDate
        End Get
        Set(value As Date)
            _EndDate = value
        End Set
    End Property

    Private _ActPknAmount As Double
    Public Property ActPknAmount() As Double
        Get
            Return _ActPknAmount
        End Get
        Set(value As Double)
            _ActPknAmount = value
        End Set
    End Property

    ''' <summary>
    ''' DiscountPer is stored exactly as given, and nothing relates it to PknAmount or ActPknAmount.
    ''' This class does not fix its scale, so ten percent could be passed as 0.1 or as 10.
    ''' </summary>
    Private _DiscountPer As Double
    Public Property DiscountPer() As Double
        Get
            Return _DiscountPer
        End Get
        Set(value As Double)
            _DiscountPer = value
        End Set
    End Property

End Class
