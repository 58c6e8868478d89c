' Fronts DrugDAL for in-patient drug work: listing, scheduling, marking doses as given, stopping
' and deleting prescriptions, and reading frequency and dosage-time data. Each method builds a new
' DrugDAL, so calls share no state. Most methods return the DAL's result unchanged.
' InsertDrugScheduling has its own logic: before the DAL insert, it fills in missing dose times on
' each scheduled item. Optional strings default to empty and ExtMedicine defaults to "N", and all
' are passed on as given.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class DrugBLL

    ''' <summary>
    ''' All three filters are optional strings that default to empty and reach the DAL unchanged.
    ''' </summary>
    Function GetDrugForPatietTodayList(Optional ByVal _outLet As String = "", Optional ByVal _IpNo As String = "", Optional ByVal _filter As String = "") As DataTable
        Dim _DrugDAL As New DrugDAL

        Return _DrugDAL.GetDrugForPatietTodayList(_outLet, _IpNo, _filter)
    End Function

    ''' <summary>
    ''' The whole list goes to the DAL in one call, and its Boolean comes back unchanged.
    ''' </summary>
    Function MarkDrugToPatient(ByVal _DrugMrkingList As List(Of DrugMarkingDto)) As Boolean
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.MarkDrugToPatient(_DrugMrkingList)
    End Function

    Function CanScheduleDrugToPatient(ByVal _inPatCode As String, ByVal strMedCode As String) As Boolean
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.CanScheduleDrugToPatient(_inPatCode, strMedCode)
    End Function

    ''' <summary>
    ''' Changes the passed DTO in place. Items whose FreqTime list is empty get times added, items
    ''' that already have times are left alone, and the same changed DTO then goes to the DAL. Any
    ''' exception, whether from the time lookup, the parsing or the insert, is caught and reported
    ''' as False, so a False result does not say which step failed.
    ''' </summary>
    Function InsertDrugScheduling(ByVal _DrugScheduleMasterDto As DrugScheduleMasterDto, Optional ByVal EnablePharmReq As String = "") As Boolean
        Try
            Dim _DrugDal As New DrugDAL
            Dim ClsFc As New ClassDbFunctions
            For Each _DrugScheduleitem In _DrugScheduleMasterDto.DrugItem
                ' Items with category "I" get only one time: the current moment, taken when this
                ' method runs.
                If _DrugScheduleitem.MedCateg = "I" Then
                    If _DrugScheduleitem.FreqTime.Count <= 0 Then
                        _DrugScheduleitem.FreqTime.Add(Date.Now)
                    End If
                Else
                    If _DrugScheduleitem.FreqTime.Count <= 0 Then
                        ' The DataTable from GetDosageTimeSplit is read row by row, and each row
                        ' gives one time of day for the item's frequency code. If the table has no
                        ' rows, FreqTime stays empty.
                        Dim dr = _DrugDal.GetDosageTimeSplit(_DrugScheduleitem.FreqCode).CreateDataReader
                        Dim _dateTimeStr As String
                        Dim _dtFormat As System.IFormatProvider
                        Dim _dtConvert As Date
                        While dr.Read
                            ' Builds today's date followed by the row's FMN_TIME text.
                            ' InvariantCulture keeps the slashes literal whatever the current
                            ' culture is. The en-GB parse below reads the first number as the day,
                            ' so day 05 of month 03 with a time of 08:00 becomes that day at
                            ' 08:00, not month 05.
                            _dateTimeStr = String.Format("{0} {1}", Date.Now.Date.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture), dr("FMN_TIME"))
                            _dtFormat = System.Globalization.CultureInfo.CreateSpecificCulture("en-GB").DateTimeFormat
                            _dtConvert = Convert.ToDateTime(_dateTimeStr, _dtFormat)
                            _DrugScheduleitem.FreqTime.Add(_dtConvert)
                        End While
                    End If
                End If

            Next

            ' Reached only after every item that had no times has been given some.
            Return _DrugDal.InsertDrugScheduling(_DrugScheduleMasterDto, EnablePharmReq)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Function GetDosageTimeSplit(Optional ByVal _FreqCode As String = "") As DataTable
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.GetDosageTimeSplit(_FreqCode)
    End Function
    Function GetTempDosageTime(Optional ByVal _FreqCode As String = "", Optional ByVal _ItemCode As String = "") As DataTable
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.GetTempDosageTime(_FreqCode, _ItemCode)
    End Function
    Function InsertTempDosageTime(ByVal _ipFreDetl As List(Of IPFreqDetl), Optional ByVal FMCode As String = "") As Boolean
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.InsertTempDosageTime(_ipFreDetl, FMCode)
    End Function
    Function GetDosageFrequencyList(Optional ByVal sFilter As String = "") As DataTable
        Dim _drugDAL As New DrugDAL
        Return _drugDAL.GetDosageFrequencyList(sFilter)
    End Function

    ''' <summary>
    ''' Fixes the DAL's four remaining arguments to three empty strings and "N", so callers of this
    ''' wrapper cannot pass other values.
    ''' </summary>
    Function GetPreviousDayPrescribedDrugList(ByVal _inPatCode As String) As DataTable
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.GetPreviousDayPrescribedDrugList(_inPatCode, "", "", "", "N")
    End Function

    ''' <summary>
    ''' The schedule date arrives as a string and is handed on unparsed; sStopReason defaults to
    ''' empty.
    ''' </summary>
    Function StopDrugPrescription(ByVal _inPatCode As String, ByVal strMedCode As String, ByVal strPatDrugSchMastSlno As String, ByVal strSchedureDate As String, Optional ByVal ExtMedicine As String = "N", Optional ByVal sStopReason As String = "") As Boolean
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.StopDrugPrescription(_inPatCode, strMedCode, strPatDrugSchMastSlno, strSchedureDate, ExtMedicine, sStopReason)
    End Function

    ''' <summary>
    ''' Only the in-patient code is required. The other keys default to empty strings and
    ''' ExtMedicine defaults to "N", and all are passed to the DAL as given.
    ''' </summary>
    Function DeleteDrugPrescription(ByVal _inPatCode As String, Optional ByVal strMedCode As String = "", Optional ByVal strPatDrugSchMastSlno As String = "", Optional ByVal strSchedureDate As String = "", Optional ByVal ExtMedicine As String = "N") As Boolean
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.DeleteDrugPrescription(_inPatCode, strMedCode, strPatDrugSchMastSlno, strSchedureDate, ExtMedicine)
    End Function

    Function GetMedicineInfo(ByVal StrMedCode As String, Optional ByVal Extmedicine As String = "N") As DataTable
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.GetMedicineInfo(StrMedCode, Extmedicine)
    End Function

    Function GetDrugScheduledToday(ByVal _ipno As String) As DataTable
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.GetDrugScheduledToday(_ipno)
    End Function

    Function GetIfNotMedMarked(ByVal _inPatCode As String, ByVal strMedCode As String, ByVal _PDC_SLNO As String, Optional ByVal ExtMedicine As String = "N") As Boolean
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.GetIfNotMedMarked(_inPatCode, strMedCode, _PDC_SLNO, ExtMedicine)
    End Function
    ''' <summary>
    ''' Returns the DAL's String result as it is rather than a Boolean, so the caller must read the
    ''' value itself.
    ''' </summary>
    Function CheckNursesTimeToMarkDrug(ByVal _HoCode As String) As String
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.CheckNursesTimeToMarkDrug(_HoCode)
    End Function
    Function ChkUserPermission(ByVal _UserCode As String) As Boolean
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.ChkUserPermission(_UserCode)
    End Function
    Function GetPatDrugGivenDoctorSingleEntry(Optional ByVal _outLet As String = "", Optional ByVal _IpNo As String = "", Optional ByVal _filter As String = "") As DataTable
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.GetPatDrugGivenDoctorSingleEntry(_outLet, _IpNo, _filter)
    End Function
    Function GetPatDrugGivenNurseSingleEntry(ByVal _outLet As String, ByVal _IpNo As String, ByVal ItemCode As String, ByVal _DrgMastSlNo As String, ByVal _PtdDate As Date, Optional ByVal _multiDoseSlno As String = "", Optional ByVal ExtMedicine As String = "N") As DataTable
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.GetPatDrugGivenNurseSingleEntry(_outLet, _IpNo, ItemCode, _DrgMastSlNo, _PtdDate, _multiDoseSlno, ExtMedicine)
    End Function
    Function SaveDrugMarkForSingleEntry(ByVal _PatDrugGivenDtoList As List(Of PatDrugGivenDto)) As Boolean
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.SaveDrugMarkForSingleEntry(_PatDrugGivenDtoList)
    End Function
    ''' <summary>
    ''' ItemSlno defaults to 0 when left out, and PtNo and Docode default to empty strings.
    ''' </summary>
    Function StopDrugGiven(ByVal IpNo As String, ByVal PdcCode As String, ByVal ItemCode As String, ByVal _multoDoseSlno As String, Optional ByVal ExtMedicine As String = "N", Optional ByVal PtNo As String = "", Optional ByVal Docode As String = "", Optional ByVal ItemSlno As Integer = 0) As Boolean
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.StopDrugGiven(IpNo, PdcCode, ItemCode, _multoDoseSlno, ExtMedicine, PtNo, Docode, ItemSlno)
    End Function
    Function GetAllOtherAdviceForPatient(ByVal ptNo As String, ByVal AdmitDate As Date) As DataTable
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.GetAllOtherAdviceForPatient(ptNo, AdmitDate)
    End Function
    ''' <summary>
    ''' Like CheckNursesTimeToMarkDrug, this returns the DAL's String unchanged.
    ''' </summary>
    Function CheckDrugmarkHrs(ByVal OuCode As String) As String
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.CheckDrugmarkHrs(OuCode)
    End Function
    Function GetfrequencyQty(ByVal DsCode As Integer) As String
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.GetfrequencyQty(DsCode)
    End Function
    Public Function GetBroghtDrugApprovalList(ByVal DoCode As String, Optional ByVal Cmodule As String = "") As DataTable
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.GetBroghtDrugApprovalList(DoCode, Cmodule)
    End Function
    ''' <summary>
    ''' When Reqdate is left out it arrives as Nothing, which for a Date is the type's default
    ''' value, and that value is passed to the DAL.
    ''' </summary>
    Public Function GetBroghtDrugMedicineDetails(ByVal IP_no As String, Optional ByVal Reqdate As Date = Nothing, Optional ByVal it_code As String = "") As DataTable
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.GetBroghtDrugMedicineDetails(IP_no, Reqdate, it_code)
    End Function
    ''' <summary>
    ''' FrequencyCode is a Long here, while GetDosageTimeSplit takes the frequency code as a String.
    ''' </summary>
    Function GetFrequencyDuration(ByVal FrequencyCode As Long) As DataTable
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.GetFrequencyDuration(FrequencyCode)
    End Function
    Function GetReferredDoctors(ByVal ipno As String) As DataTable
        Dim _DrugDAL As New DrugDAL
        Return _DrugDAL.GetReferredDoctors(ipno)
    End Function


End Class
