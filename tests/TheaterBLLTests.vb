Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' TheaterBLL.SaveSurgeryRequest: a doctor requests a surgery for an out-patient's visit
''' (PATSURREQMAST under a GEN_SUR_REQ_SLNO number, status R, with its surgeons in
''' PATSURREQRESOURCEDETL and diagnoses in SURGDIAGNOSIS); GetLastSavedSurgReqMast reads the
''' patient's requests by that doctor back.
''' </summary>
Public Class TheaterBLLTests

    Private ReadOnly SurgeryDay As Date = Date.Today.AddDays(3).AddHours(9.5)

    <Fact>
    Public Sub OutPatientSurgeryRequestIsSavedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("patsurreqmast", "patsurreqresourcedetl", "surgdiagnosis", "ipparam", "patient", "doctor", "salutation", "surmast", "anestype")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P1', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO surmast (sr_code, src_desc) VALUES ('SR1', 'HERNIORRHAPHY')")
        TestDb.Exec("INSERT INTO anestype (an_code, anc_desc) VALUES ('AN1', 'SPINAL')")
        Dim request As New SurgeryRequestDto With {
            .PatientNo = "P1", .IpNo = "", .Vsc_Slno = "V0001", .PatType = "O", .SurTypeCode = "ST1", .SurgeryCode = "SR1", .SurPriority = "N",
            .AnsTypeCode = "AN1", .ReqDocCode = "D001", .SurDate = SurgeryDay, .OuCode = "OT1", .Remarks = "FASTING FROM MIDNIGHT", .ReqNo = "",
            .UserCode = "ADMN", .MultiHospitalCode = "01", .SurDuration = 2, .PrioritySlno = 1,
            .SurDoctorCode = New List(Of ResourceDetailDTO) From {New ResourceDetailDTO With {.DoCode = "D002", .DocType = "S", .Order = 1, .DoctorType = "CHEIFSURG", .UserCode = "ADMN"}},
            .AnaesDoctorCode = New List(Of ResourceDetailDTO), .EquipmentList = New List(Of ResourceDetailDTO),
            .SurDiagnosis = New List(Of SurgeryDignosisDTO) From {New SurgeryDignosisDTO With {.Ptno = "P1", .SrCode = "SR1", .ICCode = "K40.9", .UserCode = "ADMN", .SdnPrimary = 1}}}

        Dim saved = New TheaterBLL().SaveSurgeryRequest(New List(Of SurgeryRequestDto) From {request})
        Dim found As DataTable = New TheaterBLL().GetLastSavedSurgReqMast("P1", "D001")

        Dim reqNo = Date.Today.Year & "01000001"
        Assert.Equal(True, saved)
        Assert.Equal(reqNo, found.Rows.Cast(Of DataRow).Single()("SrSlno"))
        Assert.Equal("Mr. JOHN MATHEW", found.Rows(0)("PtName"))
        Assert.Equal("HERNIORRHAPHY", found.Rows(0)("SurgDesc"))
        Assert.Equal("SPINAL", found.Rows(0)("AncDesc"))
        Assert.Equal("R", found.Rows(0)("Status"))
        Assert.Equal(SurgeryDay.ToString("dd/MM/yyyy") & " 09:30:00 AM", found.Rows(0)("SurgDate"))
        Dim master = TestDb.Rows("SELECT ou_code, src_remarks, src_vsc_slnouniq, mh_code FROM patsurreqmast").Rows(0)
        Assert.Equal({"OT1", "FASTING FROM MIDNIGHT", "V0001", "01"}, master.ItemArray.Select(Function(v) CStr(v)).ToArray())
        Assert.Equal("D002", TestDb.Rows("SELECT do_code FROM patsurreqresourcedetl WHERE sr_slno = $1 AND src_resourcetype = 'CHEIFSURG'", reqNo).Rows(0)(0))
        Assert.Equal("K40.9", TestDb.Rows("SELECT ic_code FROM surgdiagnosis WHERE sr_slno = $1", reqNo).Rows(0)(0))
    End Sub

End Class
