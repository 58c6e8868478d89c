' Passes IV particulate records to IvParticulateDAL for saving, updating, cancelling and
' reloading. A new DAL object is created for each call, and every result comes from it unchanged.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class IvParticulateBLL
    Public Function SaveIVParticulate(Ivparticulate As IvParticulateDto) As Boolean
        Dim _IVParticulateDal As New IvParticulateDAL
        Return _IVParticulateDal.SaveIVParticulate(Ivparticulate)
    End Function
    ''' <summary>
    ''' cmodule defaults to an empty string and goes to the DAL with the DTO.
    ''' </summary>
    Public Function UpdateIVParticulate(Ivparticulate As IvParticulateDto, Optional cmodule As String = "") As Boolean
        Dim _IVParticulateDal As New IvParticulateDAL
        Return _IVParticulateDal.UpdateIVParticulate(Ivparticulate, cmodule)
    End Function
    Public Function Loadprevious(ptno As String, ipno As String) As DataTable
        Dim _IvparticulateDal As New IvParticulateDAL
        Return _IvparticulateDal.Loadprevious(ptno, ipno)
    End Function
    Public Function Loadpreviousdetails(ptno As String, ipno As String, ipnslno As String) As DataTable
        Dim _IvparticulateDal As New IvParticulateDAL
        Return _IvparticulateDal.Loadpreviousdetails(ptno, ipno, ipnslno)
    End Function
    Public Function GetLastSlnoforpharmacy(ptno As String, ipno As String) As DataTable
        Dim _IvparticulateDal As New IvParticulateDAL
        Return _IvparticulateDal.GetLastSlnoforpharmacy(ptno, ipno)
    End Function
    ''' <summary>
    ''' Identifies a record by the same ptno, ipno and ipnslno triple that Loadpreviousdetails
    ''' takes.
    ''' </summary>
    Public Function CancelIVParticulate(ptno As String, ipno As String, ipnslno As String) As Boolean
        Dim _IVParticulateDal As New IvParticulateDAL
        Return _IVParticulateDal.CancelIVParticulate(ptno, ipno, ipnslno)
    End Function
End Class
