' Serves radiology result, ordering and lookup work by passing each request to RadiologyResultDAL.
' Every method creates its own data-layer instance, forwards its parameters unchanged and returns
' the DataTable or Boolean it gets back. There is no shared state and no required call order.
' Optional search words and codes default to empty strings and are forwarded as such.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Public Class RadiologyResultBLL
    ''' <summary>
    ''' All seven criteria are optional. A call with none of them passes seven empty strings, and
    ''' which rows that yields depends on how the data layer treats blanks.
    ''' </summary>
    Public Function GetResultView(Optional ByVal PtNo As String = "", Optional ByVal PtName As String = "", Optional ByVal Phone As String = "", Optional ByVal Gender As String = "",
                                   Optional ByVal Nationality As String = "", Optional ByVal DocName As String = "", Optional ByVal Status As String = "") As DataTable
        Dim _DAl As New RadiologyResultDAL()
        Return _DAl.GetResultView(PtNo, PtName, Phone, Gender, Nationality, DocName, Status)
    End Function

    ''' <summary>
    ''' Forwards to the data layer's DoctorList method. The __callFrom value is passed through
    ''' untouched alongside the search text.
    ''' </summary>
    Public Function GetDoctorList(Optional ByVal searchVal As String = "", Optional ByVal __callFrom As String = "") As DataTable
        Dim _dal As New RadiologyResultDAL()
        Dim dt = _dal.DoctorList(searchVal, __callFrom)
        Return dt
    End Function

    Public Function GetRadiologyTypes(Optional sWord As String = "") As DataTable
        Dim _DAl As New RadiologyResultDAL()
        Return _DAl.GetRadiologyTypes(sWord)
    End Function
    ''' <summary>
    ''' The order DTO and its item list go to the data layer together in one call, and the returned
    ''' Boolean is that call's result.
    ''' </summary>
    Public Function InsertRadiologyOrders(_radioDto As RadiologyOrderingDto, _rdodtolst As List(Of RadiologyItem)) As Boolean
        Dim _DAl As New RadiologyResultDAL()
        Return _DAl.InsertRadiologyOrders(_radioDto, _rdodtolst)
    End Function

    Public Function GetRadiologyDetailsById(ByVal RadioType As String, ByVal RadioDesc As String, Optional ByVal PecDesc As String = "") As DataTable
        Dim _DAl As New RadiologyResultDAL()
        Return _DAl.GetRadiologyDetailsById(RadioType, RadioDesc, PecDesc)
    End Function

    Public Function GetRadiologyDescriptions(Optional sWord As String = "") As DataTable
        Dim _DAl As New RadiologyResultDAL()
        Return _DAl.GetRadiologyDescriptions(sWord)
    End Function
    Public Function GetActiveOrgans(Optional sWord As String = "") As DataTable
        Dim _DAl As New RadiologyResultDAL()
        Return _DAl.GetActiveOrgans(sWord)
    End Function

    Public Function GetActiveProcedureList(Optional sWord As String = "") As DataTable
        Dim _DAl As New RadiologyResultDAL()
        Return _DAl.GetActiveProcedureList(sWord)
    End Function

    ''' <summary>
    ''' Only PeCode is required. PdCode and PoCode default to empty strings, and the data layer
    ''' decides what an empty value means for the delete.
    ''' </summary>
    Public Function DeleteRecord(ByVal PeCode As String, Optional ByVal PdCode As String = "", Optional ByVal PoCode As String = "") As Boolean
        Dim _DAl As New RadiologyResultDAL()
        Return _DAl.DeleteRecord(PeCode, PdCode, PoCode)
    End Function

    ''' <summary>
    ''' All three codes are required and are forwarded in this order.
    ''' </summary>
    Public Function GetRadiologyFileName(ByVal PeCode As String, ByVal PeDesc As String, ByVal PrCCode As String) As DataTable
        Dim _DAl As New RadiologyResultDAL()
        Return _DAl.GetRadiologyFileName(PeCode, PeDesc, PrCCode)
    End Function


End Class
