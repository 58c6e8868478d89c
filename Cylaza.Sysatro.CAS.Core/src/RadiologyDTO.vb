''' <summary>
''' Holds one radiology booking as mutable properties: equipment and procedure codes, patient
''' identity and age, a booking time window, status flags and charges. Most strings default to
''' empty, and several flags are Char values that default to N. Date and numeric fields keep their
''' type defaults until a caller sets them.
''' </summary>
Public Class RadiologyDTO
    Inherits DTO

    Public Property BK_SlNo() As Long
    Public Property EquipmentCode() As String = ""
    Public Property EquipmentTypeCode() As String = ""
    Public Property RefDoctorCode() As String = ""
    Public Property PatientNo() As String = ""
    Public Property PatientName() As String = ""
    Public Property Address1() As String = ""
    Public Property Address2() As String = ""
    Public Property Mobile() As String = ""
    Public Property Email() As String = ""
    Public Property Gender() As Char = "M"
    Public Property SalutationCode() As String = ""
    ''' <summary>
    ''' Unlike SalutationCode, the Salutation, ConfirmationRemarks and IPNO properties have no
    ''' initializer and stay Nothing until set.
    ''' </summary>
    Public Property Salutation() As String
    Public Property DOB() As DateTime
    Public Property YearAge() As Integer
    Public Property MonthAge() As Integer
    Public Property DayAge() As Integer
    Public Property PTC_CONFIRM() As Char = "N"
    Public Property ConfirmationRemarks() As String
    Public Property Remarks() As String = ""
    ''' <summary>
    ''' Reference is a String rather than a Char, though it also defaults to N.
    ''' </summary>
    Public Property Reference() As String = "N"
    Public Property IPNO() As String
    Public Property BookDate() As DateTime
    Public Property FromTime() As DateTime
    Public Property ToTime() As DateTime
    ''' <summary>
    ''' OldToTime is kept separate from ToTime, and nothing in this class copies one into the other.
    ''' </summary>
    Public Property OldToTime() As DateTime
    Public Property Cancelled() As Boolean = False
    Public Property IsDNA() As Char = "N"
    Public Property EntryDate() As DateTime
    Public Property EditDate() As DateTime
    Public Property ProcessMarked() As Char = "N"
    Public Property Emergecy() As Char = "N"
    Public Property ArrivedOn() As DateTime
    Public Property ComptedOn() As DateTime
    Public Property BMCSlNo() As String = ""
    Public Property RefHospital() As String = ""
    Public Property RefHospCode() As String = ""
    Public Property ProcGroupCode() As String = ""
    Public Property ProcCode() As String = ""
    Public Property DoCode() As String = ""
    Public Property BillCode() As String = ""
    Public Property OutletCode() As String = ""
    Public Property BillCounterCode() As String = ""
    ''' <summary>
    ''' Assigning Nothing to a Char yields the null character ChrW(0), so an unset BookStatus
    ''' differs from the N default used by the other flags.
    ''' </summary>
    Public Property BookStatus() As Char = Nothing
    Public Property ProCompleteRemarks() As String = ""

    Public Property EquipmentName() As String = ""
    Public Property EquipmentTypeName() As String = ""
    Public Property ProName() As String = ""
    Public Property EditMode() As String = ""

    Public Property PTC_MARK() As String = ""
    Public Property BMC_CNT() As String = ""
    ''' <summary>
    ''' Both charges are Doubles that start at 0 until a caller sets them.
    ''' </summary>
    Public Property OralChanrge() As Double
    Public Property IVCharge() As Double
    Public Property SerialNo() As String = ""
    Public Property Insindication() As Char = "N"
    Public Property RadToken() As Integer
    Public Property Priority() As String = ""
End Class
