''' <summary>
''' Holds one booking record joining patient contact details, age, referral, time slot, status
''' flags, billing codes and names. The constructor fills most string members with empty text and
''' several Char flags with "N" (Gender with "M"), so reading them gives a value rather than
''' Nothing. Salutation, ConfirmationRemarks, IPNO and PhysioDoCode are not set there and start as
''' Nothing. Numeric and date members keep their type defaults of zero and Date.MinValue.
''' </summary>
Public Class PhysioDTO
    Inherits DTO

    Public Sub New()
        EquipmentCode = ""
        EquipmentTypeCode = ""
        RefDoctorCode = ""
        PatientNo = ""
        PatientName = ""
        Address1 = ""
        Address2 = ""
        Mobile = ""
        Email = ""
        Gender = "M"
        SalutationCode = ""
        PTC_CONFIRM = "N"
        Remarks = ""
        Reference = "N"
        ' Cancelled is a Boolean, while IsDNA, ProcessMarked, Emergecy and PTC_CONFIRM are Char
        ' flags holding "N", so test each by its own type.
        Cancelled = False
        IsDNA = "N"
        ProcessMarked = "N"
        Emergecy = "N"
        BMCSlNo = ""
        RefHospital = ""
        RefHospCode = ""
        ProcGroupCode = ""
        ProcCode = ""
        DoCode = ""
        BillCode = ""
        OutletCode = ""
        BillCounterCode = ""
        BookStatus = ""
        ProCompleteRemarks = ""
        EquipmentName = ""
        EquipmentTypeName = ""
        ProName = ""
        EditMode = ""
        PTC_MARK = ""
        BMC_CNT = ""

    End Sub

    Public Property BK_SlNo() As Long
    Public Property EquipmentCode() As String
    Public Property EquipmentTypeCode() As String
    Public Property RefDoctorCode() As String
    Public Property PatientNo() As String
    Public Property PatientName() As String
    Public Property Address1() As String
    Public Property Address2() As String
    Public Property Mobile() As String
    Public Property Email() As String
    Public Property Gender() As Char
    Public Property SalutationCode() As String
    Public Property Salutation() As String
    Public Property DOB() As Date
    ''' <summary>
    ''' YearAge, MonthAge and DayAge are stored apart from DOB, and nothing in this class derives
    ''' them from it, so callers must keep them consistent.
    ''' </summary>
    Public Property YearAge() As Integer
    Public Property MonthAge() As Integer
    Public Property DayAge() As Integer
    Public Property PTC_CONFIRM() As Char
    Public Property ConfirmationRemarks() As String
    Public Property Remarks() As String
    Public Property Reference() As String
    Public Property IPNO() As String
    Public Property PhysioDoCode() As String
    Public Property PhysioCode() As Long
    Public Property BookDate() As Date
    Public Property FromTime() As Date
    Public Property ToTime() As Date
    ''' <summary>
    ''' OldToTime is a separate value, and this class never copies ToTime into it.
    ''' </summary>
    Public Property OldToTime() As Date
    Public Property Cancelled() As Boolean
    Public Property IsDNA() As Char
    Public Property EntryDate() As Date
    Public Property EditDate() As Date
    Public Property ProcessMarked() As Char
    Public Property Emergecy() As Char
    ''' <summary>
    ''' DateTime and Date are the same type in Visual Basic, so these two hold full date-and-time
    ''' values like BookDate.
    ''' </summary>
    Public Property ArrivedOn() As DateTime
    Public Property ComptedOn() As DateTime
    Public Property BMCSlNo() As String
    Public Property RefHospital() As String
    Public Property RefHospCode() As String
    Public Property ProcGroupCode() As String
    Public Property ProcCode() As String
    Public Property DoCode() As String
    Public Property BillCode() As String
    Public Property OutletCode() As String
    Public Property BillCounterCode() As String
    Public Property BookStatus() As Char
    Public Property ProCompleteRemarks() As String
    Public Property EquipmentName() As String
    Public Property EquipmentTypeName() As String
    Public Property ProName() As String
    Public Property EditMode() As String
    Public Property PTC_MARK() As String
    Public Property BMC_CNT() As String
End Class
