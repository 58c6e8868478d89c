''' <summary>
''' Reads a patient's treatment history, covering visits, diagnoses, prescriptions, surgeries,
''' vitals and investigations. Each call is forwarded to one TreatmentBoardDAL created in the
''' constructor, and its result is returned unchanged. All calls on an instance share that DAL, and
''' the optional DoCode and dpcode filters pass through as given.
''' </summary>
Public Class TreatmentBoardBLL
    Private TreatBoardDll As Cylaza.Sysatro.CAS.SqlDataLayer.TreatmentBoardDAL

    Public Sub New()
        TreatBoardDll = New Cylaza.Sysatro.CAS.SqlDataLayer.TreatmentBoardDAL
    End Sub

    ''' <summary>
    ''' distinctData defaults to False and rowCount to 5; both are applied by the DAL, not here.
    ''' </summary>
    Public Function GetVisits(ByVal _PtNo As String, Optional ByVal Docode As String = "", Optional ByVal distinctData As Boolean = False, Optional ByVal rowCount As Integer = 5) As DataTable
        Return TreatBoardDll.GetVisits(_PtNo,Docode,distinctData,rowCount)
    End Function

    ''' <summary>
    ''' Returns a DataSet, so callers read its Tables collection rather than a single table.
    ''' </summary>
    Public Function GetOpDiagnosis(ByVal _PtNo As String, Optional ByVal Docode As String = "", Optional ByVal distinctData As Boolean = False, Optional ByVal rowCount As Integer = 5) As DataSet
        Return TreatBoardDll.GetOpDiagnosis(_PtNo,Docode,distinctData,rowCount)
    End Function

    Public Function GetPrescriptionDetails(ByVal _PtNo As String,Optional byval DoCode As String ="", Optional ByVal dpcode As String = "") As DataTable
        Return TreatBoardDll.GetPrescriptionDetails(_PtNo,DoCode,dpcode)

    End Function


    Public Function GetOpDiagnosisData(ByVal _PtNo As String) As DataSet
        Return TreatBoardDll.GetOpDiagnosisData(_PtNo)
    End Function
    Public Function GetSurgeryDetails(ByVal _PtNo As String) As DataSet
        Return TreatBoardDll.GetSurgeryDetails(_PtNo)
    End Function


    ''' <summary>
    ''' Note that the argument order differs from the parameter order: dpcode is last in both, but
    ''' MultiVitals precedes it.
    ''' </summary>
    Public Function RetrieveVitals(ByVal PatientNo As String, Optional ByVal DoCode As String = "", Optional ByVal VisitNo As String = "", Optional ByVal MultiVitals As String = "",Optional byval dpcode As String = "") As DataTable
        Return TreatBoardDll.RetrieveVitals(PatientNo, doCode, VisitNo, MultiVitals,dpcode)
    End Function
    ''' <summary>
    ''' No return type is declared, so the function returns Object and callers must convert the
    ''' result.
    ''' </summary>
    Public Function LoadInvestigations(ByVal PtNo As String, Optional ByVal DoCode As String = "",optional byval dpcode As String ="")
        Return TreatBoardDll.LoadInvestigations(PtNo ,DoCode,dpcode)

    End Function

    ''' <summary>
    ''' DoCode defaults to Nothing rather than an empty string, and the function has no declared
    ''' return type, so its result is Object.
    ''' </summary>
    Public Function GetInvestigationRequestsHistory(Optional ByVal DoCode As String = Nothing, Optional ByVal PatientNo As String = "", Optional ByVal VisitNo As String = "",optional byval dpcode As String="")
        Return TreatBoardDll.GetInvestigationRequestsHistory(DoCode, PatientNo, VisitNo,dpcode)
    End Function

End Class
