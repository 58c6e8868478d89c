' Forwards gynecology record creation, updates and lookups to a new GynecologyDAL for each call
' and returns its result unchanged; this class makes no input checks. Create and Update take the
' same three arguments, the gynecology DTO, the consultation DTO and a page string, and pass all
' three through.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class GynecologyBLL

    Public Function Create(ByVal _gynecDto As GynecologyDto, ByVal _OpConsultDto As OpConsultDto, ByVal page As String) As Boolean
        Dim _gynecDal As New GynecologyDAL
        Return _gynecDal.Create(_gynecDto, _OpConsultDto, page)
    End Function
    Public Function Update(ByVal _gynecDto As GynecologyDto, ByVal _OpConsultDto As OpConsultDto, ByVal page As String) As Boolean
        Dim _gynecDal As New GynecologyDAL
        Return _gynecDal.Update(_gynecDto, _OpConsultDto, page)
    End Function
    Public Function GetBloodgroup() As DataTable
        Dim _gynecDal As New GynecologyDAL
        Return _gynecDal.GetBloodgroup()
    End Function
    Public Function GetGynacData(ByVal ptno As String, ByVal visitno As String, ByVal opnkey As String, ByVal docode As String) As DataTable
        Dim _gynecDal As New GynecologyDAL
        Return _gynecDal.GetGynacData(ptno, visitno, opnkey, docode)
    End Function
    ''' <summary>
    ''' Returns a single String for the given MSCODE rather than a table.
    ''' </summary>
    Public Function GetMarritalstatus(ByVal MSCODE As String) As String
        Dim _gynecDal As New GynecologyDAL
        Return _gynecDal.GetMarritalstatus(MSCODE)
    End Function
    ''' <summary>
    ''' Looks up by patient number only, unlike GetMarritalstatus, which takes an MSCODE.
    ''' </summary>
    Public Function DefaultMarritalstatusByptno(ByVal Ptno As String) As DataTable
        Dim _marritalDal As New GynecologyDAL
        Return _marritalDal.DefaultMarritalstatusByptno(Ptno)
    End Function
    Public Function GetPreviousVisitdates(ByVal Ptno As String) As DataTable
        Dim _marritalDal As New GynecologyDAL
        Return _marritalDal.GetPreviousVisitdates(Ptno)
    End Function
    ''' <summary>
    ''' fromdate and todate are passed as given, with no check that fromdate is not after todate.
    ''' </summary>
    Public Function GetGynacDataByDate(ByVal ptno As String, ByVal fromdate As Date, ByVal todate As Date, ByVal docode As String) As DataTable
        Dim _GynacDal As New GynecologyDAL
        Return _GynacDal.GetGynacDataByDate(ptno, fromdate, todate, docode)
    End Function
    Public Function GetPrevDetails(ByVal Ptno As String, ByVal docode As String) As DataTable
        Dim _gynecDal As New GynecologyDAL
        Return _gynecDal.GetPrevDetails(Ptno, docode)
    End Function
End Class
