''' <summary>
''' An unloaded instance holds these defaults: FinYearStartingMonth 4, HospitalDecimal 2,
''' HospitalInventoryDecimal 4, both Boolean flags False, and OracleDate at Date.MinValue until set.
''' </summary>
Public Class IndentHospitalSettingsDto
    Public Property HospitalCode As String = "" '	NVARCHAR2(2)
    Public Property HospitalName As String = "" '	NVARCHAR2(50)
    Public Property CentralHospital As Boolean = False
    Public Property FinYearStartingMonth As Int32 = 4
    Public Property HospitalDecimal As Int32 = 2
    Public Property HospitalInventoryDecimal As Int32 = 4
    Public Property CentralStore As Boolean = False
    Public Property OracleDate As DateTime
End Class
