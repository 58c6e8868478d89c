''' <summary>
''' Holds a bill header in public fields with a list of line details, plus a separate collection
''' header with per-bill amounts. Line detail values are all Strings and must be parsed by the
''' consumer.
''' </summary>
Public Class DietaryBillingDto
    Inherits DTO
    Public CMC_CACR As String
    Public CU_CODE As String
    Public PT_NO As String
    Public CMC_NAME As String
    Public EM_CODE As String
    Public ST_CODE As String
    Public CMC_CANCEL As String
    Public US_CODE As String
    Public IP_NO As String
    Public CMC_SLNO As String
    Public CM_NO As String
    Public CMD_DATE As DateTime
    Public CMN_GROSS As Decimal
    Public CMN_DISCOUNT As Decimal
    Public CMN_NETAMT As Decimal
    Public CMC_TYPE As String
    Public SC_CODE As String
    Public OU_CODE As String
    Public CMC_MHCODE As String
    Public CMC_FINYEAR As String

    ''' <summary>
    ''' The list is created with the instance, so it is never Nothing unless a setter assigns
    ''' Nothing. The setter keeps the caller's list reference, and later changes are shared.
    ''' </summary>
    Private _dietbillingdt As New List(Of DietaryBillingDetlDto)
    Public Property dietbillingdt() As List(Of DietaryBillingDetlDto)
        Get
            Return _dietbillingdt
        End Get
        Set(ByVal value As List(Of DietaryBillingDetlDto))
            _dietbillingdt = value
        End Set
    End Property
End Class
''' <summary>
''' Quantity, rate and discount values are Strings, not numbers. Nothing checks that they parse, or
''' that they agree with the header's gross, discount and net amounts.
''' </summary>
Public Class DietaryBillingDetlDto
    Public FI_CODE As String
    Public CDN_QTY As String
    Public CDN_RATE As String
    Public CDN_DISPER As String
    Public CDN_DISAMT As String
    Public CDC_CANCEL As String
    Public CMC_SLNO As String
    Public DB_SLNO As String
    Public DBN_ORDER As String
    Public OU_CODE As String
    Public CDC_MHCODE As String
End Class
''' <summary>
''' Nothing here keeps PRN_AMOUNT equal to the sum of the detail PRN_AMOUNT values. For example,
''' details of 100 and 50 beside a header of 120 are accepted as they are.
''' </summary>
Public Class DietaryCrBillCollectionDto
    Inherits DTO
    Public PRC_TYPE As String
    Public CU_CODE As String
    Public PT_NO As String
    Public PRN_AMOUNT As Decimal
    Public OU_CODE As String
    Public FINYEAR As String
    Private _dietbillingdt As New List(Of DietaryCrBillCollectionDetlDto)
    Public Property dietbillingdt() As List(Of DietaryCrBillCollectionDetlDto)
        Get
            Return _dietbillingdt
        End Get
        Set(ByVal value As List(Of DietaryCrBillCollectionDetlDto))
            _dietbillingdt = value
        End Set
    End Property
End Class
''' <summary>
''' CMC_SLNO matches the field of the same name in the bill header. Uninitialized fields read as
''' Nothing, and Decimal fields read as 0.
''' </summary>
Public Class DietaryCrBillCollectionDetlDto
    Public CMC_SLNO As String
    Public PRN_AMOUNT As Decimal
End Class
