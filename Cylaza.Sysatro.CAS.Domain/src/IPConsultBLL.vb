' Forwards inpatient consultation work to IPConsultDAL and returns each result unchanged: loading
' a consultation, visit lists, the edit check, saving and updating the consultation DTO, and
' lookup tables. Every method builds its own data-layer object, so nothing is shared between calls
' and no call order is imposed here. The three GetIPConsultation overloads differ only in how the
' consultation is identified.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class IPConsultBLL
    ''' <summary>
    ''' EntDate defaults to #12:00:00 AM#, which in Visual Basic is midnight of Date.MinValue;
    ''' CvSlno and TrSlno default to empty strings. A caller holding only visit, patient and doctor
    ''' resolves to the three-argument overload, because this one also requires IpDate.
    ''' </summary>
    Public Function GetIPConsultation(ByVal VisitSlNo As String,
                                      ByVal PatientNo As String,
                                      ByVal DoctorCode As String,
                                      ByVal IpDate As DateTime,
                                      Optional CvSlno As String = "",
                                      Optional TrSlno As String = "",
                                      Optional EntDate As DateTime = #12:00:00 AM#) As Core.IPConsultDto


        Dim _ipconsultDal As New IPConsultDAL
        Return _ipconsultDal.GetIPConsultation(VisitSlNo, PatientNo, DoctorCode, IpDate, CvSlno, TrSlno, EntDate)
    End Function

    '14/11/2016 ADDED TO AUTOMATICALLY OPEN IPTransferDetails SCREEN IF CLICKED ON A REFERRAL BED
    Public Function GetIPConsultation(ByVal VisitSlNo As String,
                                      ByVal PatientNo As String,
                                      ByVal DoctorCode As String) As Core.IPConsultDto


        Dim _ipconsultDal As New IPConsultDAL
        Return _ipconsultDal.GetIPConsultation(VisitSlNo, PatientNo, DoctorCode)
    End Function

    ''ADDED ON 2017-01-3 -to open IPRefferDetail from EMR
    Public Function GetIPConsultation(ByVal OpnKey As Long) As Core.IPConsultDto

        Dim _ipconsultDal As New IPConsultDAL
        Return _ipconsultDal.GetIPConsultation(OpnKey)
    End Function


    ''' <summary>
    ''' opnKey is taken as a String here, while the single-key GetIPConsultation overload takes a
    ''' Long.
    ''' </summary>
    Public Function GetIpVisits(ByVal PatientNo As String, ByVal DoctorCode As String, ByVal IpDate As Date, ByVal opnKey As String) As DataTable

        Dim _ipconsultDal As New IPConsultDAL
        Return _ipconsultDal.GetIpVisits(PatientNo, DoctorCode, IpDate, opnKey)

    End Function

    Public Function IsEditable(ByVal VisitSlNo As String, ByVal PatientNo As String, ByVal DoctorCode As String) As Boolean

        Dim _ipconsultDal As New IPConsultDAL
        Return _ipconsultDal.IsEditable(VisitSlNo, PatientNo, DoctorCode)

    End Function

    ''' <summary>
    ''' Returns whatever DTO IPConsultDAL.Update hands back, not the argument itself.
    ''' </summary>
    Public Function Update(ByVal _opConsultDto As Core.IPConsultDto) As Core.IPConsultDto
        Dim _OpConsultDAL As New IPConsultDAL
        Return _OpConsultDAL.Update(_opConsultDto)
    End Function

    ''' <summary>
    ''' Returns whatever DTO IPConsultDAL.Save hands back, not the argument itself.
    ''' </summary>
    Public Function Save(ByVal _opConsultDto As Core.IPConsultDto) As Core.IPConsultDto
        Dim _OpConsultDAL As New IPConsultDAL
        Return _OpConsultDAL.Save(_opConsultDto)
    End Function

    ''' <summary>
    ''' Calls the DAL's GetIPAdmitList. The doctor and patient filters default to empty strings, and
    ''' nOpnkey, a Double, defaults to 0.
    ''' </summary>
    Public Function EMR_IPAdmitList(ByVal InPatientNo As String, Optional ByVal DoCode As String = "", Optional ByVal Ptno As String = "", Optional ByVal nOpnkey As Double = 0) As DataTable
        Dim _OpConsultDAL As New IPConsultDAL
        Return _OpConsultDAL.GetIPAdmitList(InPatientNo, DoCode, Ptno, nOpnkey)
    End Function

    Public Function Get_IPAdmissDetails(ByVal VisitSlNo As String) As DataTable
        Dim _OpConsultDAL As New IPConsultDAL
        Return _OpConsultDAL.GetIPAdmissDetails(VisitSlNo)
    End Function

    ''' <summary>
    ''' The time comes from the data layer, not from this process's clock.
    ''' </summary>
    Public Function GetServerDateTime() As DateTime
        Dim _OpConsultDAL As New IPConsultDAL
        Return _OpConsultDAL.GetServerDatetime
    End Function
    Public Function GetReferrenceTransferDetails(ByVal Slno As String, ByVal Type As String) As DataTable
        Dim _OpConsultDAL As New IPConsultDAL
        Return _OpConsultDAL.GetReferrenceTransferDetails(Slno, Type)
    End Function
    Public Function GetFoodCategory(Optional sWord As String = "") As DataTable
        Dim _OpConsultDAL As New IPConsultDAL
        Return _OpConsultDAL.GetFoodCategory(sWord)
    End Function

    Public Function saveRoundEditView(ByVal opnkey As String, ByVal ipno As String, ByVal dEditdate As Date) As Boolean
        Dim _OpConsultDAL As New IPConsultDAL
        Return _OpConsultDAL.saveRoundEditView(opnkey, ipno, dEditdate)
    End Function

    ''' <summary>
    ''' MLCFLAG is passed as a String, and the data layer's String result is returned unchanged.
    ''' </summary>
    Public Function IPEMR_UpdateMLC(ByVal PTNO As String,
                                    ByVal IPNO As String,
                                    ByVal MLCFLAG As String) As String
        Dim _ipconsultDal As New IPConsultDAL
        Return _ipconsultDal.IPEMR_UpdateMLC(PTNO, IPNO, MLCFLAG)
    End Function
End Class
