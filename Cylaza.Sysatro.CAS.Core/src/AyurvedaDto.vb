''' <summary>
''' Holds the data for one Ayurveda equipment booking, one equipment block entry and lists of linked
''' technicians and procedures, all on the same object, which inherits DTO. Every member is an
''' auto-property with no logic, so defaults are the only rules the code enforces. AyurTechnicians
''' and AyurProcedures are separate DTO subclasses that tie a code to a booking serial number.
''' </summary>
Public Class AyurvedaDto
    Inherits DTO

#Region "Ayurveda Class"

    ''' <summary>
    ''' BK_SlNo is a Long, but the BookingSlno properties on the child classes are Strings, so
    ''' matching them needs a conversion.
    ''' </summary>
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
    ''' <summary>
    ''' New instances start with Gender "M" rather than an empty value, so an unset gender is
    ''' indistinguishable from an explicit "M".
    ''' </summary>
    Public Property Gender() As Char = "M"
    Public Property SalutationCode() As String = ""
    ''' <summary>
    ''' Salutation, ConfirmationRemarks and IPNO have no initializer and start as Nothing, unlike
    ''' the neighbouring strings that start empty.
    ''' </summary>
    Public Property Salutation() As String
    ''' <summary>
    ''' DateTime properties without an initializer start at DateTime.MinValue rather than null.
    ''' </summary>
    Public Property DOB() As DateTime
    Public Property YearAge() As Integer
    Public Property MonthAge() As Integer
    Public Property DayAge() As Integer
    Public Property PTC_CONFIRM() As Char = "N"
    Public Property ConfirmationRemarks() As String
    Public Property Remarks() As String = ""
    ''' <summary>
    ''' Reference is a String defaulting to "N", while the other "N" flags here are Char.
    ''' </summary>
    Public Property Reference() As String = "N"
    Public Property IPNO() As String
    Public Property BookDate() As DateTime
    Public Property FromTime() As DateTime
    Public Property ToTime() As DateTime
    Public Property OldToTime() As DateTime
    ''' <summary>
    ''' Cancelled is a Boolean for bookings, but the block entry's cancel flag below is a Char.
    ''' </summary>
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
    Public Property BookStatus() As Char = ""
    Public Property ProCompleteRemarks() As String = ""
    Public Property EquipmentName() As String = ""
    Public Property EquipmentTypeName() As String = ""
    Public Property ProName() As String = ""
    Public Property EditMode() As String = ""
    Public Property PTC_MARK() As String = ""
    Public Property BMC_CNT() As String = ""
#End Region

#Region "EQ_BlOCK Class"


    ''' <summary>
    ''' These block fields sit on the same instance as the booking fields, so one object may carry
    ''' both.
    ''' </summary>
    Public Property EQBLK_No() As Integer
    Public Property EQ_Code() As String = ""
    Public Property EQ_TypeCode() As String = ""
    Public Property EQBLK_Date() As DateTime
    Public Property EQBLK_FrmTime() As DateTime
    Public Property EQBLK_ToTime() As DateTime
    Public Property EQBLK_Remarks() As String = ""
    Public Property EQBLK_Cancel() As Char = "N"


#End Region

#Region "Ayurveda List"
    ''' <summary>
    ''' Neither list is initialized, so both are Nothing until a caller assigns a list.
    ''' </summary>
    Public Property AyurTechnicianList As List(Of AyurTechnicians)
    Public Property AyurProcedureList As List(Of AyurProcedures)

#End Region

End Class

''' <summary>
''' Pairs an employee code with a booking serial number stored as a String.
''' </summary>
Public Class AyurTechnicians
    Inherits DTO

#Region "AyurTechnicians"

    Public Property EmpCode() As String
    Public Property BookingSlno() As String

#End Region


End Class

''' <summary>
''' Pairs a procedure code with a booking serial number stored as a String.
''' </summary>
Public Class AyurProcedures
    Inherits DTO
#Region "Ayurveda Procedure"

    Public Property PdCode() As String
    Public Property BookingSlno() As String


#End Region

End Class
