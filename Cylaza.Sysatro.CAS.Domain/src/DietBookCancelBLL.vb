' Wraps DietBookCancelDAL for cancelling booked diets and recording NPO or no-food notices. Each
' method creates a new DietBookCancelDAL and returns its result unchanged, so separate calls share
' nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class DietBookCancelBLL

    ''' <summary>
    ''' _DbDate is a Date but ToDate is a String that defaults to Nothing, so leaving it out
    ''' forwards a null string rather than an empty one. LoadDietGroupList takes the same four
    ''' parameters.
    ''' </summary>
    Public Function LoadDietBookingList(_IpNo As String, _DbDate As Date, Optional fromPage As String = "", Optional ToDate As String = Nothing) As DataTable
        Dim objData = New DietBookCancelDAL()
        Return objData.LoadDietBookingList(_IpNo, _DbDate, fromPage, ToDate)
    End Function
    Public Function LoadPatDetails(_PtNo As String) As DataTable
        Dim objData = New DietBookCancelDAL()
        Return objData.LoadPatDetails(_PtNo)
    End Function
    ''' <summary>
    ''' The cancellation list and the IP number go together to one data-layer call, which returns a
    ''' single Boolean for the whole list.
    ''' </summary>
    Public Function SaveDietBookCancel(_DietApprovallst As List(Of DietBookCancelDto), _IpNo As String) As Boolean
        Dim objData = New DietBookCancelDAL()
        Return objData.SaveDietBookCancel(_DietApprovallst, _IpNo)
    End Function
    Public Function LoadDietGroupList(_IpNo As String, _DbDate As Date, Optional fromPage As String = "", Optional ToDate As String = Nothing) As DataTable
        Dim objData = New DietBookCancelDAL()
        Return objData.LoadDietGroupList(_IpNo, _DbDate, fromPage, ToDate)
    End Function
    Public Function LoadNpoNofoodList(Optional ByVal Fromdate As DateTime = Nothing, Optional ByVal Todate As DateTime = Nothing, Optional NpoNofood As String = "") As DataTable
        Dim objData = New DietBookCancelDAL()
        Return objData.LoadNpoNofoodList(Fromdate, Todate, NpoNofood)
    End Function

    Public Function SaveNpoInform(npolist As List(Of Npoinform)) As Boolean
        Dim objData = New DietBookCancelDAL()
        Return objData.SaveNpoInform(npolist)
    End Function
End Class
