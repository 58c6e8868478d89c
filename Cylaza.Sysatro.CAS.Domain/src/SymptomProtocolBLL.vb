' Looks up symptom protocol rows by free filter text or by a single symptom code, forwarding each
' request to a new SymptomProtocolDAL.
Imports System.Data
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class SymptomProtocolBLL


    Public Function GetSymptomDetails(ByVal sFilter As String) As DataTable
        Dim oSymptomProtocolDAL As New SymptomProtocolDAL()
        Return oSymptomProtocolDAL.GetSymptomDetails(sFilter)
    End Function

    Public Function GetSymptomDetailsBySymptomCode(ByVal SymptomCode As String) As DataTable
        Dim oSymptomProtocolDAL As New SymptomProtocolDAL()
        Return oSymptomProtocolDAL.GetSymptomDetailsBySymptomCode(SymptomCode)
    End Function

End Class
