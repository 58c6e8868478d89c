' Holds limit-related values for one record: text codes, a from/to date pair, two Decimal amounts
' and a status string. The properties only read and write their backing fields. No field is
' initialized, so the Strings start as Nothing, the Dates as Date.MinValue and the Decimals as 0.
Option Strict On
Public Class CreditLimitDto

    Private _PT_NO As String
    Public Property PT_NO As String
        Get
            Return Me._PT_NO
        End Get
        Set(value As String)
            Me._PT_NO = value
        End Set
    End Property

    Private _CU_CODE As String
    Public Property CU_CODE As String
        Get
            Return Me._CU_CODE
        End Get
        Set(value As String)
            Me._CU_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' FROM_DATE and TO_DATE are stored independently, and nothing keeps FROM_DATE before TO_DATE.
    ''' </summary>
    Private _FROM_DATE As Date
    Public Property FROM_DATE As Date
        Get
            Return Me._FROM_DATE
        End Get
        Set(value As Date)
            Me._FROM_DATE = value
        End Set
    End Property

    Private _TO_DATE As Date
    Public Property TO_DATE As Date
        Get
            Return Me._TO_DATE
        End Get
        Set(value As Date)
            Me._TO_DATE = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal holds base-10 values exactly, so 1000.10 minus 0.10 gives exactly 1000.00. Nothing
    ''' here compares CREDIT_GIVEN against CREDIT_LIMIT, and either one may be negative.
    ''' </summary>
    Private _CREDIT_LIMIT As Decimal
    Public Property CREDIT_LIMIT As Decimal
        Get
            Return Me._CREDIT_LIMIT
        End Get
        Set(value As Decimal)
            Me._CREDIT_LIMIT = value
        End Set
    End Property

    Private _CREDIT_GIVEN As Decimal
    Public Property CREDIT_GIVEN As Decimal
        Get
            Return Me._CREDIT_GIVEN
        End Get
        Set(value As Decimal)
            Me._CREDIT_GIVEN = value
        End Set
    End Property

    Private _CREDIT_STATUS As String
    Public Property CREDIT_STATUS As String
        Get
            Return Me._CREDIT_STATUS
        End Get
        Set(value As String)
            Me._CREDIT_STATUS = value
        End Set
    End Property

    Private _MH_CODE As String
    Public Property MH_CODE As String
        Get
            Return Me._MH_CODE
        End Get
        Set(value As String)
            Me._MH_CODE = value
        End Set
    End Property

    Private _US_CODE As String
    Public Property US_CODE As String
        Get
            Return Me._US_CODE
        End Get
        Set(value As String)
            Me._US_CODE = value
        End Set
    End Property


End Class
