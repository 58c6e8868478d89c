''' <summary>
''' Holds the data for one in-patient visit charge, on top of whatever it inherits from DTO. It
''' covers the visit itself (date, code, bed, doctor), its pricing (rate, discount percent and
''' amount, co-pay percent and amount, new credit limit), insurance linkage, and tax splits. Most
''' string properties start as "" rather than Nothing, but VisitEntryStatus has no initializer.
''' TaxOnNet and GSTMode default to "N", and numeric properties start at zero. PACKAGERATE and
''' VSN_HOSRATE are stored as strings, so callers must parse them before doing arithmetic.
''' </summary>
Public Class InPatientVisitDto : Inherits DTO
    Public Property VisitEntryStatus As String
    Public Property VisitDate As DateTime
    Public Property VisitCode As String = ""
    Public Property VisitDesc As String = ""
    Public Property BedCode As String = ""
    Public Property DoctorCode As String = ""
    Public Property DoctorName As String = ""
    Public Property VisitRate As Double
    Public Property DiscountPerecnt As Double
    Public Property DiscountAmount As Double
    Public Property CoPayPersent As Double
    Public Property CoPayAmount As Double
    Public Property NewCreditLimit As Double
    Public Property VisitCancel As String = ""
    Public Property VisitSlno As String = ""
    Public Property InPatientNo As String = ""
    Public Property PatientCode As String = ""
    Public Property VisitConsult As String = ""
    Public Property OutletCode As String = ""
    Public Property RpcSchem As String = ""
    Public Property InsurSlNo As String = ""
    Public Property InsurStatus As Boolean
    Public Property TaxCode As String = ""
    Public Property TaxDesc As String = ""
    Public Property TaxSplitPer As Double = 0
    Public Property TaxPer As Double = 0
    Public Property TotTax As Double = 0
    Public Property TotTaxCh As Double = 0
    Public Property TotTaxCr As Double = 0
    Public Property TaxOnNet As String = "N"
    Public Property GSTMode As String = "N"
    Public Property Da_Code As String = ""
    Public Property Authority As String = ""
    Public Property DC_Code As String = ""
    Public Property Category As String = ""
    Public Property VSC_PKCODE As String = ""
    Public Property SVC_PACKAGE As String = ""
    Public Property PACKAGERATE As String = ""
    Public Property VSN_HOSRATE As String = ""
End Class
