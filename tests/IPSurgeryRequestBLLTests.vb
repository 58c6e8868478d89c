' Checks surgery requests of an admitted patient. PutPatient empties the tables and seeds the
' patient, the admission, the doctors and the surgery, type and anaesthesia masters. The
' admission's ipc_status is the one value the tests vary. Request builds a single request with two
' surgeons and one anaesthetist for SurgeryDay. Both tests save it through SaveSurgeryRequest,
' then check either the listing from GetMasterData or that patsurreqmast stayed empty.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPSurgeryRequestBLL.SaveSurgeryRequest: a surgery is requested for an admitted patient
''' (PATSURREQMAST, number from GEN_SUR_REQ_SLNO, status Requested) after FIND_PATIENTSTATUS,
''' VALD_PTNO and FIND_IPNO show the patient registered and still admitted; GetMasterData lists the
''' admission's requests with surgery, surgeons and anaesthetist. A discharged patient's request is
''' refused with the discharge status.
''' </summary>
Public Class IPSurgeryRequestBLLTests

    ''' <summary>
    ''' Two days ahead at 14.5 hours, that is 14:30, which the listing is expected to show as
    ''' 02:30:00 PM.
    ''' </summary>
    Private ReadOnly SurgeryDay As Date = Date.Today.AddDays(2).AddHours(14.5)

    Private Function Request() As IPSurgeryRequestDto
        Return New IPSurgeryRequestDto With {.PatientNo = "P1", .IpNo = "IP1", .SurTypeCode = "ST1", .SurgeryCode = "SR1", .SurPriority = "H", .AnsTypeCode = "AN1",
            .ReqDocCode = "D001", .SurDate = SurgeryDay, .OuCode = "OT1", .Remarks = "NIL ORALLY FROM MIDNIGHT", .UserCode = "ADMN", .MultiHospitalCode = "01", .ReqNo = "",
            .SurDoctorCode = New List(Of String) From {"D001", "D002"}, .AnaesDoctorCode = New List(Of String) From {"D003"}}
    End Function

    ''' <summary>
    ''' A Nothing status leaves the patient admitted for the save; a status such as R makes the save
    ''' refuse the request.
    ''' </summary>
    Private Sub PutPatient(ByVal dischargeStatus As String)
        TestDb.Empty("patsurreqmast", "ipadmiss", "patient", "doctor", "surtype", "surmast", "anestype")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ipc_mhcode, ipd_date, ipc_status) VALUES ('IP1', 'P1', '01', localtimestamp, $1)", dischargeStatus)
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'MEERA NAIR'), ('D003', 'BINU JOSE')")
        TestDb.Exec("INSERT INTO surtype (st_code, stc_desc) VALUES ('ST1', 'MAJOR')")
        TestDb.Exec("INSERT INTO surmast (sr_code, src_desc) VALUES ('SR1', 'APPENDICECTOMY')")
        TestDb.Exec("INSERT INTO anestype (an_code, anc_desc) VALUES ('AN1', 'GENERAL')")
    End Sub

    <Fact>
    Public Sub RequestOfAnAdmittedPatientIsSavedAndListed()
        TestDb.StartPage()
        PutPatient(Nothing)

        Assert.Equal(True, New IPSurgeryRequestBLL().SaveSurgeryRequest(New List(Of IPSurgeryRequestDto) From {Request()}))
        Dim requests As DataTable = New IPSurgeryRequestBLL().GetMasterData("IP1")

        Assert.Equal(1, requests.Rows.Count)
        ' The first request after the tables are emptied is expected as the current year followed
        ' by 01000001.
        Assert.Equal(Date.Today.Year & "01000001", requests.Rows(0)("ReqNo"))
        Assert.Equal("APPENDICECTOMY", requests.Rows(0)("SurgeryName"))
        Assert.Equal("MAJOR", requests.Rows(0)("SURGERYTYPE"))
        Assert.Equal("GENERAL", requests.Rows(0)("AnsType"))
        Assert.Equal(SurgeryDay.ToString("dd/MM/yyyy") & " 02:30:00 PM", requests.Rows(0)("SurgeryDate"))
        Assert.Equal("MEERA NAIR", requests.Rows(0)("SurgenName2"))
        Assert.Equal("BINU JOSE", requests.Rows(0)("AnsDocName1"))
        ' Only D001 and D002 are given as surgeons, so the third surgeon column stays null.
        Assert.True(IsDBNull(requests.Rows(0)("SurgenCode3")))
        Assert.Equal("Requested", requests.Rows(0)("Requeststatus"))
        Assert.Equal("P1", TestDb.Rows("SELECT pt_no FROM patsurreqmast").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub RequestOfADischargedPatientIsRefused()
        TestDb.StartPage()
        PutPatient("R")

        ' Instead of True, the save answers with the status text Recovered for status R, and no
        ' request row is written.
        Assert.Equal("Recovered", New IPSurgeryRequestBLL().SaveSurgeryRequest(New List(Of IPSurgeryRequestDto) From {Request()}))

        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM patsurreqmast").Rows(0)(0))
    End Sub

End Class
