' Hands growth-chart requests to a new GrowthChartDAL for each call. One group of methods fetches
' default values by PtSex and Type, and another fetches a patient's own data by patient number.
' The 2To20 patient methods also take a DataTable, _dtDOB, which this class passes on with the
' patient number without reading it. Nothing holds state between calls.
Imports System.Data
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class GrowthChartBLL

    ''' <summary>
    ''' The GetDefaultValue methods declare no return type, so each returns Object and callers must
    ''' convert the result. Type defaults to "US" when left out.
    ''' </summary>
    Public Function GetDefaultValueGC2To20BMIForAge(ByVal PtSex As String, Optional ByVal Type As String = "US")
        Dim _growthChartDAL As New GrowthChartDAL
        Return _growthChartDAL.GetDefaultValueGC2To20BMIForAge(PtSex, Type)
    End Function
    Public Function GetDefaultValueGC2To20WeightForAge(ByVal PtSex As String, Optional ByVal Type As String = "US")
        Dim _growthChartDAL As New GrowthChartDAL
        Return _growthChartDAL.GetDefaultValueGC2To20WeightForAge(PtSex, Type)
    End Function

    Public Function GetDefaultValueGC2To20StatureForAge(ByVal PtSex As String, Optional ByVal Type As String = "US")
        Dim _growthChartDAL As New GrowthChartDAL
        Return _growthChartDAL.GetDefaultValueGC2To20StatureForAge(PtSex, Type)
    End Function

    ''' <summary>
    ''' Same pattern as the 2To20 defaults: PtSex and Type go to the DAL unchanged, and "US" is used
    ''' when Type is omitted.
    ''' </summary>
    Public Function GetDefaultValueGC36(ByVal PtSex As String, Optional ByVal Type As String = "US")
        Dim _growthChartDAL As New GrowthChartDAL
        Return _growthChartDAL.GetDefaultValueGC36(PtSex, Type)
    End Function
    Public Function GetDefaultValueGC36HeadCirc(ByVal PtSex As String, Optional ByVal Type As String = "US")
        Dim _growthChartDAL As New GrowthChartDAL
        Return _growthChartDAL.GetDefaultValueGC36HeadCirc(PtSex, Type)
    End Function

    Public Function GetDefaultValueGC36WeightForLength(ByVal PtSex As String, Optional ByVal Type As String = "US")
        Dim _growthChartDAL As New GrowthChartDAL
        Return _growthChartDAL.GetDefaultValueGC36WeightForLength(PtSex, Type)
    End Function
    Public Function GetDefaultValueGC36Height(ByVal PtSex As String, Optional ByVal Type As String = "US")
        Dim _growthChartDAL As New GrowthChartDAL
        Return _growthChartDAL.GetDefaultValueGC36Height(PtSex, Type)
    End Function
    Public Function GetPatientDOBAndSex(ByVal PtNo As String) As DataTable
        Dim _growthChartDAL As New GrowthChartDAL
        Return _growthChartDAL.GetPatientDOBAndSex(PtNo)
    End Function

    ''' <summary>
    ''' The GetPatient36 methods take only the patient number, with no Type and no DOB table, unlike
    ''' the 2To20 methods below.
    ''' </summary>
    Public Function GetPatient36Height(ByVal PtNo As String) As DataTable
        Dim _growthChartDAL As New GrowthChartDAL
        Return _growthChartDAL.GetPatient36Height(PtNo)
    End Function

    Public Function GetPatient36Weight(ByVal PtNo As String) As DataTable
        Dim _growthChartDAL As New GrowthChartDAL
        Return _growthChartDAL.GetPatient36Weight(PtNo)
    End Function
    Public Function GetPatient36HeadCirc(ByVal PtNo As String) As DataTable
        Dim _growthChartDAL As New GrowthChartDAL
        Return _growthChartDAL.GetPatient36HeadCirc(PtNo)
    End Function

    Public Function GetPatient36BMI(ByVal PtNo As String) As DataTable
        Dim _growthChartDAL As New GrowthChartDAL
        Return _growthChartDAL.GetPatient36BMI(PtNo)
    End Function

    ''' <summary>
    ''' _dtDOB is neither read nor checked here. It goes to the DAL with PtNo and Type, which
    ''' defaults to "US".
    ''' </summary>
    Public Function GetPatient2To20BMI(ByVal PtNo As String, ByVal _dtDOB As DataTable, Optional ByVal Type As String = "US") As DataTable
        Dim _growthChartDAL As New GrowthChartDAL
        Return _growthChartDAL.GetPatient2To20BMI(PtNo, _dtDOB, Type)
    End Function

    Public Function GetPatient2To20Height(ByVal PtNo As String, ByVal _dtDOB As DataTable, Optional ByVal Type As String = "US") As DataTable
        Dim _growthChartDAL As New GrowthChartDAL
        Return _growthChartDAL.GetPatient2To20Height(PtNo, _dtDOB, Type)
    End Function

    ''' <summary>
    ''' PtNo, _dtDOB and Type are also forwarded untouched here, so the weight, height and BMI
    ''' variants differ only in the DAL method they call.
    ''' </summary>
    Public Function GetPatient2To20Weight(ByVal PtNo As String, ByVal _dtDOB As DataTable, Optional ByVal Type As String = "US") As DataTable
        Dim _growthChartDAL As New GrowthChartDAL
        Return _growthChartDAL.GetPatient2To20Weight(PtNo, _dtDOB, Type)
    End Function

End Class
