' Forwards special-care item lookups, requests and template instructions to
' SpecialCareInstructionsDAL, creating a new data-layer object inside each method and returning
' its result unchanged, so the class holds no state. The insert, update and marking calls take a
' whole list of SpecialCareInstructionsDto and return one Boolean for that list, while
' GetSpecialCareRequest uses a single DTO as its query.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class SpecialCareInstructionsBLL

    ''' <summary>
    ''' All three filters default to empty strings and are forwarded in the order code, description,
    ''' template code, so a call with no arguments sends three empty strings to the data layer.
    ''' </summary>
    Public Function GetDtSpecialCareItemList(Optional ByVal _SCCode As String = "", Optional ByVal _ScDesc As String = "", Optional ByVal templatecode As String = "") As DataTable
        Dim _SpecialCareInstructionsDAL As New SpecialCareInstructionsDAL
        Return _SpecialCareInstructionsDAL.GetDtSpecialCareItemList(_SCCode, _ScDesc, templatecode)
    End Function

    Public Function InsertSpecialCareRequest(ByVal _SpclCareListDto As List(Of SpecialCareInstructionsDto)) As Boolean
        Dim _SpecialCareInstructionsDAL As New SpecialCareInstructionsDAL
        Return _SpecialCareInstructionsDAL.InsertSpecialCareRequest(_SpclCareListDto)
    End Function

    Public Function UpdateSpecialCareRequest(ByVal _SpclCareListDto As List(Of SpecialCareInstructionsDto)) As Boolean
        Dim _SpecialCareInstructionsDAL As New SpecialCareInstructionsDAL
        Return _SpecialCareInstructionsDAL.UpdateSpecialCareRequest(_SpclCareListDto)
    End Function

    Public Function UpdateSpecialCareMarking(ByVal _SpclCareListDto As List(Of SpecialCareInstructionsDto)) As Boolean
        Dim _SpecialCareInstructionsDAL As New SpecialCareInstructionsDAL
        Return _SpecialCareInstructionsDAL.UpdateSpecialCareMarking(_SpclCareListDto)
    End Function

    Public Function GetSpecialCareRequest(ByVal _spclCareDto As SpecialCareInstructionsDto) As DataTable
        Dim _SpecialCareInstructionsDAL As New SpecialCareInstructionsDAL
        Return _SpecialCareInstructionsDAL.GetSpecialCareRequest(_spclCareDto)
    End Function
    Public Function GettemplateInstructions(ByVal Templatecode As String) As DataTable
        Dim _instruction As New SpecialCareInstructionsDAL
        Return _instruction.GettemplateInstructions(Templatecode)
    End Function
End Class
