''' <summary>
''' Holds one request record for a patient visit, with dates, result and advice text, and three
''' child lists of PhysioProceduredto, PhysioEduipmentdto and PhysioDoctorDTO entries. The
''' constructor creates all three lists empty, sets OPIP to "OP" and clears Deleted and IsBilled.
''' Other fields keep their type defaults.
''' </summary>
Public NotInheritable Class PhysiotherapyDto
    Inherits DTO
    Public Sub New()
        lstprocedure = New List(Of PhysioProceduredto)
        lstEquipment = New List(Of PhysioEduipmentdto)
        lstDoctor = New List(Of PhysioDoctorDTO)
        ' OPIP defaults to "OP", and PhysioResultDTO carries its own OPIP alongside a list of
        ' these records.
        OPIP = "OP"
        Deleted = False
        IsBilled = False

    End Sub

    Property PhysioTherapyCode() As Integer
    Property PtNo() As String
    Property VisitSlno() As String
    Property IpNo() As String
    Property DocCode() As String
    Property DeptCode() As String
    Property PatientType() As String
    Property Diagnosis() As String
    Property Treatment() As String
    Property Status() As String
    Property EntDate() As Date
    Property VisitDate() As Date
    Property AdmissionDate() As Date
    Property ReqStatus() As String
    Property PhysiogStartDate() As Date
    Property PhysioEndDate() As Date
    Property PhysioDoCode() As String
    Property PhysioReqDate() As Date
    Property PhysioResultDate() As Date
    Property PhysioResult() As String
    Property PhysioAdvice() As String
    Property PhysioSlno() As String
    Property PhysioName() As String
    Property PhysioDesc() As String
    Property StopReason() As String
    Property Procedure() As String
    Property Phycnt() As Integer
    ''' <summary>
    ''' The three lists are created in the constructor, so Add works at once, but assigning Nothing
    ''' to one later undoes that.
    ''' </summary>
    Property lstprocedure() As List(Of PhysioProceduredto)
    Property lstEquipment() As List(Of PhysioEduipmentdto)
    Property lstDoctor() As List(Of PhysioDoctorDTO)

    Property OPIP() As String
    Property ResultOrder() As Integer
    Property IsCancelled() As Boolean
    Property CancelReason() As String
    Property Deleted() As Boolean
    Property IsBilled() As Boolean
    Property SvSlno() As String
End Class
