' Forwards lab-result requests to the data layer: every public method builds a fresh
' LabResultApiDAL, passes its arguments through unchanged and returns that object's result, so no
' state is kept between calls and the methods can be called in any order.
Imports Cylaza.Sysatro.CAS.SqlDataLayer

''' <summary>
''' Holds no fields, and the empty constructor does no setup.
''' </summary>
Public Class LabResultApiBLL
    Public Sub New()

    End Sub

    Public Function GetProcedureList(ByVal analyzerId As String, ByVal sampleNumber As String, ByVal facilityId As String, dFromDate As Date) As DataTable
        Return New LabResultApiDAL().GetProcedureList(analyzerId, sampleNumber, facilityId, dFromDate)
    End Function

    ''' <summary>
    ''' The result is typed as Object, so callers must cast whatever the data layer returns.
    ''' </summary>
    Public Function ValidateUser(UserName As String, AuthorizationID As String) As Object
        Return New LabResultApiDAL().ValidateUser(UserName, AuthorizationID)
    End Function

    Public Function GetAnalyzerCode(ByVal analyzerId As String) As String
        Return New LabResultApiDAL().GetAnalyzerCode(analyzerId)
    End Function

    Public Function GetProcedureCode(ByVal sampleId As String, ByVal billSerial As String, ByVal billItemSerial As String, ByVal procedureCode As String) As String
        Return New LabResultApiDAL().GetProcedureCode(sampleId, billSerial, billItemSerial, procedureCode)
    End Function

    ''' <summary>
    ''' If the caller omits accessionNo, the data layer receives an empty string.
    ''' </summary>
    Public Function UpdateStudyStatus(ByVal patientId As String, ByVal status As String, ByVal competedTime As DateTime, Optional ByVal accessionNo As String = "") As Boolean
        Return New LabResultApiDAL().UpdateStudyStatus(patientId, status, competedTime, accessionNo)
    End Function

    Public Function GetItemBillDetails(ByVal analyzerId As String, ByVal sampleNumber As String, ByVal facilityId As String, ByVal testCode As String) As DataTable
        Return New LabResultApiDAL().GetItemBillDetails(analyzerId, sampleNumber, facilityId, testCode)
    End Function
End Class
