''' <summary>
''' Holds the values of one department issue and inherits from DTO. No property has an initializer,
''' so Strings start as Nothing, numeric properties as zero and Dates as Date.MinValue until a
''' caller sets them.
''' </summary>
Public Class DepartmentIssueDto
    Inherits DTO
    Public Property IMC_OUCODE As String
    Public Property IM_NO As String
    Public Property IMN_AMOUNT As Double
    Public Property Ou_COde As String
    Public Property IMC_TYPE As String
    Public Property IMC_FINYEAR As Integer
    Public Property ITC_BATCHNO As String
    Public Property IDN_QTY As Integer
    Public Property IDN_LOOSE As Integer
    Public Property ITN_PRATE As Double
    Public Property IDN_AMOUNT As Double
    Public Property ITD_EXPDATE As Date
    Public Property ITC_PURTYPE As String
    ''' <summary>
    ''' OUC_STOCK and IDN_QOH are Doubles here, whereas DamageItemDto keeps OUC_STOCK and DAN_QOH as
    ''' Strings.
    ''' </summary>
    Public Property OUC_STOCK As Double
    Public Property ITC_DOCNO As String
    Public Property ITD_DOCDT As Date
    Public Property ITC_DOCTYPE As String
    Public Property IT_CODE As String
    Public Property ITN_MRP As Double
    Public Property ITN_ACTMRP As Double
    Public Property ITC_MRPTYPE As String
    Public Property ITN_STRIP As Integer
    Public Property MCC_STOCKABLE As String
    Public Property MCC_BATCHRQD As String
    Public Property IDN_QOH As Double
    Public Property SU_CODE As String
    Public Property ITN_PACK As Double
    Public Property TX_CODE As String
    Public Property TXN_SLAPER As Double
    Public Property ITN_ORIGINALMRP As Double
    Public Property ITC_SLNO As String
    ''' <summary>
    ''' IssueDate has no default, so an unset value reads as Date.MinValue (1/1/0001) rather than
    ''' today's date.
    ''' </summary>
    Public Property IssueDate As Date
    Public Property Imc_Slno As String

End Class
