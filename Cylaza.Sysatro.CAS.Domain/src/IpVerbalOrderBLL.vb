' Hands verbal-order work to IPVerbalOrderDAL: listing doctors, loading and counting orders,
' saving them and approving them. Each method creates its own DAL object, so calls share no state
' here.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class IPVerbalOrderBLL


    Public Function GetDoctorList(DoCode As String, Optional sWord As String = "") As DataTable
        Dim objDAL = New IPVerbalOrderDAL
        Return objDAL.GetDoctorList(DoCode, sWord)
    End Function
    ''' <summary>
    ''' Every filter after DoCode is optional: VonSlno defaults to 0, IpDate to DateTime.MinValue,
    ''' AllData to "N" and the rest to empty strings.
    ''' </summary>
    Public Function Load_VerbalOrder(DoCode As String, Optional VonSlno As Long = 0, Optional IPNO As String = "", Optional IpDate As DateTime = Nothing, Optional Calltype As String = "", Optional AllData As String = "N") As DataTable
        Dim objDAL = New IPVerbalOrderDAL
        Return objDAL.Load_VerbalOrder(DoCode, VonSlno, IPNO, IpDate, Calltype, AllData)
    End Function

    Public Function SaveVerbalOrder(_IpverbalDto As IPVerbalOrderDto) As String
        Dim objDAL = New IPVerbalOrderDAL
        Return objDAL.SaveVerbalOrder(_IpverbalDto)
    End Function

    Public Function Get_VerbalOrderCount(DoCode As String) As Long
        Dim objDAL = New IPVerbalOrderDAL
        Return objDAL.Get_VerbalOrderCount(DoCode)
    End Function

    Public Function LoadVerbalOrders(IP_No As String) As DataTable
        Dim objDAL = New IPVerbalOrderDAL
        Return objDAL.LoadVerbalOrders(IP_No)
    End Function

    ''' <summary>
    ''' Mode defaults to "Y" and is not checked here, and the Long result is whatever the DAL
    ''' returns.
    ''' </summary>
    Public Function ApproveVerbalOrder(Von_Slno As Long, VerbalRemarks As String, Optional Mode As String = "Y") As Long
        Dim objDAL = New IPVerbalOrderDAL
        Return objDAL.ApproveVerbalOrder(Von_Slno, VerbalRemarks, Mode)
    End Function

    Public Function GetPatientOutlet(IpNo As String) As String
        Dim objDAL = New IPVerbalOrderDAL
        Return objDAL.GetPatientOutlet(IpNo)
    End Function

End Class
