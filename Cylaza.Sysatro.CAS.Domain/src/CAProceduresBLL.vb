' Hands each request to a new CAProceduresDAL object and returns that object's result unchanged,
' adding no logic between callers and the data layer. No method keeps state or shares fields, so
' calls can be made in any order without setup. Arguments are neither checked nor converted, so
' Nothing or empty strings reach the data layer exactly as given.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class CAProceduresBLL

    ''' <summary>
    ''' SearchVal defaults to an empty string when omitted, and that blank value is still forwarded,
    ''' so the data layer decides how an empty search is treated.
    ''' </summary>
    Public Function CA_GetProcedure(ByVal mhcode As String, ByVal schemecode As String, Optional ByVal SearchVal As String = "") As DataTable
        Dim objLayer As New CAProceduresDAL
        Dim arr As DataTable

        arr = objLayer.CA_GetProcedure(mhcode, schemecode, SearchVal)
        Return arr
    End Function
    Public Function GetDiscAuthorityList(Optional ByVal Searchval As String = "") As DataTable
        Dim objLayer As New CAProceduresDAL
        Dim dt As DataTable

        dt = objLayer.GetDiscAuthorityList(Searchval)
        Return dt
    End Function
    Public Function GetCollPrint(ByVal CounterCode As String) As DataTable
        Dim objLayer As New CAProceduresDAL
        Dim dt As DataTable

        dt = objLayer.GetCollPrint(CounterCode)
        Return dt
    End Function
    ''' <summary>
    ''' This returns a String rather than a DataTable, passed straight back from the data layer, so
    ''' callers must handle whatever value it gives for an unmatched PatientId.
    ''' </summary>
    Public Function GetRPCPatient(ByVal PatientId As String) As String
        Dim objLayer As New CAProceduresDAL
        Dim dt As String

        dt = objLayer.GetRPCPatient(PatientId)
        Return dt
    End Function
    ''' <summary>
    ''' BillDate travels as a Date rather than text, and BillNo is forwarded as an empty string when
    ''' the caller leaves it out.
    ''' </summary>
    Public Function GetPatientsBills(ByVal CounterCode As String, ByVal Ptno As String, ByVal BillDate As Date, Optional ByVal BillNo As String = "") As DataTable
        Dim objLayer As New CAProceduresDAL
        Dim dt As DataTable

        dt = objLayer.GetPatientsBills(CounterCode, Ptno, BillDate, BillNo)
        Return dt
    End Function

    Public Function GetPatientBillMaster(ByVal RPC_SLNO As String) As DataTable
        Dim objLayer As New CAProceduresDAL
        Dim dt As DataTable

        dt = objLayer.GetPatientBillMaster(RPC_SLNO)
        Return dt
    End Function

    Public Function GetPatientBillDetails(ByVal RPC_SLNO As String) As DataTable
        Dim objLayer As New CAProceduresDAL
        Dim dt As DataTable

        dt = objLayer.GetPatientBillDetails(RPC_SLNO)
        Return dt
    End Function

    Public Function CA_Patientinfo(ByVal ptno As String) As DataTable
        Dim objLayer As New CAProceduresDAL
        Dim dt As DataTable

        dt = objLayer.CA_Patientinfo(ptno)
        Return dt
    End Function
    ''' <summary>
    ''' The visit number comes back as a String from the data layer and is returned without parsing
    ''' or validation.
    ''' </summary>
    Public Function CA_GetVisitNo(ByVal ptno As String, ByVal VisitDate As Date) As String
        Dim objLayer As New CAProceduresDAL
        Dim VisitNo As String

        VisitNo = objLayer.CA_GetVisitNo(ptno, VisitDate)
        Return VisitNo
    End Function
    Public Function GetBillSearial(Optional ByVal Searchval As String = "") As DataTable
        Dim objLayer As New CAProceduresDAL
        Dim dt As DataTable

        dt = objLayer.GetBillSearial(Searchval)

        Return dt
    End Function
End Class
