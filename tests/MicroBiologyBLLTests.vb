' Drives the microbiology and pathology request class against seeded tables. The lab-list fact
' shows that only uncancelled requests are listed. The save facts expect new codes to continue
' from the highest stored code, so each seeds rows for other patients, saves, and reads the
' request back through GetSpecimens or GetPathologyRequest. Edit mode reuses the same save call
' with PageMode E and the saved code. The pathology facts show that codes and updates stay within
' the page's hospital.
Imports System.Data
Imports System.Linq
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MicroBiologyBLL: a microbiology request (PATMICROBIOREQMST, next PMN_CODE) with its specimens
''' (PATMICROBIOREQDET) is saved for an in-patient and read back with the specimen names; saving it
''' again in edit mode replaces the specimens. A pathology request (PATHOLOGY, next PA_CODE) is saved, updated and read back.
''' </summary>
Public Class MicroBiologyBLLTests

    <Fact>
    Public Sub LabListShowsTheActiveMicrobiologyRequests()
        TestDb.StartPage()
        ' PR1 is live and PR2 is cancelled with prc_cancel Y; both ask for PD1, whose report type
        ' is M.
        TestDb.Empty("patprocdreqmst", "patprocdreqdet", "prodescription", "ipadmiss", "doctor", "patient", "salutation", "outlet", "patmicrobioreqmst")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, sa_code) VALUES ('P0001', 'MR')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ARUN')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, ipd_date) VALUES ('IP1', 'P0001', 'JOHN', '2024-03-01')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdc_reptype) VALUES ('PD1', 'BLOOD CULTURE', 'M')")
        TestDb.Exec("INSERT INTO patprocdreqmst (pr_slno, ip_no, pt_no, do_code, prd_date, prc_cancel) VALUES ('PR1', 'IP1', 'P0001', 'D001', '2024-03-05', NULL), ('PR2', 'IP1', 'P0001', 'D001', '2024-03-06', 'Y')")
        TestDb.Exec("INSERT INTO patprocdreqdet (pr_slno, pd_code) VALUES ('PR1', 'PD1'), ('PR2', 'PD1')")
        TestDb.Exec("INSERT INTO patmicrobioreqmst (pmn_code, pr_slno, pmc_patno, ip_no, pd_code, pmd_reqdate) VALUES (1, 'PR1', 'P0001', 'IP1', 'PD1', '2024-03-05'), (2, 'PR2', 'P0001', 'IP1', 'PD1', '2024-03-06')")

        ' The first argument is a filter added to the query and the second is the report type;
        ' only the uncancelled PR1 comes back.
        Dim listed As DataTable = New MicroBiologyBLL().LoadLabTestRequests("ip_no = 'IP1'", "M")

        Assert.Equal({"PR1"}, listed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PR_SLNO"))).ToArray())
    End Sub

    <Fact>
    Public Sub PathologyUpdateLeavesTheSameCodeOfAnotherHospital()
        TestDb.StartPage()
        TestDb.Empty("pathology")
        TestDb.Exec("INSERT INTO pathology (pa_code, pt_no, ip_no, pa_radiology, pat_mhcode) VALUES (1, 'P0009', 'IP9', 'CT: NORMAL', '02')")
        Dim request As New PathologyRequestDto With {.PatientNo = "P0001", .Ipno = "IP1", .DoctorCode = "D001", .Pdcode = "PD2", .PrSlno = "PR1", .RadioFindngs = "USG: 2 CM NODULE"}

        ' The only stored code, 1, belongs to hospital 02, so the save for the page's hospital
        ' also gets 1 rather than 2.
        Dim code = New MicroBiologyBLL().SavPathologyRequest(request)
        ' The update is keyed by code within the hospital, so hospital 02's row with the same code
        ' keeps its CT finding and only hospital 01's row takes the new one.
        Assert.True(New MicroBiologyBLL().UpdatePathologyRequest(request, code))

        Assert.Equal(1, code)
        Assert.Equal("CT: NORMAL", TestDb.Rows("SELECT pa_radiology FROM pathology WHERE pat_mhcode = '02'").Rows(0)(0))
        Assert.Equal("USG: 2 CM NODULE", TestDb.Rows("SELECT pa_radiology FROM pathology WHERE pat_mhcode = '01'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub RequestIsSavedReadBackAndEdited()
        TestDb.StartPage()
        TestDb.Empty("patmicrobioreqmst", "patmicrobioreqdet", "microbiology_specimens", "microbiology_special")
        TestDb.Exec("INSERT INTO microbiology_specimens (slno_specimens, description, type) VALUES (1, 'BLOOD', 'S'), (2, 'URINE', 'S'), (3, 'SPUTUM', 'S')")
        ' An existing request with code 7 makes the new one 8.
        TestDb.Exec("INSERT INTO patmicrobioreqmst (pmn_code, pmc_patno, ip_no, pd_code) VALUES (7, 'P0009', 'IP9', 'PD1')")
        Dim request As New MicroBiologyDTO With {.PageMode = "N", .PatientNo = "P0001", .IpNo = "IP1", .pdcode = "PD1", .OPIP = "I", .Docode = "D001",
            .Reqdate = New DateTime(2024, 3, 5, 10, 0, 0), .ReqType = "R", .ClinicalNotes = "FEVER", .AntiBioticUsed = "N", .PRSLno = ""}

        ' PageMode N inserts a new request with two specimens, and the blank remark on URINE is
        ' accepted.
        Assert.True(New MicroBiologyBLL().SaveMicroBiorequest(New List(Of MicroBiologyDTO) From {
            New MicroBiologyDTO With {.SpecimenNo = 1, .Remarks = "2 BOTTLES"}, New MicroBiologyDTO With {.SpecimenNo = 2, .Remarks = ""}}, request))
        Dim found As DataTable = New MicroBiologyBLL().GetSpecimens("PD1", "P0001", "IP1", "")

        ' The descriptions are sorted before comparing because the order of the specimen rows is
        ' not part of the check.
        Assert.Equal({"BLOOD", "URINE"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DESCRIPTION"))).OrderBy(Function(s) s).ToArray())
        Assert.Equal(8D, CDec(found.Rows(0)("PMN_CODE")))
        Assert.Equal("FEVER", found.Rows(0)("PMC_CLINICALNOTES"))
        Assert.Equal(New DateTime(2024, 3, 5, 10, 0, 0), found.Rows(0)("PMD_REQDATE"))
        ' The page user ADMN is stored on each specimen line, and lines are numbered from 1 within
        ' the request.
        Assert.Equal("ADMN", TestDb.Rows("SELECT pmc_uscode FROM patmicrobioreqdet WHERE pmn_code = 8 AND pmn_slno = 1").Rows(0)(0))

        ' Edit mode needs the code of the saved request, and the new list replaces both earlier
        ' specimens.
        request.PageMode = "E"
        request.PMNCode = 8
        request.ClinicalNotes = "HIGH FEVER"
        Assert.True(New MicroBiologyBLL().SaveMicroBiorequest(New List(Of MicroBiologyDTO) From {New MicroBiologyDTO With {.SpecimenNo = 3, .Remarks = ""}}, request))
        Dim edited As DataTable = New MicroBiologyBLL().GetSpecimens("PD1", "P0001", "IP1", "")
        Assert.Equal({"SPUTUM"}, edited.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DESCRIPTION"))).ToArray())
        Assert.Equal("HIGH FEVER", edited.Rows(0)("PMC_CLINICALNOTES"))
    End Sub

    <Fact>
    Public Sub PathologyRequestIsSavedReadBackAndUpdated()
        TestDb.StartPage()
        TestDb.Empty("pathology")
        ' Seeds ten earlier requests with codes 1 to 10 in hospital 01, so the next code is 11.
        TestDb.Exec("INSERT INTO pathology (pa_code, pt_no, ip_no, pat_mhcode) SELECT g, 'P0002', 'IP2', '01' FROM generate_series(1, 10) g")
        Dim request As New PathologyRequestDto With {.PatientNo = "P0001", .Ipno = "IP1", .DoctorCode = "D001", .Pdcode = "PD2", .PrSlno = "PR1", .History = "LUMP 2 MONTHS",
            .RadioFindngs = "USG: 2 CM NODULE", .Endoscopy = "NIL", .ClinicalDiagnsis = "FIBROADENOMA", .Specimen = "BREAST LUMP", .SpecimenOne = "EXCISION",
            .Comments = "URGENT", .OperationDate = New DateTime(2024, 3, 4, 15, 30, 0)}

        Dim code = New MicroBiologyBLL().SavPathologyRequest(request)
        request.RadioFindngs = "USG: 3 CM NODULE"
        Assert.True(New MicroBiologyBLL().UpdatePathologyRequest(request, code))
        ' The read-back takes patient, admission, procedure, doctor, request serial and code
        ' together, and returns the one matching row.
        Dim found As DataTable = New MicroBiologyBLL().GetPathologyRequest("P0001", "IP1", "PD2", "D001", "PR1", code)

        Assert.Equal(11, code)
        Assert.Equal(1, found.Rows.Count)
        ' The updated radiology finding comes back, with the other fields as first saved and the
        ' page user ADMN.
        Assert.Equal({"USG: 3 CM NODULE", "NIL", "FIBROADENOMA", "BREAST LUMP", "EXCISION", "URGENT", "ADMN"},
                     {found.Rows(0)("PA_RADIOLOGY"), found.Rows(0)("PA_ENDOSCOPY"), found.Rows(0)("PA_CLINICAL"), found.Rows(0)("PA_SPECMEN"), found.Rows(0)("PA_SPEC1"), found.Rows(0)("COMMENTS"), found.Rows(0)("US_CODE")})
        ' The operation date keeps its time of day.
        Assert.Equal(New DateTime(2024, 3, 4, 15, 30, 0), found.Rows(0)("SURGERY_DATE"))
    End Sub

End Class
