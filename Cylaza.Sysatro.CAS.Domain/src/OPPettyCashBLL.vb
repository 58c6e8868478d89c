' Forwards petty cash operations to SqlDataLayer.OPPettyCashDAL, creating a new DAL for each call
' and returning its result as is. Saving, printing, searching and reading details by pccslno each
' come as a pair: a general method and a Pharmacy method. Alongside these are lookups for the
' date, the petty cash number, the serial number and the OP day-close value. No validation happens
' in this class, so callers must supply well-formed keys and SQL text themselves.
Imports Cylaza.Sysatro.CAS.Core

Public Class OPPettyCashBLL

    Public Function GetDate() As String
        Dim _OPPettyCashDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OPPettyCashDAL()
        Return _OPPettyCashDAL.GetDate()
    End Function

    Public Function GePettyCashNo(ByVal HoCode As String) As String
        Dim _OPPettyCashDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OPPettyCashDAL()
        Return _OPPettyCashDAL.GePettyCashNo(HoCode)
    End Function

    ''' <summary>
    ''' The Sql argument is handed to the DAL unchanged; SearchPettyCash and SearchPettyCashPharmacy
    ''' do the same with theirs.
    ''' </summary>
    Public Function GeDoctorList(ByVal Sql As String) As DataTable
        Dim _OPPettyCashDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OPPettyCashDAL()
        Return _OPPettyCashDAL.GeDoctorList(Sql)
    End Function
    ''' <summary>
    ''' finyear is a String here, while the refund counterpart GetRefSlNo takes its year as an
    ''' Integer.
    ''' </summary>
    Public Function GetSlNo(ByVal finyear As String, ByVal HoCode As String) As String
        Dim _OPPettyCashDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OPPettyCashDAL()
        Return _OPPettyCashDAL.GetSlNo(finyear, HoCode)
    End Function

    ''' <summary>
    ''' mode is an empty string when omitted; whatever value is given reaches the DAL unchanged,
    ''' together with the applog DTO.
    ''' </summary>
    Public Function SavePettyCash(ByVal OPPettyCashDto As OPPettyCashDto, ByVal _ApplogDTO As ApplogDto, Optional ByVal mode As String = "") As Boolean

        Dim _OPPettyCashDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OPPettyCashDAL()
        Return _OPPettyCashDAL.SavePettyCash(OPPettyCashDto, _ApplogDTO, mode)

    End Function
    Public Function SavePettyCashPharmacy(ByVal OPPettyCashDto As OPPettyCashDto, ByVal _ApplogDTO As ApplogDto, Optional ByVal mode As String = "") As Boolean
        Dim _OPPettyCashDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OPPettyCashDAL()
        Return _OPPettyCashDAL.SavePettyCashPharmacy(OPPettyCashDto, _ApplogDTO, mode)
    End Function

    Public Function PettyCashPrint(ByVal pccslno As String) As DataTable
        Dim _OPPettyCashDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OPPettyCashDAL()
        Return _OPPettyCashDAL.PettyCashPrint(pccslno)
    End Function

    Public Function PettyCashPrintPharmacy(ByVal pccslno As String) As DataTable
        Dim _OPPettyCashDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OPPettyCashDAL()
        Return _OPPettyCashDAL.PettyCashPrintPharmacy(pccslno)
    End Function
    Public Function SearchPettyCash(ByVal sql As String) As DataTable
        Dim _OPPettyCashDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OPPettyCashDAL()
        Return _OPPettyCashDAL.SearchPettyCash(sql)
    End Function
    Public Function SearchPettyCashPharmacy(ByVal sql As String) As DataTable
        Dim _OPPettyCashDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OPPettyCashDAL()
        Return _OPPettyCashDAL.SearchPettyCashPharmacy(sql)
    End Function
    Public Function PettyCashDetails(ByVal pccslno As String) As DataTable
        Dim _OPPettyCashDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OPPettyCashDAL()
        Return _OPPettyCashDAL.PettyCashDetails(pccslno)
    End Function
    Public Function PettyCashDetailsPharmacy(ByVal pccslno As String) As DataTable
        Dim _OPPettyCashDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OPPettyCashDAL()
        Return _OPPettyCashDAL.PettyCashDetailsPharmacy(pccslno)
    End Function
    ''' <summary>
    ''' An omitted TransDate is Nothing, which for a Date is Date.MinValue (1 January 0001), and an
    ''' omitted UsCode is an empty string; both are forwarded to the DAL as they are.
    ''' </summary>
    Public Function GetOPdayclose(ByVal pccslno As String, ByVal counter As String, Optional ByVal TransDate As Date = Nothing, Optional ByVal UsCode As String = "") As String
        Dim _OPPettyCashDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OPPettyCashDAL()
        Return _OPPettyCashDAL.GetOPdayclose(pccslno, counter, TransDate, UsCode)
    End Function

End Class
