' Hands physician assessment inserts, updates and reads to PhysicianAssesmentDAL, each method with
' its own new data-layer object and no shared state.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class PhysicianAssesmentBLL

    'Physician Assessment Start
    Public Function InsertPhysicianAssessmentDetails(ByVal phyAssDto As PhysicianAssesmentDto) As Boolean
        ' This public name differs from the data-layer method it calls, InsertPhysicianAssessment,
        ' and the DAL's Boolean is returned as it is.
        Dim PanDal As New PhysicianAssesmentDAL
        Dim blnResult As Boolean = PanDal.InsertPhysicianAssessment(phyAssDto)
        Return blnResult
    End Function

    Public Function UpdatePhysicianAssessment(ByVal phyAssDto As PhysicianAssesmentDto) As Boolean
        Dim PanDal As New PhysicianAssesmentDAL
        Dim blnResult As Boolean = PanDal.UpdatePhysicianAssessment(phyAssDto)
        Return blnResult
    End Function

    ''' <summary>
    ''' An omitted sFilter is passed on as an empty string, and GetPhysicianAssesMaster below
    ''' handles its filter the same way.
    ''' </summary>
    Public Function GetPhysicianAssessment(Optional ByVal sFilter As String = "") As DataTable
        Dim patDal As New PhysicianAssesmentDAL
        Dim _dt As DataTable = patDal.GetPhysicianAssessment(sFilter)

        Return _dt
    End Function

    Public Function GetPhysicianAssesMaster(Optional ByVal sFilter As String = "") As DataTable
        Dim patDal As New PhysicianAssesmentDAL
        Dim _dt As DataTable = patDal.GetPhysicianAssesMaster(sFilter)

        Return _dt
    End Function
    'Physician Assessment End

End Class
