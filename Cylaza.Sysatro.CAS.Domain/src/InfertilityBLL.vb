' Saves and reads infertility consultation records, together with obstetric history and semen
' analysis rows, follicle lists and earlier visit dates. Each call passes straight to a new
' InfertilityDAL. Create and Update take the same five arguments: a main record, the related OP
' consultation record, two child lists and a page string. They hand all five to the DAL in a
' single call. Nothing is validated or caught here, so DAL exceptions reach the caller.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class InfertilityBLL

    Public Function Create(ByVal _infertilityDto As InfertilityDto, ByVal _OpConsultDto As OpConsultDto, ByVal _infertilityobList As List(Of InfertilityObstDto), ByVal _infertilitySemenList As List(Of InfertilitySemenDto), ByVal page As String) As Boolean

        Dim _InfertilityDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.InfertilityDAL()
        Return _InfertilityDAL.Create(_infertilityDto, _OpConsultDto, _infertilityobList, _infertilitySemenList, page)

    End Function
    ''' <summary>
    ''' Mirrors Create argument for argument. The caller chooses between Create and Update, since
    ''' neither method checks here whether a record already exists.
    ''' </summary>
    Public Function Update(ByVal _infertilityDto As InfertilityDto, ByVal _OpConsultDto As OpConsultDto, ByVal _infertilityobList As List(Of InfertilityObstDto), ByVal _infertilitySemenList As List(Of InfertilitySemenDto), ByVal page As String) As Boolean

        Dim _InfertilityDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.InfertilityDAL()
        Return _InfertilityDAL.Update(_infertilityDto, _OpConsultDto, _infertilityobList, _infertilitySemenList, page)

    End Function
    ''' <summary>
    ''' This method, GetObst_Data and GetSemen_Data share the key ptno, visitno, opnkey and docode,
    ''' passed in that order. Because all four are Strings, a swapped argument would compile and
    ''' still reach the DAL.
    ''' </summary>
    Public Function GetInfertilityData(ByVal ptno As String, ByVal visitno As String, ByVal opnkey As String, ByVal docode As String) As DataTable
        Dim _InfertilityDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.InfertilityDAL()
        Return _InfertilityDAL.GetInfertilityData(ptno, visitno, opnkey, docode)
    End Function
    Public Function GetObst_Data(ByVal ptno As String, ByVal visitno As String, ByVal opnkey As String, ByVal docode As String) As DataTable
        Dim _InfertilityDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.InfertilityDAL()
        Return _InfertilityDAL.GetObst_Data(ptno, visitno, opnkey, docode)
    End Function


    Public Function GetSemen_Data(ByVal ptno As String, ByVal visitno As String, ByVal opnkey As String, ByVal docode As String) As DataTable
        Dim _InfertilityDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.InfertilityDAL()
        Return _InfertilityDAL.GetSemen_Data(ptno, visitno, opnkey, docode)
    End Function

    ''' <summary>
    ''' Keyed by patient, doctor and a visit Date rather than by visit number and opnkey.
    ''' </summary>
    Public Function GetFolicleList(ByVal ptno As String, ByVal docode As String, ByVal visitdate As Date) As DataTable
        Dim _InfertilityDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.InfertilityDAL()
        Return _InfertilityDAL.GetFolicleList(ptno, docode, visitdate)
    End Function
    ''' <summary>
    ''' Needs only the patient number, with no doctor or visit key.
    ''' </summary>
    Public Function GetPreviousVisitdates(ByVal Ptno As String) As DataTable
        Dim _InfertilityDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.InfertilityDAL()
        Return _InfertilityDAL.GetPreviousVisitdates(Ptno)
    End Function
    ''' <summary>
    ''' Returns records for a patient and doctor between fromdate and todate. The range is forwarded
    ''' without checking that fromdate precedes todate.
    ''' </summary>
    Public Function GetInfertilityDatabyDate(ByVal ptno As String, ByVal fromdate As Date, ByVal todate As Date, ByVal docode As String) As DataTable
        Dim _InfertilityDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.InfertilityDAL()
        Return _InfertilityDAL.GetInfertilityDatabyDate(ptno, fromdate, todate, docode)
    End Function
End Class
