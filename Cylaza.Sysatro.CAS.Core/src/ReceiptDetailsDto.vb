' Carries one receipt record between layers as auto-implemented properties extending DTO, with no
' logic, validation or required order of calls.
Imports System

Public NotInheritable Class ReceiptDetailsDto
    Inherits DTO

    Public Property RecieptSlno() As String
    Public Property Modules() As String
    ''' <summary>
    ''' The brackets let Order serve as a property name.
    ''' </summary>
    Public Property [Order]() As Int64
    Public Property ReciepNo() As String
    ''' <summary>
    ''' An unset DateTime property holds DateTime.MinValue rather than Nothing, so check for that
    ''' value to detect a missing date.
    ''' </summary>
    Public Property RecieptDate() As DateTime
    Public Property BillSLNO() As String
    Public Property CounterCode() As String
    ''' <summary>
    ''' Amounts are Double, so 0.1 + 0.2 gives 0.30000000000000004; round before comparing or
    ''' totalling.
    ''' </summary>
    Public Property NetAmount() As Double
    ''' <summary>
    ''' An unset Double amount defaults to 0, so a discount that was never set looks the same as a
    ''' zero discount.
    ''' </summary>
    Public Property Discount() As Double
    Public Property WriteOff() As Double
    Public Property RejectedAmount() As Double
    Public Property ExtraAmount() As Double
    Public Property TDSAmount() As Double
    Public Property TDSPerc() As Double
    ''' <summary>
    ''' An unset String property is Nothing, not an empty string, so callers should check for both
    ''' before use.
    ''' </summary>
    Public Property PatientNo() As String
    Public Property IPNo() As String
    Public Property PatientName() As String
    Public Property CancelStatus() As String
    Public Property BillNo() As String
    Public Property BillDate() As DateTime
    Public Property EnterDate() As DateTime
    Public Property Remarks() As String
    Public Property ClaimNo() As String
    Public Property Editdate() As DateTime
    Public Property Oucode() As String
    Public Property PtNo() As String

End Class
