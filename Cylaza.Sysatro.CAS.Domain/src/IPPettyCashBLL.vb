' Forwards inpatient petty cash work to IPPettyCashDAL, covering number generation, saving an
' entry with its app log, printing, day close and search. Each method makes a new DAL object and
' returns its result unchanged. No fields are kept, so nothing carries over from one call to the
' next.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class IPPettyCashBLL
#Region "select"
    Public Function GetDate() As String
        Dim _PettyCash As New IPPettyCashDAL
        Return _PettyCash.GetDate()
    End Function
    Public Function GePettyCashNo(ByVal HoCode As String) As String
        Dim _PettyCash As New IPPettyCashDAL
        Return _PettyCash.GePettyCashNo(HoCode)
    End Function
    ''' <summary>
    ''' The Sql text is handed to the DAL exactly as received; nothing is added to it on this path.
    ''' </summary>
    Public Function GeDoctorList(ByVal Sql As String) As DataTable
        Dim _PettyCash As New IPPettyCashDAL
        Return _PettyCash.GeDoctorList(Sql)
    End Function
    ''' <summary>
    ''' The financial year and hospital code reach the DAL in that order, and the serial number
    ''' comes back as a string.
    ''' </summary>
    Public Function GetSlNo(ByVal finyear As String, ByVal HoCode As String) As String
        Dim _PettyCash As New IPPettyCashDAL
        Return _PettyCash.GetSlNo(finyear, HoCode)
    End Function
    ''' <summary>
    ''' The entry DTO and the app log DTO go to the DAL together in one call. mode defaults to
    ''' empty, and the DAL's Boolean is the only success signal.
    ''' </summary>
    Public Function SavePettyCash(ByVal OPPettyCashDto As OPPettyCashDto, ByVal _ApplogDTO As ApplogDto, Optional ByVal mode As String = "") As Boolean
        Dim _PettyCash As New IPPettyCashDAL
        Return _PettyCash.SavePettyCash(OPPettyCashDto, _ApplogDTO, mode)
    End Function

    Public Function PettyCashPrint(ByVal pccslno As String) As DataTable
        Dim _PettyCash As New IPPettyCashDAL
        Return _PettyCash.PettyCashPrint(pccslno)
    End Function
    Public Function PettyCashDetails(ByVal pccslno As String) As DataTable
        Dim _PettyCash As New IPPettyCashDAL
        Return _PettyCash.PettyCashDetails(pccslno)
    End Function
    ''' <summary>
    ''' All four values go to the DAL unchanged, including the bill date, and the result is a
    ''' string.
    ''' </summary>
    Public Function GetOPdayclose(ByVal pccslno As String, ByVal counter As String, ByVal usCode As String, ByVal dBillDate As Date) As String
        Dim _PettyCash As New IPPettyCashDAL
        Return _PettyCash.GetOPdayclose(pccslno, counter, usCode, dBillDate)
    End Function
    Public Function GeDescriptionList(Optional ByVal searchvalue As String = "") As DataTable
        Dim _PettyCash As New IPPettyCashDAL
        Return _PettyCash.GeDescriptionList(searchvalue)
    End Function
    ''' <summary>
    ''' The sql text is passed to the DAL exactly as received, as in GeDoctorList.
    ''' </summary>
    Public Function SearchPettyCash(ByVal sql As String) As DataTable
        Dim _PettyCash As New IPPettyCashDAL
        Return _PettyCash.SearchPettyCash(sql)
    End Function
#End Region

End Class
