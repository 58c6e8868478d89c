' Gives the diagnosis screens a thin business layer over DiagnosisDAL, with no logic of its own
' beyond flipping one flag. Each method creates a new DiagnosisDAL, passes its arguments straight
' through and returns the DAL's result, so no state is kept between calls and calls may come in
' any order. Lookups return DataTables or late-bound results. Saves and checks return the DAL's
' Boolean unchanged.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class DiagnosisBLL

    ''' <summary>
    ''' Has no As clause, so it returns Object and callers receive the DAL's result late-bound.
    ''' Every filter defaults to an empty string or zero, and the DAL decides what those mean.
    ''' </summary>
    Function GetItems(Optional DoCode As String = "", Optional bFavourites As Boolean = True, Optional sIcdNameFilter As String = "", Optional sIcdCodeFilter As String = "", Optional nRows As Integer = 0, Optional PtNo As String = "", Optional VisitNo As String = "", Optional OPIP As String = "", Optional ICD_Version As String = "", Optional EntryMode As String = "")
        Dim oDAL As New DiagnosisDAL
        ' The flag is inverted before it reaches the DAL. With the default True, the DAL receives
        ' False; passing False sends True.
        bFavourites = Not (bFavourites)
        ' ICD_Version is passed ahead of OPIP, the reverse of this method's own parameter order,
        ' so keep this call in step with the DAL signature if either changes.
        Return oDAL.GetItems(DoCode, bFavourites, sIcdNameFilter, sIcdCodeFilter, nRows, PtNo, VisitNo, ICD_Version, OPIP, EntryMode)
    End Function

    Function LoadDiagnosis(ByVal PatientNo As String, Optional ByVal OpnKey As Int64 = 0, Optional ByVal DoCode As String = "", Optional ByVal CallFrom As String = "") As DataTable
        Dim oDAL As New DiagnosisDAL
        Return oDAL.LoadDiagnosis(PatientNo, OpnKey, DoCode, CallFrom)
    End Function

    Public Function LoadDiagnosisByVisitDate(ByVal PatientNo As String, VisitDate As DateTime) As DataTable
        Dim oDAL As New DiagnosisDAL
        ' Sends the visit date together with the fixed value 5 to the DAL's LoadDiagnosis, instead
        ' of the key, doctor and caller arguments used by LoadDiagnosis above.
        Return oDAL.LoadDiagnosis(PatientNo, VisitDate, 5)
    End Function

    Public Function Save(_DiagnosisDtoList As List(Of DiagnosisDto), _opConsultDto As OpConsultDto, Optional _datafrom As String = "", Optional ByVal ModuleName As String = "", Optional ByVal ModuleNo As String = "", Optional ByVal CallFrom As String = "", Optional ByVal Complaints As String = "", Optional ByVal ChkCompVal As Int32 = 0) As Boolean
        Dim oDAL As New DiagnosisDAL
        ' All optional values, including Complaints and ChkCompVal, are forwarded as given; the
        ' Boolean comes from the DAL unchanged.
        Return oDAL.Save(_DiagnosisDtoList, _opConsultDto, _datafrom, ModuleName, ModuleNo, CallFrom, Complaints, ChkCompVal)
    End Function
    Public Function SaveFavourite(_DiagnosisDtoList As List(Of DiagnosisDto)) As Boolean
        Dim oDAL As New DiagnosisDAL
        Return oDAL.SaveFavourite(_DiagnosisDtoList)
    End Function

    Function GetPatAge(ByVal _PtNo As String) As DataTable
        Dim oDAL As New DiagnosisDAL
        Return oDAL.GetPatAge(_PtNo)
    End Function

    Function CheckIfExcludedICD(ByVal IcdCode As String, Optional ByVal ptNo As String = "", Optional ByVal VisitNo As String = "", Optional ByVal doCode As String = "", Optional ByVal OPIP As String = "") As Boolean
        Dim Bal As Boolean
        Dim oDAL As New DiagnosisDAL
        ' The optional patient, visit, doctor and OP/IP values default to empty strings and are
        ' forwarded as they are.
        Bal = oDAL.CheckIfExcludedICD(IcdCode, ptNo, VisitNo, doCode, OPIP)
        Return Bal
    End Function


    Function CheckIfProcMappedToICD(ByVal IcdCodeList As List(Of String), ByVal PdCode As String, Optional ByVal checkCount As Boolean = False) As Boolean
        Dim Bal As Boolean
        Dim oDAL As New DiagnosisDAL
        ' checkCount is forwarded unchanged, so the DAL alone decides how the list of codes is
        ' matched.
        Bal = oDAL.CheckIfProcMappedToICD(IcdCodeList, PdCode, checkCount)
        Return Bal
    End Function

    ''' <summary>
    ''' The default date literal equals DateTime's default value, so omitting FromDate or ToDate
    ''' passes that value to the DAL. With no As clause the result is Object.
    ''' </summary>
    Function OPDiagnosisLogList(Optional ByVal PatientNo As String = "", Optional ByVal PatientName As String = "", Optional ByVal VisitNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal FromDate As DateTime = #12:00:00 AM#, Optional ByVal ToDate As DateTime = #12:00:00 AM#)
        Dim oDAL As New DiagnosisDAL
        Return oDAL.OPDiagnosisLogList(PatientNo, PatientName, VisitNo, DoCode, FromDate, ToDate)
    End Function

    ''' <summary>
    ''' Takes the same arguments as OPDiagnosisLogList, but an IP number stands in for the visit
    ''' number; the result is also Object.
    ''' </summary>
    Function IPDiagnosisLogList(Optional ByVal PatientNo As String = "", Optional ByVal PatientName As String = "", Optional ByVal IPNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal FromDate As DateTime = #12:00:00 AM#, Optional ByVal ToDate As DateTime = #12:00:00 AM#)
        Dim oDAL As New DiagnosisDAL
        Return oDAL.IPDiagnosisLogList(PatientNo, PatientName, IPNo, DoCode, FromDate, ToDate)
    End Function

    Function SaveDirectICD(_DiagnosisDtoList As List(Of DiagnosisDto), _opConsultDto As OpConsultDto, ModuleName As String, ModuleNo As String, ByVal BillNo As String, ByVal BillDate As String) As Boolean
        Dim oDAL As New DiagnosisDAL
        ' Every argument is required here; BillDate is forwarded as a String, not parsed.
        Return oDAL.SaveDirectICD(_DiagnosisDtoList, _opConsultDto, ModuleName, ModuleNo, BillNo, BillDate)
    End Function
    Public Function LoadDirectICD(ByVal PatientNo As String, ByVal DoCode As String, ByVal ModuleName As String, ModuleNo As String, ByVal BillNo As String) As DataTable
        Dim oDAL As New DiagnosisDAL
        Return oDAL.LoadDirectICD(PatientNo, DoCode, ModuleName, ModuleNo, BillNo)
    End Function
    Public Function LoadPreviousDirectICD(ByVal PatientNo As String, ByVal DoCode As String, ModuleNo As String, ByVal BillNo As String) As DataTable
        Dim oDAL As New DiagnosisDAL
        Return oDAL.LoadPreviousDirectICD(PatientNo, DoCode, ModuleNo, BillNo)
    End Function

    Function LoadPreviousOtherDiag(ByVal PatientNo As String, ByVal nOpnKey As Int64) As DataTable
        Dim oDAL As New DiagnosisDAL
        Return oDAL.LoadPreviousOtherDiag(PatientNo, nOpnKey)
    End Function

End Class
