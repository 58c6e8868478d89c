' Passes petty-cash bill requests straight to BillPettyCashDAL and returns whatever it yields.
' Each method builds its own data-layer object for that one call, so no state is shared between
' calls and no call order is enforced here.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Public Class BillPettyCashBLL

#Region "Methods"

    Public Function GetWorkDate(ByVal ouCode As String, ByVal mhCode As String) As String
        Dim objDAL As New BillPettyCashDAL
        Return objDAL.GetWorkDate(ouCode, mhCode)
    End Function

    Public Function GetBillPettyCashNo(ByVal ouCode As String) As String
        Dim objDAL As New BillPettyCashDAL
        Return objDAL.GetBillPettyCashNo(ouCode)
    End Function

    Public Function BillPettyCashDetails(ByVal pccSlno As String) As DataTable
        Dim objDal As New BillPettyCashDAL
        Return objDal.BillPettyCashDetails(pccSlno)
    End Function

    ''' <summary>
    ''' The sql text reaches the data layer's SearchBillPettyCash unchanged, so building the query
    ''' is left entirely to the caller.
    ''' </summary>
    Public Function SearchBillPettyCash(ByVal sql As String) As DataTable
        Dim obj As New BillPettyCashDAL
        Return obj.SearchBillPettyCash(sql)
    End Function


    ''' <summary>
    ''' All five values, including the bill date, go to the data layer in the same order they
    ''' arrive, and its string answer is returned as is.
    ''' </summary>
    Public Function GetBillDayClose(ByVal pccSlno As String, ByVal cnCode As String, ByVal ouCode As String, ByVal usCode As String, ByVal dBilldate As Date) As String
        Dim objDal As New BillPettyCashDAL
        Return objDal.GetBillDayClose(pccSlno, cnCode, ouCode, usCode, dBilldate)
    End Function

    Public Function GenerateBillPettySlno(ByVal finYear As String, ByVal hoCode As String) As String
        Dim objdal As New BillPettyCashDAL
        Return objdal.GenerateBillPettySlno(finYear, hoCode)
    End Function

    ''' <summary>
    ''' Forwards to BillSavePettyCash, whose name differs from this method's. When omitted, mode is
    ''' an empty string and is passed through unchanged.
    ''' </summary>
    Public Function SaveBillPettyCash(ByVal BillPettyCashDto As BillPettyCashDto, ByVal ApplogDTO As ApplogDto, Optional ByVal mode As String = "") As Boolean
        Dim objdal As New BillPettyCashDAL
        Return objdal.BillSavePettyCash(BillPettyCashDto, ApplogDTO, mode)
    End Function

    Public Function BillPettyCashPrint(ByVal pccSlno As String) As DataTable
        Dim objdal As New BillPettyCashDAL
        Return objdal.BillPettyCashPrint(pccSlno)
    End Function

#End Region

End Class
