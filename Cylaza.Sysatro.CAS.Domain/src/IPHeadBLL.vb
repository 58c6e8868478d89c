' Passes fixed-head and procedure-category-head requests to a single IPHeadDAL, which the private
' field creates with each IPHeadBLL object and every call reuses. Each method returns the DAL's
' result unchanged: DataTables for lookups, a Boolean for saves and edits, a String from gethdcode
' and an Integer from checkmultipleheadername.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class IPHeadBLL
    Private _IPHeadDAL As New IPHeadDAL
    Public Function getfixedhead() As DataTable
        Return _IPHeadDAL.getfixedhead()
    End Function
    Public Function getsavefixedhead(ByVal listfixed As List(Of FixedHeadDTO)) As Boolean
        Return _IPHeadDAL.getsavefixedhead(listfixed)
    End Function

    Public Function getheader() As DataTable
        Return _IPHeadDAL.getheader()
    End Function

    Public Function getprocategory(ByVal seachval As String) As DataTable
        Return _IPHeadDAL.getprocategory(seachval)
    End Function

    ''' <summary>
    ''' The header DTO and its list of category rows are passed together in one DAL call; editheader
    ''' takes the same pair.
    ''' </summary>
    Public Function saveprocategoryhead(ByVal procategory As ProcategoryheadDto, ByVal prolist As List(Of ProcategoryheadDto)) As Boolean
        Return _IPHeadDAL.saveprocategoryhead(procategory, prolist)
    End Function

    Public Function gethdcode(ByVal hdcode As String) As String
        Return _IPHeadDAL.gethdcode(hdcode)
    End Function

    Public Function getdetl(ByVal hdcode As String) As DataTable
        Return _IPHeadDAL.getdetl(hdcode)
    End Function

    Public Function editheader(ByVal procategory As ProcategoryheadDto, ByVal prolist As List(Of ProcategoryheadDto)) As Boolean
        Return _IPHeadDAL.editheader(procategory, prolist)
    End Function

    Public Function checkmultipleheadername(ByVal headname As String) As Integer
        Return _IPHeadDAL.checkmultipleheadername(headname)
    End Function

    Public Function checkcategory(ByVal hdcode As String, ByVal pccode As String) As DataTable
        Return _IPHeadDAL.checkcategory(hdcode, pccode)
    End Function
End Class
