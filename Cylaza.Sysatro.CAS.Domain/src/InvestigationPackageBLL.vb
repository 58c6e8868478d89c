' Investigation packages are handled here: package lookup, the procedures in a package, saving a
' package order, and patient, billed-package and insured-investigation listings. Each method
' creates a new InvestigationtPackageDAL, forwards its arguments to one of its methods and returns
' what that method gives back. The class has no fields, so no state is kept between calls and no
' call order is needed.
Imports System.Data.OracleClient
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class InvestigationPackageBLL
    Public Function GetPackages(Optional ByVal SearchVal As String = "",
                                Optional ByVal SchemeCoade As String = "",
                                Optional ByVal Insured As Boolean = False) As DataTable
        Dim InvestigationtPackageDAL As New InvestigationtPackageDAL
        Dim Packagetbl As New DataTable


        ' The table returned is the one from LoadPackages. The DataTable created above is
        ' replaced, not filled.
        Packagetbl = InvestigationtPackageDAL.LoadPackages(SearchVal, SchemeCoade, Insured)

        Return Packagetbl
    End Function

    Public Function GetPackageProcedures(ByVal PackageCode As String, ByVal SchemCode As String, Optional ByVal Insured As Boolean = False) As DataTable
        Dim InvestigationtPackageDAL As New InvestigationtPackageDAL
        Dim Packagetbl As New DataTable

        ' As in GetPackages, the returned table is the DAL's, and SchemCode is required here even
        ' though scheme is optional there.
        Packagetbl = InvestigationtPackageDAL.GetProcedures(PackageCode, SchemCode, Insured)

        Return Packagetbl
    End Function

    ''' <summary>
    ''' This has the same shape as InvestigationBLL.Save but takes InvestigationPackageDTO rows and
    ''' has no sDraft argument.
    ''' </summary>
    Public Function Save(ByVal _invDtoList As List(Of InvestigationPackageDTO), ByVal _OpConsultDto As OpConsultDto, ByVal bSendRequest As Boolean, ByVal Comment As String, Optional ByVal MHCode As String = "") As Boolean
        Dim InvestigationDal As New InvestigationtPackageDAL
        Return InvestigationDal.Save(_invDtoList, _OpConsultDto, bSendRequest, Comment, MHCode)
    End Function

    ''' <summary>
    ''' There is no As clause, so the DAL's result comes back as Object.
    ''' </summary>
    Public Function LoadInvestigations(ByVal OpnKey As Long)
        Dim InvestigationDal As New InvestigationtPackageDAL
        Return InvestigationDal.LoadInvestigations(OpnKey)

    End Function

    Public Function LoadPatientPackages(ByVal OpnKey As Long, ByVal PatientNo As String, ByVal VisitNo As String) As DataTable
        Dim InvestigationDal As New InvestigationtPackageDAL
        Return InvestigationDal.LoadPatientPackages(OpnKey, PatientNo, VisitNo)

    End Function

    ''' <summary>
    ''' This maps to the DAL's LoadPackagePatients, with the search text passed as Serachval.
    ''' </summary>
    Public Function LoadPatients(ByVal Docode As String, ByVal Serachval As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim InvestigationtPackageDAL As New InvestigationtPackageDAL()
        Return InvestigationtPackageDAL.LoadPackagePatients(Docode, Serachval, FromDate, ToDate)
    End Function

    ''' <summary>
    ''' This forwards to LoadBilledPackages and returns Object, because no return type is declared.
    ''' </summary>
    Public Function LoadBilledPackgOfPatient(ByVal PatientNo As String, ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date)
        Dim InvestigationtPackageDAL As New InvestigationtPackageDAL()
        Return InvestigationtPackageDAL.LoadBilledPackages(PatientNo, DoCode, FromDate, ToDate)

    End Function

    ''' <summary>
    ''' This forwards to LoadProcdFromPackage. It is also untyped, so callers must cast the Object
    ''' it returns.
    ''' </summary>
    Public Function LoadProceduresfrombillno(ByVal PatientNo As String, ByVal DoCode As String, ByVal PackageCode As String, ByVal BillNo As String)
        Dim InvestigationtPackageDAL As New InvestigationtPackageDAL()
        Return InvestigationtPackageDAL.LoadProcdFromPackage(PatientNo, DoCode, PackageCode, BillNo)
    End Function

    Public Function LoadInsuredInvestListForPatient(ByVal PatientNo As String, ByVal DoCode As String, ByVal FrmDate As Date, ByVal toDate As Date) As DataTable

        Dim InvestigationtPackageDAL As New InvestigationtPackageDAL()
        Return InvestigationtPackageDAL.LoadInsuredInvestListForPatient(PatientNo, DoCode, FrmDate, toDate)
    End Function

    Public Function LoadInsuredInvestDetl(ByVal InsurSlno As String) As DataTable
        Dim InvestigationtPackageDAL As New InvestigationtPackageDAL()
        Return InvestigationtPackageDAL.LoadInsuredInvestDetl(InsurSlno)
    End Function

    Public Function LoadInsurancePatients(ByVal DoCode As String, ByVal SearchVal As String, ByVal FromDate As Date, ByVal toDate As Date) As DataTable
        Dim InvestigationtPackageDAL As New InvestigationtPackageDAL()
        Return InvestigationtPackageDAL.LoadInsurancePatients(DoCode, SearchVal, FromDate, toDate)
    End Function

    ''' <summary>
    ''' The DAL's String result for the mhCode is returned without change.
    ''' </summary>
    Public Function GetPackageOutlet(ByVal mhCode As String) As String
        Dim InvestigationtPackageDAL As New InvestigationtPackageDAL()
        Return InvestigationtPackageDAL.GetPackageOutlet(mhCode)
    End Function

End Class
