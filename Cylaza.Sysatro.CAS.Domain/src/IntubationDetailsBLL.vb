' Forwards intubation device and detail requests to IntubationDetailsDAL, creating one new DAL
' object per call, with no checks or changes of its own. Tables and the save flag come straight
' from the data layer.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class IntubationDetailsBLL


    Public Function GetAllIntubationDevices(Optional ByVal _FIlter As String = "") As DataTable
        Dim objIntubationDevice As New IntubationDetailsDAL
        Return objIntubationDevice.GetAllIntubationDevices(_FIlter)
    End Function

    Public Function SaveIntubationDetails(ByVal _Dtdata As IntubationDetailsDto) As Boolean
        Dim objIntubationDevice As New IntubationDetailsDAL
        Return objIntubationDevice.SaveIntubationDetails(_Dtdata)
    End Function

    ''' <summary>
    ''' All three filters default to empty strings and are passed on unchanged.
    ''' </summary>
    Public Function GetIntubationDetails(Optional ByVal IPNO As String = "", Optional ByVal PTNO As String = "", Optional ByVal VSCSLNO As String = "") As DataTable
        Dim objIntubationDetails As New IntubationDetailsDAL
        Return objIntubationDetails.GetIntubationDetails(IPNO, PTNO, VSCSLNO)
    End Function


End Class
