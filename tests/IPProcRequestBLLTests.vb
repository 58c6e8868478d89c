' Checks procedure requests of an admitted patient against a database that each test first empties
' and seeds through TestDb. Request builds the shared header and Procedure builds one line. Saving
' twice with the same header on the same day shows whether the second save joins the first
' request. The first test saves, lists through GetMasterDataByPatientNoandId and reads the tables
' directly. The second test seeds requests by hand and asks which one is the latest.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPProcRequestBLL.SaveProcedureRequest: a ward requests procedures for an admitted patient
''' (PATPROCDREQMST with the admission's insurance, PATPROCDREQDET per procedure); a further request
''' the same day for the same doctor and lab joins the day's open request. GetMasterDataByPatientNoandId
''' lists the admission's requests.
''' </summary>
Public Class IPProcRequestBLLTests

    ''' <summary>
    ''' Header fields shared by both saves of a test; keeping doctor D001 and lab LB1 the same in
    ''' both saves is what lets them fall into one request.
    ''' </summary>
    Private Function Request() As ProcedureRequestDto
        Return New ProcedureRequestDto With {.PatientNo = "P1", .IpNo = "IP1", .DoctorCode = "D001", .BedCode = "B1", .LabCode = "LB1", .OuCode = "NS1",
            .UserCode = "ADMN", .MultiHospitalCode = "01", .ModuleCode = "NS", .PackageCode = ""}
    End Function

    Private Function Procedure(ByVal code As String) As ProcedureRequestDto
        Return New ProcedureRequestDto With {.ProcCode = code, .Qty = "1", .ReqDate = Date.Today, .Priority = "H", .ItemSlno = 1}
    End Function

    <Fact>
    Public Sub SameDayRequestsGoUnderOneRequestOfTheAdmission()
        TestDb.StartPage()
        ' Emptying these tables makes this the first request of the year, and leaves the seeded
        ' doctor, lab and user names as the only ones the listing can show.
        TestDb.Empty("patprocdreqmst", "patprocdreqdet", "ipadmiss", "doctor", "billcounter", "users", "outlet", "applog")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ins_slno) VALUES ('IP1', 'P1', '15')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO billcounter (ou_code, bcc_desc) VALUES ('LB1', 'MAIN LAB')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")

        Assert.True(New IPProcRequestBLL().SaveProcedureRequest(Request(), New List(Of ProcedureRequestDto) From {Procedure("PD1")}))
        Assert.True(New IPProcRequestBLL().SaveProcedureRequest(Request(), New List(Of ProcedureRequestDto) From {Procedure("PD2")}))
        Dim requests As DataTable = New IPProcRequestBLL().GetMasterDataByPatientNoandId("P1", "IP1")

        ' With the tables emptied, the one request is expected to carry the current year followed
        ' by 000001.
        Dim requestNo = Date.Today.Year & "000001"
        Assert.Equal(1, requests.Rows.Count)
        Assert.Equal(requestNo, requests.Rows(0)("ReqNo"))
        Assert.Equal("ANIL KUMAR", requests.Rows(0)("DoctorName"))
        Assert.Equal("MAIN LAB", requests.Rows(0)("OutletName"))
        Assert.Equal("N", requests.Rows(0)("PRC_CANCEL"))
        ' The master row takes the admission's ins_slno, 15, which the request DTO does not carry.
        Assert.Equal("15", TestDb.Rows("SELECT ins_slno FROM patprocdreqmst").Rows(0)(0))
        ' Both procedures, from two separate saves, hang under the one request number; count(*)
        ' comes back as a Long, hence 2L.
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM patprocdreqdet WHERE pr_slno = $1 AND pd_code IN ('PD1', 'PD2')", requestNo).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub LatestRequestOfTheAdmissionIsFoundAmongSeveral()
        TestDb.StartPage()
        TestDb.Empty("patprocdreqmst", "patprocdreqdet")
        ' IP1 has 2026000001 and 2026000002, while the higher 2026000003 belongs to IP0, so the
        ' expected answer shows the lookup keeps to the admission.
        TestDb.Exec("INSERT INTO patprocdreqmst (pr_slno, ip_no, pt_no) VALUES ('2026000001', 'IP1', 'P1'), ('2026000002', 'IP1', 'P1'), ('2026000003', 'IP0', 'P1')")
        TestDb.Exec("INSERT INTO patprocdreqdet (pr_slno, pd_code) VALUES ('2026000001', 'PD1'), ('2026000002', 'PD2'), ('2026000003', 'PD3')")

        Dim found As DataTable = New IPProcRequestBLL().GetProcedNumberStauts("P1", "IP1")

        Assert.Equal("2026000002", found.Rows(0)("rec_exists"))
    End Sub

End Class
