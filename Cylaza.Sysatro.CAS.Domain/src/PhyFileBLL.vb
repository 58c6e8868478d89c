' Forwards physical file lookups and document saves to PhyFileDAL, creating a new data-layer
' object on every call, so no state links one call to the next.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class PhyFileBLL

    ''' <summary>
    ''' Arguments that are left out reach the data layer as status "Y", an empty patient number,
    ''' serial 0, both flags False and an empty type name, in the declared order.
    ''' </summary>
    Function GetPhyFileCategory(Optional ByVal sStatus As String = "Y", Optional ByVal sPatientNo As String = "", Optional ByVal slno As Integer = 0, Optional ByVal countwiseorder As Boolean = False, Optional ByVal Type As Boolean = False, Optional TypeName As String = "") As DataTable
        Dim _PhyFileDal As New PhyFileDAL
        Return _PhyFileDal.GetPhyFileCategory(sStatus, sPatientNo, slno, countwiseorder, Type, TypeName)
    End Function

    Function GetPhyFolderName(ByVal slno As Integer, Optional ByVal sStatus As String = "Y") As String
        Dim _PhyFileDal As New PhyFileDAL
        Return _PhyFileDal.GetPhyFolderName(slno, sStatus)
    End Function

    Public Function SaveInsDocDetl(ByVal ptno As String, ByVal OPIP As String, ByVal FileName As String, ByVal do_code As String, Optional ByVal VscSlno As String = "", Optional ByVal IpNo As String = "") As Boolean
        Dim _PhyFileDal As New PhyFileDAL
        Return _PhyFileDal.SaveInsDocDetl(ptno, OPIP, FileName, do_code, VscSlno, IpNo)
    End Function

End Class
