' Saves and reads paediatric consultations through a new PaediatricConsultDAL on each call.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Public Class PaediatricConsultBLL

    ''' <summary>
    ''' SEMode defaults to "N" and is always forwarded.
    ''' </summary>
    Public Function SavePediatricConsultation(ByVal _PedConDTO As PaediatricConsultDto, Optional ByVal SEMode As String = "N") As Boolean
        Dim PaediatricConsultDAL As New PaediatricConsultDAL()
        Return PaediatricConsultDAL.SavePediatricConsultation(_PedConDTO, SEMode)

    End Function

    Public Function GetPediatricConsultation(ByVal PtNo As String, Optional ByVal DoCode As String = "") As DataTable
        Dim PaediatricConsultDAL As New PaediatricConsultDAL()
        ' Visual Basic treats Nothing as equal to "", so both an omitted DoCode and a Nothing
        ' DoCode fall through to the one-argument overload.
        If DoCode <> "" Then
            Return PaediatricConsultDAL.GetPediatricConsultation(PtNo, DoCode)
        End If

        Return PaediatricConsultDAL.GetPediatricConsultation(PtNo)

    End Function


End Class
