Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' EMRAppBLL.GetInpatientList: the doctor app's list of the user's inpatients - admissions of the
''' hospital under the doctors linked to the user (USERDRLINK, type D) with bed, ward, doctor and
''' department, by admission date; "admitted" leaves out those whose discharge has begun
''' (IPC_STATUS set) and doctors not linked to the user are never listed.
''' </summary>
Public Class EMRAppBLLTests

    <Fact>
    Public Sub ListsTheUsersAdmittedInpatients()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "admnreason", "nurstation", "bed", "salutation", "patient", "doctor", "speciality", "department", "pattype",
                     "userdrlink", "ippatientconsult", "ippatientrounds", "pat_dis_status")
        TestDb.Exec("INSERT INTO userdrlink (us_code, do_code, us_type, udc_opip) VALUES ('ADMN', 'D001', 'D', 'I')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', '01'), ('D002', 'MEERA NAIR', '01')")
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code) VALUES ('01', '01')")
        TestDb.Exec("INSERT INTO department (dp_code, dpc_desc) VALUES ('01', 'MEDICINE')")
        TestDb.Exec("INSERT INTO pattype (pt_code, ptc_desc) VALUES ('GEN', 'GENERAL')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO admnreason (rs_code, rsc_desc) VALUES ('R1', 'FEVER')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc, nsc_alias) VALUES ('N1', 'WARD A', 'WA')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'N1'), ('B2', '102', 'N1'), ('B3', '103', 'N1')")
        TestDb.Exec("INSERT INTO patient (pt_no, pt_code, ptc_ptname) VALUES ('P001', 'GEN', 'JOHN MATHEW'), ('P002', 'GEN', 'RAVI MENON'), ('P003', 'GEN', 'SARA THOMAS')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, ipd_date, ptc_ptname, bd_code, rs_code, sa_code, ipc_mhcode, ipc_status) VALUES " &
                    "('IP1', 'P001', 'D001', now() - interval '2 day', 'JOHN MATHEW', 'B1', 'R1', 'MR', '01', NULL), " &
                    "('IP2', 'P002', 'D001', now() - interval '1 day', 'RAVI MENON', 'B2', 'R1', 'MR', '01', 'D'), " &
                    "('IP3', 'P003', 'D002', now() - interval '1 day', 'SARA THOMAS', 'B3', 'R1', 'MR', '01', NULL)")

        Dim admitted As DataTable = New EMRAppBLL().GetInpatientList("ADMN", "01", admitPatient:=True)
        Dim all As DataTable = New EMRAppBLL().GetInpatientList("ADMN", "01", admitPatient:=True, dischargedPatient:=True)

        Assert.Equal({"IP1"}, admitted.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IP_NO"))).ToArray())
        Dim row = admitted.Rows(0)
        Assert.Equal("John Mathew", row("PTNAME"))
        Assert.Equal("101", row("BDC_NO"))
        Assert.Equal("WARD A", row("NURSTATION"))
        Assert.Equal("ANIL KUMAR", row("DOC_NAME"))
        Assert.Equal("MEDICINE", row("DPC_DESC"))
        Assert.Equal("FEVER", row("RSC_DESC"))
        Assert.Equal({"IP1", "IP2"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IP_NO"))).ToArray())
    End Sub

End Class
