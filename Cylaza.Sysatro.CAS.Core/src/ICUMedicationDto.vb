' Holds one medication line: an item identifier and a Decimal quantity, plus the identifier, date
' and time members shared with the other record classes. Each value sits behind a plain read-write
' property, so values pass in and out unchanged. Nothing is validated and instances share no
' state.
Imports System
Public Class ICUMedicationDto

    Private _IP_NO As String
    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(ByVal Value As String)
            _IP_NO = Value
        End Set
    End Property
    Private _DO_CODE As String
    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal Value As String)
            _DO_CODE = Value
        End Set
    End Property
    Private _ICD_DATE As Date
    Public Property ICD_DATE() As Date
        Get
            Return _ICD_DATE
        End Get
        Set(ByVal Value As Date)
            _ICD_DATE = Value
        End Set
    End Property
    Private _ICD_TIME As Date
    Public Property ICD_TIME() As Date
        Get
            Return _ICD_TIME
        End Get
        Set(ByVal Value As Date)
            _ICD_TIME = Value
        End Set
    End Property
    ''' <summary>
    ''' ItemNo is text, so leading zeros survive: "007" is stored as "007" and does not become 7.
    ''' </summary>
    Private _ItemNo As String
    Public Property ItemNo() As String
        Get
            Return _ItemNo
        End Get
        Set(ByVal Value As String)
            _ItemNo = Value
        End Set
    End Property
    ''' <summary>
    ''' ItemQty is Decimal, so a quantity like 0.1 is stored exactly, and adding three of them gives
    ''' exactly 0.3. No range check stops zero or negative values, and an unset quantity reads as 0.
    ''' </summary>
    Private _ItemQty As Decimal
    Public Property ItemQty() As Decimal
        Get
            Return _ItemQty
        End Get
        Set(ByVal Value As Decimal)
            _ItemQty = Value
        End Set
    End Property
    Private _PT_NO As String
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal Value As String)
            _PT_NO = Value
        End Set
    End Property
    Private _US_CODE As String
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal Value As String)
            _US_CODE = Value
        End Set
    End Property
    ''' <summary>
    ''' Medication_SLNO is a string with no numeric ordering of its own, and duplicates are not
    ''' rejected here.
    ''' </summary>
    Private _Medication_SLNO As String
    Public Property Medication_SLNO() As String
        Get
            Return _Medication_SLNO
        End Get
        Set(ByVal Value As String)
            _Medication_SLNO = Value
        End Set
    End Property


End Class
