' Forwards loads, saves, print loads and deletion for the CLABSE form to NSClabseFormDAL, one new
' DAL object per call, returning its results unchanged.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class NSClabseFormBLL
    Public Function LoadCLABSEFormDetails(ByVal PtNo As String, ByVal IpNo As String, Optional ByVal slno As String = "") As DataTable
        Dim _NSClabseFormDAL As New NSClabseFormDAL
        Return _NSClabseFormDAL.LoadCLABSEFormDetails(PtNo, IpNo, slno)
    End Function
    Public Function LoadClabsiDetails(Optional ByVal slno As String = "") As DataTable
        Dim _NSClabseFormDAL As New NSClabseFormDAL
        Return _NSClabseFormDAL.LoadClabsiDetails(slno)
    End Function
    Public Function LoadAntibioticDetails(Optional ByVal slno As String = "") As DataTable
        Dim _NSClabseFormDAL As New NSClabseFormDAL
        Return _NSClabseFormDAL.LoadAntibioticDetails(slno)
    End Function
    ''' <summary>
    ''' The header DTO and two lists of the same DTO type go to the DAL in a single call, so the
    ''' caller must build both lists before saving; mode defaults to an empty string.
    ''' </summary>
    Public Function SaveCLABSEFormDetails(_NSClabsiDto As NSClabseFormDto, _NSClabsiListDto As List(Of NSClabseFormDto), _NSClabsiABHListDto As List(Of NSClabseFormDto), Optional mode As String = "") As Boolean
        Dim _NSClabseFormDAL As New NSClabseFormDAL
        Return _NSClabseFormDAL.SaveCLABSEFormDetails(_NSClabsiDto, _NSClabsiListDto, _NSClabsiABHListDto, mode)
    End Function
    Public Function LoadCLABSEFormDetailsPrint(ByVal PtNo As String, ByVal IpNo As String, Optional ByVal slno As String = "") As DataTable
        Dim _NSClabseFormDAL As New NSClabseFormDAL
        Return _NSClabseFormDAL.LoadCLABSEFormDetailsPrint(PtNo, IpNo, slno)
    End Function
    ''' <summary>
    ''' Deletes by slno alone, with no PtNo or IpNo, and returns the DAL's Boolean.
    ''' </summary>
    Public Function DeleteCabsiEntry(ByVal slno As String) As Boolean
        Dim _NSClabseFormDAL As New NSClabseFormDAL
        Return _NSClabseFormDAL.DeleteCabsiEntry(slno)
    End Function
End Class
