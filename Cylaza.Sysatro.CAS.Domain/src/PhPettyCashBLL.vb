' Passes pharmacy petty cash requests straight through to PhPettyCashDAL, with one method for each
' data-layer call, the same arguments and the same return value. Every method builds a fresh
' PhPettyCashDAL and drops it on return, so the class holds no state and the calls may come in any
' order.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class PhPettyCashBLL

    Function GetWorkDate(ByVal ouCode As String, ByVal mhCode As String) As String
        Dim _PhPettyCashDAL As New PhPettyCashDAL
        Return _PhPettyCashDAL.GetWorkDate(ouCode, mhCode)
    End Function

    Function GetPhPettyCashNo(ByVal ouCode As String) As String
        Dim _PhPettyCashDAL As New PhPettyCashDAL
        Return _PhPettyCashDAL.GetPhPettyCashNo(ouCode)
    End Function

    Function PettyCashDetailsPharmacy(ByVal pccSlno As String) As DataTable
        Dim _PhPettyCashDAL As New PhPettyCashDAL
        Return _PhPettyCashDAL.PettyCashDetailsPharmacy(pccSlno)
    End Function

    Function SearchPettyCashPharmacy(ByVal sql As String) As DataTable
        Dim _PhPettyCashDAL As New PhPettyCashDAL
        ' The caller's sql text reaches the data layer unchanged, and nothing here builds, checks
        ' or alters it.
        Return _PhPettyCashDAL.SearchPettyCashPharmacy(sql)
    End Function

    Function GetPhDayClose(ByVal pccSlno As String, ByVal cnCode As String, ByVal ouCode As String) As String
        Dim _PhPettyCashDAL As New PhPettyCashDAL
        Return _PhPettyCashDAL.GetPhDayClose(pccSlno, cnCode, ouCode)
    End Function

    Public Function GeneratePhPettySlno(ByVal finYear As String, ByVal hoCode As String) As String
        Dim _PhPettyCashDal As New PhPettyCashDAL()
        Return _PhPettyCashDal.GeneratePhPettySlno(finYear, hoCode)
    End Function

    ''' <summary>
    ''' When mode is left out it reaches the data layer as an empty string, and the Boolean result
    ''' comes back untouched.
    ''' </summary>
    Function SavePettyCashPharmacy(ByVal PhPettyCashDto As PhPettyCashDto, ByVal ApplogDTO As ApplogDto, Optional ByVal mode As String = "") As Boolean
        Dim _PhPettyCashDAL As New PhPettyCashDAL
        Return _PhPettyCashDAL.SavePettyCashPharmacy(PhPettyCashDto, ApplogDTO, mode)
    End Function

    Function PettyCashPrintPharmacy(ByVal pccslno As String) As DataTable
        Dim _PhPettyCashDAL As New PhPettyCashDAL
        Return _PhPettyCashDAL.PettyCashPrintPharmacy(pccslno)
    End Function

End Class
