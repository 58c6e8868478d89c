''' <summary>
''' Carries one petty cash record, derived from DTO, as plain properties: type, description, serial
''' number, cancel flag, number, date, user code, an amount and further codes. Every string field
''' starts as "" rather than Nothing, so a new instance can be concatenated or trimmed without null
''' checks. PCN_AMOUNT starts at 0.0 and PCD_DATE at Date.MinValue. Setters store values exactly as
''' given, so formatting, validation and any link between fields belong to the calling code.
''' </summary>
Public Class OPPettyCashDto
    Inherits DTO
    Private _PCC_TYPE As String = ""
    Public Property PCC_TYPE() As String
        Get
            Return _PCC_TYPE
        End Get
        Set(ByVal value As String)
            _PCC_TYPE = value
        End Set
    End Property

    Private _DoCode As String = ""
    Public Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(ByVal value As String)
            _DoCode = value
        End Set
    End Property

    ''' <summary>
    ''' Held as a Double with no sign or range check, so a negative or zero amount is stored as
    ''' given.
    ''' </summary>
    Private _PCN_AMOUNT As Double = 0.0
    Public Property PCN_AMOUNT() As Double
        Get
            Return _PCN_AMOUNT
        End Get
        Set(ByVal value As Double)
            _PCN_AMOUNT = value
        End Set
    End Property

    Private _PCC_DESC As String = ""
    Public Property PCC_DESC() As String
        Get
            Return _PCC_DESC
        End Get
        Set(ByVal value As String)
            _PCC_DESC = value
        End Set
    End Property

    Private _PCC_SLNO As String = ""
    Public Property PCC_SLNO() As String
        Get
            Return _PCC_SLNO
        End Get
        Set(ByVal value As String)
            _PCC_SLNO = value
        End Set
    End Property

    ''' <summary>
    ''' The cancel flag is free text starting at "". This class defines no allowed values, so any
    ''' convention such as a single letter lives with the code that reads it.
    ''' </summary>
    Private _PCC_CANCEL As String = ""
    Public Property PCC_CANCEL() As String
        Get
            Return _PCC_CANCEL
        End Get
        Set(ByVal value As String)
            _PCC_CANCEL = value
        End Set
    End Property

    Private _PC_NO As String = ""
    Public Property PC_NO() As String
        Get
            Return _PC_NO
        End Get
        Set(ByVal value As String)
            _PC_NO = value
        End Set
    End Property

    ''' <summary>
    ''' No initializer, so an unassigned date reads as Date.MinValue, which a caller can test to
    ''' tell a missing date from a real one.
    ''' </summary>
    Private _PCD_DATE As Date
    Public Property PCD_DATE() As Date
        Get
            Return _PCD_DATE
        End Get
        Set(ByVal value As Date)
            _PCD_DATE = value
        End Set
    End Property

    Private _US_CODE As String = ""
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property

    Private _CN_CODE As String = ""
    Public Property CN_CODE() As String
        Get
            Return _CN_CODE
        End Get
        Set(ByVal value As String)
            _CN_CODE = value
        End Set
    End Property

    Private _PCC_MHCODE As String = ""
    Public Property PCC_MHCODE() As String
        Get
            Return _PCC_MHCODE
        End Get
        Set(ByVal value As String)
            _PCC_MHCODE = value
        End Set
    End Property
End Class
