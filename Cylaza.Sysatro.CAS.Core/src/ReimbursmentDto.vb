' Records one reimbursement through its stages: receipt, check, acknowledgement and return each
' pair a date with the user code that handled it, alongside due date, paid amount and status
' strings. Option Strict On rejects implicit narrowing, so values assigned to rei_payedamt or the
' date fields must already have the right type.
Option Strict On
Imports System
Public NotInheritable Class ReimbursmentDto

    Public Property Reimbursmentslno() As String
    Public Property rei_no() As String
    Public Property rei_ptno() As String
    Public Property rei_ipno() As String
    Public Property rei_billtype() As String
    Public Property rei_moduleslno() As String
    Public Property rei_Date() As DateTime
    Public Property rei_Recvdate() As DateTime
    Public Property rei_Recvuscode() As String
    Public Property rei_chkdate() As DateTime
    Public Property rei_chkuscode() As String
    Public Property rei_ackdate() As DateTime
    Public Property rei_ackuscode() As String
    Public Property rei_returdate() As DateTime
    Public Property rei_returuscode() As String
    Public Property rei_duedate() As DateTime
    Public Property rei_remarks() As String
    Public Property rei_cancel() As String
    Public Property mhcode() As String
    Public Property rei_payedamt() As Double
    Public Property rei_payment() As String
    Public Property rei_status() As String

End Class
