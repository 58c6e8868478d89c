''' <summary>
''' Passes nurse-station procedure queries through to SqlDataLayer.NSProcedureDAL and returns each
''' result as a DataTable, covering procedure items, nursing stations, users, patient bill rows,
''' procedure frequencies and frequency sub-details. Every method builds its own NSProcedureDAL and
''' forwards its arguments unchanged and in the same order. The class therefore holds no state and
''' needs no order of calls. No input is checked here: empty strings, the Status default of 1 and
''' Date defaults of Nothing (which Visual Basic turns into DateTime.MinValue, 1 January of year 1)
''' all reach the data layer as given, and any exception it raises goes straight to the caller.
''' </summary>
Public Class NSProcedureBLL
    Public Function GetItems(Optional ByVal PatientNo As String = "", Optional ByVal PatientName As String = "", Optional ByVal DateType As String = "",
                             Optional ByVal FromDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing, Optional ByVal NurseStation As String = "",
                             Optional ByVal User As String = "", Optional ByVal Status As Integer = 1, Optional ByVal _callFrom As String = "",
                             Optional ByVal _Outlet As String = "", Optional ByVal _NSCode As String = "", Optional ByVal _CallTab As String = "") As DataTable
        Dim _NSProcedureDAL As New SqlDataLayer.NSProcedureDAL
        Return _NSProcedureDAL.GetItems(PatientNo, PatientName, DateType, FromDate, ToDate, NurseStation, User, Status, _callFrom, _Outlet, _NSCode, _CallTab)
    End Function
    Public Function GetNursingStations(Optional ByVal _sFilter As String = "") As DataTable
        Dim _NSProcedureDAL As New SqlDataLayer.NSProcedureDAL
        Return _NSProcedureDAL.GetNursingStations(_sFilter)
    End Function
    Public Function GetUsers(Optional ByVal _sFilter As String = "", Optional ByVal Uscode As String = "") As DataTable
        Dim _NSProcedureDAL As New SqlDataLayer.NSProcedureDAL
        Return _NSProcedureDAL.GetUsers(_sFilter, Uscode)
    End Function
    Public Function RetrieveAsDt(ByVal _filter As String) As System.Data.DataTable
        Dim _NSProcedureDAL As New SqlDataLayer.NSProcedureDAL

        Return _NSProcedureDAL.GetPatientBillAsDt(_filter)
    End Function
    Public Function GetProcedureFrequencyList(Optional ByVal sFilter As String = "") As DataTable
        Dim _NSProcedureDAL As New SqlDataLayer.NSProcedureDAL
        Return _NSProcedureDAL.GetProcedureFrequencyList(sFilter)
    End Function
    Public Function GetPrescFreqSubDetails(ByVal FMCode As String) As DataTable
        Dim _NSProcedureDAL As New SqlDataLayer.NSProcedureDAL
        Return _NSProcedureDAL.GetPrescFreqSubDetails(FMCode)
    End Function
End Class
