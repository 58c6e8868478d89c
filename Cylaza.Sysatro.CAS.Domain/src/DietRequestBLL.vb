' Forwards diet requests to DietRequestDAL: saving, stopping, deleting and listing them, and
' fetching a patient's requests. Each call uses its own DAL instance and returns its result
' unchanged.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class DietRequestBLL

    Public Function Save(DTDietReq As DietRequestDto) As Boolean
        Dim objData = New DietRequestDAL()
        Return objData.Save(DTDietReq)
    End Function
    ''' <summary>
    ''' All three keys are required and are forwarded in the order IP number, patient number, doctor
    ''' code.
    ''' </summary>
    Public Function GetRequestbtPatient(ip_no As String, pt_no As String, docode As String) As DataTable
        Dim objData = New DietRequestDAL()
        Return objData.GetRequestbtPatient(ip_no, pt_no, docode)
    End Function
    Public Function StopRequest(DTDietReq As DietRequestDto) As Boolean
        Dim objData = New DietRequestDAL()
        Return objData.StopRequest(DTDietReq)
    End Function
    Public Function DeleteRequest(drcslno As String) As Boolean
        Dim objData = New DietRequestDAL()
        Return objData.DeleteRequest(drcslno)
    End Function
    ''' <summary>
    ''' Both dates are required Date values. Only mhcode is optional and defaults to an empty
    ''' string.
    ''' </summary>
    Public Function GetRequestList(reqtype As String, ReqDateFrom As Date, ReqDateTo As Date, Optional mhcode As String = "") As DataTable
        Dim objData = New DietRequestDAL()
        Return objData.GetRequestList(reqtype, ReqDateFrom, ReqDateTo, mhcode)
    End Function
End Class
