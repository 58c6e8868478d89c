' Business-layer pass-through for physiotherapy doctors, requests, treatment results and
' scheduling. The class keeps no state. Each method creates its own PhysiotherapyDAL, forwards its
' arguments in the same order and returns the DAL's result unchanged, so filtering, validation and
' errors all come from the data layer. Several wrappers call DAL methods under different names,
' and the two overloads named Physiotherapy reach different DAL overloads through their argument
' lists.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class PhysiotherapyBLL
    ''' <summary>
    ''' Both filters default to empty strings and are passed through; what an empty value selects is
    ''' decided in the DAL.
    ''' </summary>
    Public Function PhysioTherapyDoctors(Optional ByVal sfilter As String = "", Optional ByVal sUscode As String = "") As DataTable
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.PhysioTherapyDoctors(sfilter, sUscode)

    End Function

    ''' <summary>
    ''' To display the gridview for Physiotherapy
    ''' </summary>
    Public Function Physiotherapy(ByVal PatientNo As String, ByVal DoctorCode As String, Optional ByVal visitslno As String = "") As DataTable
        ' visitslno defaults to an empty string. This overload is told apart from
        ' Physiotherapy(PhysioCode) by its two required strings.
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.Physiotherapy(PatientNo, DoctorCode, visitslno)
    End Function

    ''' <summary>
    ''' The result is typed as Object, so callers must know the DAL's actual return type before
    ''' using it.
    ''' </summary>
    Public Function PhysioTherapyTreatment(ByVal DocCode As String) As Object
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.PhysioTherapyTreatment(DocCode)

    End Function

    ''' <summary>
    ''' Insert and update take the same DTO and OPIP flag; the choice between them is left to the
    ''' caller.
    ''' </summary>
    Public Function PhysiotherapyInsert(ByVal PhysioDto As PhysiotherapyDto, ByVal OPIP As String) As Boolean
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.PhysiotherapyInsert(PhysioDto, OPIP)
    End Function

    Public Function PhysiotherapyUpdate(ByVal PhysioDto As PhysiotherapyDto, ByVal OPIP As String) As Boolean
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.PhysiotherapyUpdate(PhysioDto, OPIP)
    End Function

    ''' <summary>
    ''' StartDate and EndDate default to Nothing, that is DateTime.MinValue, and PatientType
    ''' defaults to "O". All nine values reach the DAL in declaration order.
    ''' </summary>
    Public Function PhysiotherapyPendingList(ByVal PhyDoctorCode As String, Optional ByVal CloseStatus As String = "", Optional ByVal PatientType As String = "O", Optional ByVal Ptno As String = "", Optional ByVal PtName As String = "", Optional ByVal Reqdocode As String = "", Optional ByVal StartDate As DateTime = Nothing, Optional ByVal EndDate As DateTime = Nothing, Optional ByVal PhySession As String = "") As DataTable
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.PhysiotherapyPendingList(PhyDoctorCode, CloseStatus, PatientType, Ptno, PtName, Reqdocode, StartDate, EndDate, PhySession)
    End Function

    ''' <summary>
    ''' status defaults to "S" when the caller gives none.
    ''' </summary>
    Public Function PhysioTherapyClose(ByVal PhysioDTo As PhysiotherapyDto, Optional ByVal status As String = "S") As Boolean
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.PhysioTherapyClose(PhysioDTo, status)
    End Function

    ''' <summary>
    ''' Single-code overload; the other Physiotherapy overload takes patient and doctor codes
    ''' instead.
    ''' </summary>
    Public Function Physiotherapy(ByVal PhysioCode As String) As DataTable
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.Physiotherapy(PhysioCode)
    End Function

    Public Function PhysioTherapyResult(ByVal PhysioCode As String) As DataTable
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.PhysioTherapyResult(PhysioCode)
    End Function

    Public Function SavePhysioTherapyResult(ByVal _PhysioDto As PhysioResultDTO) As Boolean
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.SavePhysioTherapyResult(_PhysioDto)
    End Function

    Public Function GetPhysioTherapyDiagnosis(ByVal Physiocode As String) As Object
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.GetPhysiotherapyDiagnosis(Physiocode)
    End Function

    ''' <summary>
    ''' SessionNo is an Integer, and the three trailing filters default to empty strings. The Object
    ''' result is returned uninspected.
    ''' </summary>
    Public Function GetPhysioTherapyProcedures(ByVal Physiocode As String, ByVal Resultdate As DateTime, ByVal SessionNo As Integer, Optional ByVal sFilter As String = "", Optional ByVal Pt_No As String = "", Optional ByVal OPIP As String = "") As Object
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.GetPhysiotherapyProcedures(Physiocode, Resultdate, SessionNo, sFilter, Pt_No, OPIP)
    End Function

    Public Function GetPhysioTherapyEquipments() As DataTable
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.GetPhysioTherapyEquipments()

    End Function

    ''' <summary>
    ''' Calls LoadPhysioTherapyResult. Physiocode is an Integer here, unlike the String codes taken
    ''' by PhysioTherapyResult and GetPhysioTherapyProcedures, and callfrom defaults to "Page".
    ''' </summary>
    Public Function LoadPhysioresult(ByVal Physiocode As Integer, ByVal ResultDate As DateTime, ByVal Phycnt As Integer, Optional ByVal callfrom As String = "Page") As DataTable
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.LoadPhysioTherapyResult(Physiocode, ResultDate, Phycnt, callfrom)
    End Function

    ''' <summary>
    ''' Passes the whole DTO to the DAL's GetServiceSlno and returns its String unchanged.
    ''' </summary>
    Public Function GetServiceSlNo(ByVal PhysioTherapyDto As PhysiotherapyDto) As String
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.GetServiceSlno(PhysioTherapyDto)

    End Function

    ''' <summary>
    ''' Calls GetPreviousResult with the patient and both date bounds as given.
    ''' </summary>
    Public Function GetPreviousResults(ByVal Pt_No As String, ByVal FromDate As DateTime, ByVal Todate As DateTime) As DataTable
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.GetPreviousResult(Pt_No, FromDate, Todate)

    End Function

    ''' <summary>
    ''' Calls GetDoctorName and returns a DataTable rather than a single name string.
    ''' </summary>
    Public Function GetPhyDocName(ByVal PhysioCode As Integer, ByVal PtNo As String) As DataTable
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.GetDoctorName(PhysioCode, PtNo)
    End Function

    Public Function GetPhysiodetailsofpatient(ByVal PtNo As String, ByVal Resultdate As DateTime, ByVal doCode As String) As DataTable
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.GetPhysioDetailsofPatient(PtNo, Resultdate, doCode)
    End Function

    ''' <summary>
    ''' Calls Getvisit. CheckpatientArrived below takes the same patient, date and doctor arguments
    ''' but calls a different DAL method.
    ''' </summary>
    Public Function GetVisitofPatient(ByVal PtNo As String, ByVal VisitDate As Date, ByVal doCode As String) As Boolean
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.Getvisit(PtNo, VisitDate, doCode)

    End Function

    ''' <summary>
    ''' Calls GetResultTemplate with the doctor code.
    ''' </summary>
    Public Function GetPhysioresultTemplate(ByVal DoCode As String) As DataTable
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.GetResultTemplate(DoCode)

    End Function

    ''' <summary>
    ''' Calls GetPhysioDoctorType and returns its String unchanged.
    ''' </summary>
    Public Function GetPhysioDocType(ByVal Docode As String) As String
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.GetPhysioDoctorType(Docode)


    End Function

    Public Function CheckpatientArrived(ByVal PtNo As String, ByVal VisitDate As Date, ByVal doCode As String) As Boolean
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.CheckpatientArrived(PtNo, VisitDate, doCode)

    End Function

    ''' <summary>
    ''' sHistory defaults to "N"; the other optional keys default to empty strings.
    ''' </summary>
    Public Function PhysiotherapyResultView(ByVal sPtno As String, Optional ByVal VisitNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal sIpNo As String = "", Optional ByVal sHistory As String = "N") As DataTable
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.PhysiotherapyResultView(sPtno, VisitNo, DoCode, sIpNo, sHistory)

    End Function

    ''' <summary>
    ''' Cancels by physio code alone; the Boolean comes straight from the DAL.
    ''' </summary>
    Public Function CancelSchedule(ByVal physiocde As String) As Boolean
        Dim PhysiotherapyDAL As New PhysiotherapyDAL
        Return PhysiotherapyDAL.CancelSchedule(physiocde)

    End Function

End Class
