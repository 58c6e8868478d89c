' Forwards requests about a doctor's favourite procedures to DocLabResultsDAL, creating a new DAL
' object on each call and returning its result unchanged; nothing here validates input or handles
' errors.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class DocLabResultsBLL

    ''' <summary>
    ''' bFavourites defaults to True and is passed, along with ProCode, to the data layer method
    ''' GetProcedureforDocFavourite, whose name differs from this one.
    ''' </summary>
    Function LoadProcedureForFavourite(ByVal DocCode As String, Optional ByVal ProCode As String = "", _
                                        Optional ByVal bFavourites As Boolean = True) As DataTable
        Dim _docdal As New DocLabResultsDAL
        Return _docdal.GetProcedureforDocFavourite(DocCode, ProCode, bFavourites)
    End Function

    Function SaveFavourite(ByVal _ProcedureDtoList As List(Of DocLabResultsDto)) As Boolean
        Dim _docdal As New DocLabResultsDAL
        Return _docdal.SaveFavourite(_ProcedureDtoList)
    End Function

    Function GetDoctorFavorites(ByVal docode As String) As DataTable
        Dim _docdal As New DocLabResultsDAL
        Return _docdal.GetDoctorFavourite(docode)
    End Function

End Class
