' Carries one collection receipt's values between layers as a property bag that inherits from DTO.
' It holds the receipt identity, the amounts split by payment mode, cheque, card and transfer
' details, and audit fields. It has no logic, so every property keeps whatever a caller assigns.
Imports System

Public NotInheritable Class CollectionDTO
    Inherits DTO

    Public Property RecieptSlno() As String
    Public Property RecieptNo() As String
    Public Property receiptDate() As DateTime
    Public Property CustomerCode() As String
    ''' <summary>
    ''' Amount is a whole-number Int64, unlike the Double payment-mode and adjustment fields below.
    ''' </summary>
    Public Property Amount() As Int64
    Public Property Cash() As Double
    Public Property Cheque() As Double
    Public Property DD() As Double
    Public Property CreditCard() As Double
    Public Property NEFTTransfer() As Double
    Public Property ChequeOrDdDate() As DateTime
    Public Property ChequeOrDdNo() As String
    Public Property AccountNo() As String
    Public Property Bank() As String
    Public Property CreditCardName() As String
    Public Property NeftDate() As DateTime
    Public Property NeftRefNo() As String
    Public Property NeftBank() As String
    Public Property HospitalBank() As String
    Public Property creditCardswipe_code() As String
    Public Property creditCardswipe_bank() As String
    Public Property FinYear() As String
    Public Property EditDate() As DateTime
    Public Property CounterCode() As String
    Public Property DiscountAuthority() As String
    Public Property DicountCategory() As String
    Public Property Bp_code() As String
    Public Property ins_Banktranstype() As String
    ''' <summary>
    ''' Only PatientAdvance and PatientNo have initializers; other strings start as Nothing and
    ''' DateTime properties as DateTime.MinValue.
    ''' </summary>
    Public Property PatientAdvance() As Boolean = False
    Public Property PatientNo() As String = ""
    Public Property Remarks() As String
    Public Property RefundRemarks() As String
    Public Property DisputAmount() As Double
    Public Property PendingAmt() As Double
    Public Property Discount() As Double

End Class
