' Gives four lookups of antenatal and obstetric history, each passing its arguments straight to
' the data layer in the same order. The class holds no fields, so calls share no state and may
' come in any order.
Imports Cylaza.Sysatro.CAS.SqlDataLayer

''' <summary>
''' Antenatal records. Each call builds its own AntenatalDAL and returns its result unchanged.
''' </summary>
Public Class AntenatalBLL
    Public Function LoadPrevPregnancyDetails(Optional ByVal OPNKey As Integer = 0, Optional ByVal PatientNo As String = "", Optional ByVal Callfrom As String = "") As DataTable
        Dim _AntenatalDAL As New AntenatalDAL
        Return _AntenatalDAL.LoadPrevPregnancyDetails(OPNKey, PatientNo, Callfrom)
    End Function
    ''' <summary>
    ''' fromdate and todate default to Nothing, which for DateTime is DateTime.MinValue, not a null.
    ''' The DAL receives that value when the caller gives no dates.
    ''' </summary>
    Public Function LoadAntenatalNotes(ByVal OPNKey As Integer, Optional ByVal patientNo As String = "", Optional ByVal Docode As String = "", Optional ByVal fromdate As DateTime = Nothing, Optional ByVal todate As DateTime = Nothing, Optional ByVal sCallfrom As String = "") As DataTable
        Dim _AntenatalDAL As New AntenatalDAL
        Return _AntenatalDAL.LoadAntenatalNotes(OPNKey, patientNo, Docode, fromdate, todate, sCallfrom)
    End Function
    ''' <summary>
    ''' sAscendOrder defaults to "N" and nstartOpnkey to 0. Both are forwarded unchanged, so
    ''' AntenatalDAL decides what they mean.
    ''' </summary>
    Public Function LoadAntenatalCourse(Optional ByVal OPNKey As Integer = 0, Optional ByVal PatientNo As String = "", Optional ByVal sAscendOrder As String = "N", Optional ByVal nstartOpnkey As Long = 0) As DataTable
        Dim _AntenatalDAL As New AntenatalDAL
        Return _AntenatalDAL.LoadAntenatalCourse(OPNKey, PatientNo, sAscendOrder, nstartOpnkey)
    End Function
    ''' <summary>
    ''' OPNKey is declared Int32, which is the same type as Integer in the other methods.
    ''' nstartOpnkey is Long, as in LoadAntenatalCourse.
    ''' </summary>
    Public Function LoadObstetricsRemarks(Optional ByVal OPNKey As Int32 = 0, Optional ByVal PatientNo As String = "", Optional ByVal nstartOpnkey As Long = 0) As DataTable
        Dim _AntenatalDAL As New AntenatalDAL
        Return _AntenatalDAL.LoadObstetricsRemarks(OPNKey, PatientNo, nstartOpnkey)
    End Function
End Class
