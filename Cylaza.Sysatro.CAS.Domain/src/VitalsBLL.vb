' Serves vitals and nursing-assessment screens by forwarding to VitalsDAL. It covers saving
' vitals, reading them by patient, visit, date range or column, range settings, department vitals
' mappings, panic alerts, BMI details and nursing assessment records. Add is the only method that
' checks its input: it runs IsValid, so a vitals record without a doctor code or patient number is
' rejected with an exception before the DAL is called. Every method makes its own VitalsDAL
' instance, so the class keeps no state between calls.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class VitalsBLL

    ''' <summary>
    ''' Tests DoCode before PatientNo, after trimming, and throws on the first one that is blank. A
    ''' record missing both therefore reports only the doctor code. It returns True otherwise and
    ''' never False. A code that is Nothing makes Trim throw a NullReferenceException instead.
    ''' </summary>
    Private Function IsValid(ByVal _vitalDto As VitalsDto) As Boolean
        If _vitalDto.DoCode.Trim.Length = 0 Then
            Throw New Exception("Vitals Cannot be Saved. Invalid Doctor Code.")
        ElseIf _vitalDto.PatientNo.Trim.Length = 0 Then
            Throw New Exception("Vitals Cannot be Saved. Invalid Patient Number.")
        End If
        Return True
    End Function

    ''' <summary>
    ''' naSlno and naCode default to empty strings and go to the DAL unchanged alongside the DTO.
    ''' IsValid does not check them.
    ''' </summary>
    Public Function Add(ByVal _vitalDto As VitalsDto, Optional ByVal naSlno As String = "", Optional ByVal naCode As String = "") As Boolean
        Dim oVitalsDal As New VitalsDAL
        IsValid(_vitalDto)
        Return oVitalsDal.Add(_vitalDto, naSlno, naCode)
    End Function

    ''' <summary>
    ''' nRows defaults to 10 and Todate to Nothing. For a Date, Nothing is Date.MinValue, so an
    ''' omitted date reaches the DAL as that minimum value.
    ''' </summary>
    Public Function Retrieve(ByVal PatientNo As String, Optional ByVal nRows As Integer = 10, Optional ByVal Todate As Date = Nothing) As Data.DataTable

        Dim oVitalsDal As New VitalsDAL
        Return oVitalsDal.Retrieve(PatientNo, nRows, Todate)

    End Function
    Public Function RetrieveByVisitDate(ByVal PatientNo As String, Optional ByVal nRows As Integer = 10, Optional ByVal Todate As Date = Nothing, Optional ByVal VisitNo As String = "", Optional ByVal MultiVitals As String = "") As Data.DataTable
        Dim oVitalsDal As New VitalsDAL
        Return oVitalsDal.RetrieveByVisitDate(PatientNo, nRows, Todate, VisitNo, MultiVitals)
    End Function

    Public Function RetrieveByVisitDateinRightPanel(ByVal PatientNo As String, Optional ByVal nRows As Integer = 10, Optional ByVal Todate As Date = Nothing) As Data.DataTable

        Dim oVitalsDal As New VitalsDAL
        Return oVitalsDal.RetrieveByVisitDateinRightPanel(PatientNo, nRows, Todate)

    End Function
    Public Function SelecteVitalsforRightPanel(ByVal DoCode As String) As Data.DataTable
        Dim oVitalsDal As New VitalsDAL
        Return oVitalsDal.SelecteVitalsforRightPanel(DoCode)
    End Function

    Public Function GetVitalsRange(ByVal ptNo As String, Optional ByVal AgeGrpWise As String = "", Optional ByVal GenderWise As String = "", Optional ByVal CallFrom As String = "", Optional ByVal OPIP As String = "") As Data.DataTable
        Dim oVitalsDal As New VitalsDAL
        Return oVitalsDal.GetVitalsRange(ptNo, AgeGrpWise, GenderWise, CallFrom, OPIP)
    End Function
    Public Function UpdateVitalsRange(ByVal _VitalSettingsDto As VitalSettingsDto) As Boolean
        Dim hVitalDas As New VitalsDAL
        Return hVitalDas.UpdateVitalsRange(_VitalSettingsDto)
    End Function
    ''' <summary>
    ''' Declared without an As clause, so the result is typed Object and callers receive whatever
    ''' the DAL returns, with no conversion.
    ''' </summary>
    Public Function CreateVitalRange()
        Dim hVitalDas As New VitalsDAL
        Return hVitalDas.CreateVitalRange()
    End Function
    Public Function GetNursesVisitDate(ByVal Ptno As String, Optional ByVal VisitSlno As String = "", Optional ByVal DoCode As String = "") As Data.DataTable
        Dim hVitalDas As New VitalsDAL
        Return hVitalDas.GetNursesVisitDate(Ptno, VisitSlno, DoCode)
    End Function
    Public Function GetNursesEntry(ByVal Ptno As String, ByVal NursesEntryDate As Date, Optional DocCode As String = "", Optional ByVal Mhcode As String = "") As Data.DataTable
        Dim hVitalDas As New VitalsDAL
        Return hVitalDas.GetNursesEntry(Ptno, NursesEntryDate, DocCode, Mhcode)
    End Function
    Public Function GetNursesPainAssessment(ByVal NaCode As String, ByVal NaSlno As String) As Data.DataTable
        Dim hVitalDas As New VitalsDAL
        Return hVitalDas.GetNursesPainAssessment(NaCode, NaSlno)
    End Function
    Public Function GetNursesReport(ByVal NaCode As String, ByVal NaSlno As String) As Data.DataTable
        Dim hVitalDas As New VitalsDAL
        Return hVitalDas.GetNursesReport(NaCode, NaSlno)
    End Function
    Public Function GetNursesFunctionalAssessment(ByVal NaCode As String, ByVal NaSlno As String) As Data.DataTable
        Dim hVitalDas As New VitalsDAL
        Return hVitalDas.GetNursesFunctionalAssessment(NaCode, NaSlno)
    End Function
    ''' <summary>
    ''' Private, unlike the other nursing lookups, so only code inside this class can reach it.
    ''' </summary>
    Private Function GetNursesCategoryDesc(ByVal NcCode As String) As String
        Dim hVitalDas As New VitalsDAL
        Return hVitalDas.GetNursesCategoryDesc(NcCode)
    End Function
    Public Function GetNursesCharacterAssessment(ByVal NchCode As String) As String
        Dim hVitalDas As New VitalsDAL
        Return hVitalDas.GetNursesCharacterAssessment(NchCode)
    End Function
    ''' <summary>
    ''' opn_key defaults to 0 when omitted and is forwarded as a Long along with the patient number
    ''' and row count.
    ''' </summary>
    Public Function VitalFromDoctorsDesk(ByVal PatientNo As String, Optional ByVal nRows As Integer = 10, Optional ByVal opn_key As Long = 0) As Data.DataTable
        Dim hDAL As New VitalsDAL
        Return hDAL.VitalFromDoctorsDesk(PatientNo, nRows, opn_key)
    End Function

    Public Function GetNSParamValue(ByVal OuCode As String) As Boolean
        Dim hDAL As New VitalsDAL
        Return hDAL.GetNSParamValue(OuCode)
    End Function
    Public Function RetrieveVitalsPanicAlert(ByVal PatientNo As String) As Data.DataTable
        Dim oVitalsDal As New VitalsDAL
        Return oVitalsDal.RetrieveVitalsPanicAlert(PatientNo)
    End Function

    Public Function RetrieveVitalsPanicAlertIP(ByVal IPno As String) As Data.DataTable
        Dim oVitalsDal As New VitalsDAL
        Return oVitalsDal.RetrieveVitalsPanicAlertIP(IPno)
    End Function

    Public Function GetBMIDetails(ByVal PtNo As String, ByVal VisitNo As String, ByVal DoCode As String, Optional ByVal followup As String = "") As Data.DataTable
        Dim oVitalsDal As New VitalsDAL
        Return oVitalsDal.GetBMIDetails(PtNo, VisitNo, DoCode, followup)

    End Function

    Public Function CheckVitalsRangedata(Optional ByVal AgeGrpWise As String = "", Optional ByVal GenderWise As String = "") As Data.DataTable
        Dim oVitalsDal As New VitalsDAL
        Return oVitalsDal.CheckVitalsRangedata(AgeGrpWise, GenderWise)
    End Function

    ''' <summary>
    ''' Defaults to 5 rows rather than the 10 used by Retrieve. The optional values are passed by
    ''' name, so their order here need not match the DAL's parameter order. Omitted FromDate and
    ''' Todate arrive as Date.MinValue.
    ''' </summary>
    Public Function RetrieveTopNRowsOfVitals(ByVal PatientNo As String, ByVal SColumnList As String, Optional ByVal nRows As Integer = 5, Optional ByVal FromDate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal VisitNo As String = "", Optional ByVal MultiVitals As String = "", Optional ByVal DoCode As String = "") As Data.DataTable

        Dim oVitalsDal As New VitalsDAL
        Return oVitalsDal.RetrieveTopNRowsOfVitals(PatientNo, SColumnList, nRows, FromDate:=FromDate, Todate:=Todate, VisitNo:=VisitNo, MultiVitals:=MultiVitals, DoCode:=DoCode)

    End Function
    Public Function FetchVitalsAsPerNaSlno(ByVal NaCode As String, ByVal NaSlno As String) As Data.DataTable
        Dim hDAL As New VitalsDAL
        Return hDAL.FetchVitalsAsPerNaSlno(NaCode, NaSlno)
    End Function
    ''' <summary>
    ''' Both flags default to False and are forwarded independently. A caller may pass both as True,
    ''' and this layer does not reconcile them.
    ''' </summary>
    Public Function GetDeptVitalsMappingData(ByVal DpCode As String, Optional ByVal _OpOnly As Boolean = False, Optional ByVal _IpOnly As Boolean = False) As Data.DataTable
        Dim hDAL As New VitalsDAL
        Return hDAL.GetDeptVitalsMappingData(DpCode, _OpOnly, _IpOnly)
    End Function
    ''' <summary>
    ''' The whole list is handed to the DAL with the department code in one call, with no per-item
    ''' checks here.
    ''' </summary>
    Public Function SaveDeptVitalsmapping(ByVal _VitalItemsDtoList As List(Of VitalsDto), ByVal DpCode As String) As Boolean
        Dim hDAL As New VitalsDAL
        Return hDAL.SaveDeptVitalsmapping(_VitalItemsDtoList, DpCode)
    End Function

    ''' <summary>
    ''' Passes the two dates by name. When omitted, both are sent as Date.MinValue.
    ''' </summary>
    Public Function RetrieveDataForChartView(ByVal PatientNo As String, Optional ByVal FromDate As Date = Nothing, Optional ByVal Todate As Date = Nothing) As Data.DataTable

        Dim oVitalsDal As New VitalsDAL
        Return oVitalsDal.RetrieveDataForChartView(PatientNo, FromDate:=FromDate, Todate:=Todate)

    End Function

    ''' <summary>
    ''' Calls the DAL's getColumnDataDetails, which has a different name from this method, and
    ''' forwards ColumnName as given.
    ''' </summary>
    Public Function getDataDetails(ByVal ColumnName As String) As Data.DataTable

        Dim oVitalsDal As New VitalsDAL
        Return oVitalsDal.getColumnDataDetails(ColumnName)

    End Function
End Class
