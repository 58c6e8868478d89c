' Forwards diagnosis lookups, favourites and saving to IPDiagnosisDAL, adjusting arguments in a
' few places before the call. GetItems inverts its favourites flag. LoadDiagnosisByVisitDate
' chooses a different LoadDiagnosis overload. Save merges additions and deletions into one list,
' so the data layer receives a single batch.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class IpDiagnosisBLL

    ''' <summary>
    ''' No return type is declared, so Visual Basic returns Object and callers must cast the result.
    ''' bFavourites is negated before the call: the default True reaches the data layer as False,
    ''' and False reaches it as True.
    ''' </summary>
    Public Function GetItems(Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal sIcdNameFilter As String = "", Optional ByVal sIcdCodeFilter As String = "", Optional ByVal nRows As Integer = 0)

        Dim dataDal As New IPDiagnosisDAL
        bFavourites = Not bFavourites
        Return dataDal.GetItems(DoCode, bFavourites, sIcdNameFilter, sIcdCodeFilter, nRows)

    End Function

    Public Function LoadDiagnosis(ByVal PatientNo As String, Optional ByVal OpnKey As Long = 0, Optional ByVal IpDate As DateTime? = Nothing, Optional ByVal DoCode As String = "", Optional ByVal IPNo As String = "", Optional ByVal SetSqlOrderBy As String = "") As DataTable

        Dim _ipdiagDal As New IPDiagnosisDAL
        Return _ipdiagDal.LoadDiagnosis(PatientNo, OpnKey, IpDate, DoCode, IPNo, SetSqlOrderBy)

    End Function

    ''' <summary>
    ''' Calls the three-argument DAL LoadDiagnosis with the visit date and a fixed 5, not the
    ''' six-argument overload that LoadDiagnosis above uses.
    ''' </summary>
    Public Function LoadDiagnosisByVisitDate(ByVal PatientNo As String, VisitDate As Date) As DataTable

        Dim _ipdiagDal As New IPDiagnosisDAL
        Return _ipdiagDal.LoadDiagnosis(PatientNo, VisitDate, 5)

    End Function

    ''' <summary>
    ''' Every item in diagDeleteList gets Removed = True and is appended after the save list. With
    ''' two items to save and one to delete, the DAL receives three, the last flagged removed. An
    ''' empty delete list leaves the save list as the whole batch. Nothing for either list throws
    ''' before the DAL is called.
    ''' </summary>
    Public Function Save(ByVal _DiagnosisDtoList As System.Collections.Generic.List(Of Core.DiagnosisDto), ByVal _ipConsultDto As Core.IPConsultDto, ByVal diagDeleteList As Generic.List(Of DiagnosisDto)) As Boolean
        Dim _ipdiagDal As New IPDiagnosisDAL
        diagDeleteList.ForEach(Sub(d) d.Removed = True)
        Return _ipdiagDal.Save(_DiagnosisDtoList.Concat(diagDeleteList).ToList(), _ipConsultDto)

    End Function

    Public Function SaveFavourite(ByVal _DiagnosisDtoList As System.Collections.Generic.List(Of Core.DiagnosisDto)) As Boolean

        Dim _ipdiagDal As New IPDiagnosisDAL
        Return _ipdiagDal.SaveFavourite(_DiagnosisDtoList)

    End Function

    Public Function GetDocFavoriteDiagnosis(Optional ByVal DoCode As String = "", Optional ByVal IC_CODE As String = "", Optional ByVal _Filter As String = "") As DataTable
        Dim _ipdiagDal As New IPDiagnosisDAL
        Return _ipdiagDal.GetDocFavoriteDiagnosis(DoCode, IC_CODE, _Filter)
    End Function
    ''' <summary>
    ''' Calls the DAL's CheckPrincipalDiagnosis; the method name differs, but the argument is the
    ''' same inpatient number.
    ''' </summary>
    Public Function CheckPrimaryDiagnosis(ByVal IpNo As String) As DataTable
        Dim _ipdiagDal As New IPDiagnosisDAL
        Return _ipdiagDal.CheckPrincipalDiagnosis(IpNo)
    End Function

    ''' <summary>
    ''' Returns the Long produced by the DAL's GetLastDiagnosis for this patient and inpatient
    ''' number.
    ''' </summary>
    Public Function GetLastOPNKey(ByVal PatientNo As String, ByVal IPNo As String) As Long
        Dim _ipdiagDal As New IPDiagnosisDAL
        Return _ipdiagDal.GetLastDiagnosis(PatientNo, IPNo)
    End Function

    Public Function GetAllDiagnosis(ByVal IpNo As String, ByVal PatientNo As String) As DataTable

        Dim _ipdiagDal As New IPDiagnosisDAL
        Return _ipdiagDal.GetAllDiagnosis(IpNo, PatientNo)
    End Function

    Public Function DeleteDiagnosis(ByVal OPNKey As Long, ByVal ICDCode As String) As Boolean
        Dim _ipdiagDal As New IPDiagnosisDAL
        Return _ipdiagDal.DeleteDiagnosis(OPNKey, ICDCode)
    End Function

    Public Function LoadPreviousIPOtherDiag(ByVal PatientNo As String, ByVal nOpnKey As Long) As DataTable
        Dim _ipdiagDal As New IPDiagnosisDAL
        Return _ipdiagDal.LoadPreviousIPOtherDiag(PatientNo, nOpnKey)
    End Function

End Class
