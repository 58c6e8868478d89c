' Passes speciality lookups to a new SpecialityDAL on every call and returns its result, either as
' a sequence of SpecialityDto or as a DataTable, with or without Criteria. No state is kept
' between calls.
#Region "Imports"
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
#End Region

Public Class SpecialityBLL

    ''' <summary>
    ''' Lengths are measured after trimming, so surrounding spaces never count: a name that trims to
    ''' 101 characters throws, and one that trims to 100 passes. A Nothing name fails at Trim with a
    ''' NullReferenceException. Each failed rule throws instead of returning False, so any value
    ''' that comes back is True.
    ''' </summary>
    Private Function IsValid(ByVal spldto As SpecialityDto) As Boolean

        If spldto.SpName.Trim().Length > 100 Then
            Throw New Exception(
             "Speciality Name length exceeds [" & spldto.SpName.Trim().Length.ToString _
             & "] the limit of 100 characters.")
        End If
        If spldto.SpName.Trim().Length = 0 Then
            Throw New Exception(
             "Speciality Name cannot be blank.")
        End If

        ' The short name follows the same pattern with a limit of 10: " ABCDEFGHIJK " trims to 11
        ' characters and throws.
        If spldto.SpShortName.Trim().Length > 10 Then
            Throw New Exception(
             "Short Name length exceeds [" & spldto.SpShortName.Trim().Length.ToString _
             & "] the limit of 10 characters.")
        End If

        If spldto.SpShortName.Trim().Length = 0 Then
            Throw New Exception(
             "Short Name cannot be blank.")
        End If

        Return True
    End Function
    ''' <summary>
    ''' Retrieve list of Speciality Details
    ''' </summary>
    Public Function Retrieve(ByVal _Criteria As Core.Criteria) As IEnumerable(Of SpecialityDto)
        Dim Objdl As New SpecialityDAL
        Return Objdl.GetSpeciality(_Criteria)
    End Function
    Public Function RetrieveAsDt() As DataTable
        Dim Objdl As New SpecialityDAL
        Return Objdl.GetSpecialityAsDt()
    End Function
    Public Function RetrieveAsDt(ByVal _Criteria As Core.Criteria) As DataTable
        Dim Objdl As New SpecialityDAL
        Return Objdl.GetSpecialityAsDt(_Criteria)
    End Function

End Class
