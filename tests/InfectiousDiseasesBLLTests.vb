' Checks InfectiousDiseasesBLL by recording one disease for patient P1 and reading it back, and by
' releasing it through a second InsertInfectiousDisease call with the same dto. A helper resets
' the tables and does the recording, so each test starts from one recorded COVID-19 (type CN)
' entry. The helper returns the dto because the insert writes the generated serial back into
' Ptc_SlNo.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' InfectiousDiseasesBLL.InsertInfectiousDisease records a patient's disease (serial from
''' F_PATIENTDISEASEDETL_PTCSLNO) and keeps the patient's flag per disease type (PAT_DIS_STATUS) Y
''' while one is active; releasing the last one turns the flag to N. GetPatInfectiousDiseaseList and
''' GetPatientInfectedDiseaseTypes read them back.
''' </summary>
Public Class InfectiousDiseasesBLLTests

    ''' <summary>
    ''' The fixed start carries a time of day so that the date-time formatting of the read can be
    ''' checked exactly.
    ''' </summary>
    Private ReadOnly Started As New Date(2026, 3, 4, 14, 7, 9)

    Private Function Recorded() As InfectiousDiseasesDto
        TestDb.StartPage()
        TestDb.Empty("patientdiseasedetl", "diseases", "pat_dis_status")
        TestDb.Exec("INSERT INTO diseases (ds_code, dsc_desc, dsc_diseasetype, dsc_status) VALUES ('D1', 'COVID-19', 'CN', 'Y'), ('D2', 'MRSA', 'VL', 'Y')")
        Dim disease As New InfectiousDiseasesDto With {.PtNo = "P1", .DsCode = "D1", .IpNo = "IP1", .PtdStartDate = Started, .DoCode = "DR1", .DiseaseRemarks = "ISOLATE"}
        disease.UserCode = "ADMN"
        disease.MultiHospitalCode = "01"
        ' The insert reports success as True; the list form lets several diseases of one patient
        ' be saved in a single call.
        Assert.True(New InfectiousDiseasesBLL().InsertInfectiousDisease("P1", New List(Of InfectiousDiseasesDto) From {disease}))
        Return disease
    End Function

    <Fact>
    Public Sub RecordedDiseaseIsReadBackAndFlagsThePatient()
        Dim disease = Recorded()

        Dim found As DataTable = New InfectiousDiseasesBLL().GetPatInfectiousDiseaseList("P1", "", "Y")
        Dim types As DataTable = New InfectiousDiseasesBLL().GetPatientInfectedDiseaseTypes("P1")

        ' The serial takes its year from the start date, not from the clock: 2026, then "01", then
        ' 000001.
        Assert.Equal(Started.Year & "01000001", disease.Ptc_SlNo)
        Assert.Equal(disease.Ptc_SlNo, found.Rows.Cast(Of DataRow).Single()("PtcSlno"))
        Assert.Equal("COVID-19", found.Rows(0)("DsDesc"))
        ' Dates come back as dd/MM/yyyy hh:mm:ss with an AM/PM marker. Lowercasing makes the check
        ' independent of the marker's case.
        Assert.Equal("04/03/2026 02:07:09 pm", CStr(found.Rows(0)("PtdStartDate")).ToLower())
        Assert.Equal("IP1", found.Rows(0)("IpNo"))
        Assert.Equal("ISOLATE", found.Rows(0)("Remarks"))
        Assert.Equal({"CN"}, types.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DisType"))).ToArray())
    End Sub

    <Fact>
    Public Sub ReleasingTheLastDiseaseOfATypeClearsTheFlag()
        Dim disease = Recorded()
        ' Resubmitting the same dto with InfectStat False, a release date and a release user
        ' releases the existing record instead of adding a new one.
        disease.InfectStat = False
        disease.PtdReleseDate = Started.AddDays(10)
        disease.PtcReleseUsCode = "ADMN"

        Assert.True(New InfectiousDiseasesBLL().InsertInfectiousDisease("P1", New List(Of InfectiousDiseasesDto) From {disease}))

        Assert.Equal(0, New InfectiousDiseasesBLL().GetPatInfectiousDiseaseList("P1", "", "Y").Rows.Count)
        ' Filtering by type CN with an empty status still finds the released record, showing a
        ' release date ten days after the start.
        Assert.Equal("14/03/2026 02:07:09 pm", CStr(New InfectiousDiseasesBLL().GetPatInfectiousDiseaseList("P1", "CN", "").Rows(0)("PtdReleaseDate")).ToLower())
        Assert.Equal(0, New InfectiousDiseasesBLL().GetPatientInfectedDiseaseTypes("P1").Rows.Count)
        ' The pat_dis_status row for CN remains after the release, with its flag set to N.
        Assert.Equal("N", TestDb.Rows("SELECT pdc_status FROM pat_dis_status WHERE pt_no = 'P1' AND pdc_distype = 'CN'").Rows(0)(0))
    End Sub

End Class
