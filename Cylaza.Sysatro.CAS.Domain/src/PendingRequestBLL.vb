Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer

''' <summary>
''' This class implements all the business logic methods and uses Data Access calss (DAL)
''' The methods are resposible for all the activites which is related to Pending Requet for 
''' Pharmacy Dispensing.
''' </summary>
Public Class PendingRequestBLL
    ''' <summary>
    ''' This function is used  to Fetch the Data
    ''' </summary>
    Public Function PendingRequestFetch(ByVal stcode As String, ByVal DateFrm As Date, ByVal DateTo As Date, _
                                        Optional _Filter As String = "", Optional _ItCode As String = "", Optional _OuCode As String = "") As DataTable
        ' A fresh data-layer object is made for each call, so nothing is kept between calls.
        Dim _objDal As New PendingRequsetDAL
        ' _Filter, _ItCode and _OuCode default to empty strings and are passed through unchanged;
        ' no date range check is made here.
        Return _objDal.PendingRequestFetch(stcode, DateFrm, DateTo, _Filter, _ItCode, _OuCode)

    End Function
    ''' <summary>
    ''' This function is used  to Update Data
    ''' </summary>
    Public Function canceldata(ByVal slno As String, ByVal uscode As String, Optional ByVal cancelreason As String = "") As String
        ' The result is the String the data layer gives back, not a Boolean, and is returned
        ' without checking.
        Dim _objDal As New PendingRequsetDAL
        Return _objDal.canceldata(slno, uscode, cancelreason)
    End Function

    Public Function GetRequistionItemRemarks(ByVal srslno As String) As DataTable
        Dim _objDal As New PendingRequsetDAL
        Return _objDal.GetRequistionItemRemarks(srslno)
    End Function
End Class
