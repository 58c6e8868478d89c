' Passes family-history and family-disease-history requests straight through to a new
' FamilyHistoryDAL created for each call, so nothing is kept between calls. Create is the only
' method here that checks its input first, through the private IsValid. Every other method
' forwards its arguments unchanged and returns the DAL result as it is.
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data.SqlClient

Public Class FamilyHistoryBLL

    Public Function GetRelation(Optional ByVal sFilter As String = "") As DataTable
        Dim _FamilyHistoryDAL As New FamilyHistoryDAL
        Return _FamilyHistoryDAL.GetRelation(sFilter)
    End Function
    ''' <summary>
    ''' NoOfWords defaults to 50 when the caller leaves it out; the filter and the count go to the
    ''' DAL unchanged.
    ''' </summary>
    Public Function GetDictionaryWords(ByVal sFilter As String, Optional NoOfWords As Integer = 50) As DataTable
        Dim _FamilyHistoryDAL As New FamilyHistoryDAL
        Return _FamilyHistoryDAL.GetDictionaryWords(sFilter, NoOfWords)
    End Function

    Public Function Create(ByVal _fhDto As FamilyHistoryDto) As Boolean
        Dim _FamilyHistoryDAL As New FamilyHistoryDAL
        ' IsValid never returns False: it either returns True or throws, so a blank patient number
        ' surfaces from Create as an exception, not as a False result.
        If Not IsValid(_fhDto) Then Return False
        Return _FamilyHistoryDAL.Create(_fhDto)
    End Function

    ''' <summary>
    ''' Unlike Create, Save sends the DTO to the DAL without calling IsValid.
    ''' </summary>
    Public Function Save(ByVal _fhDto As FamilyHistoryDto) As Boolean
        Dim _FamilyHistoryDAL As New FamilyHistoryDAL
        Return _FamilyHistoryDAL.Save(_fhDto)
    End Function
    Public Function LoadFamilyHistory(ByVal PT_NO As String) As DataTable
        Dim _FamilyHistoryDAL As New FamilyHistoryDAL
        Return _FamilyHistoryDAL.LoadFamilyHistory(PT_NO)
    End Function
    Public Function LoadFamilyDiseaseHistory(ByVal PT_NO As String) As DataTable
        Dim _FamilyHistoryDAL As New FamilyHistoryDAL
        Return _FamilyHistoryDAL.LoadFamilyDiseaseHistory(PT_NO)
    End Function
    Public Function SaveDisease(ByVal _fdhDtoList As List(Of FamilyDiseaseHistoryDto), ByVal _opConsultDto As OpConsultDto) As Boolean
        Dim _FamilyHistoryDAL As New FamilyHistoryDAL
        Return _FamilyHistoryDAL.SaveDisease(_fdhDtoList, _opConsultDto)
    End Function

    Private Function IsValid(ByVal _fhDto As FamilyHistoryDto) As Boolean
        ' Trimming first means a number made only of spaces counts as blank; a PtNo of Nothing
        ' makes Trim throw a NullReferenceException before the length test runs.
        If _fhDto.PtNo.Trim.Length = 0 Then Throw New Exception("Patient Number cannot be blank.")
        Return True
    End Function
    Public Function LoadFamilyDiseaseHistoryDetl(ByVal PT_NO As String, ByVal EDN_SLNO As String) As DataTable
        Dim _FamilyHistoryDAL As New FamilyHistoryDAL
        Return _FamilyHistoryDAL.LoadFamilyDiseaseHistoryDetl(PT_NO, EDN_SLNO)
    End Function
    Public Function DeleteDisease(ByVal PT_NO As String) As Boolean
        Dim _FamilyHistoryDAL As New FamilyHistoryDAL
        Return _FamilyHistoryDAL.DeleteDisease(PT_NO)
    End Function
End Class
