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
    Public Sub RequestIsSavedReadBackAndEdited()
        TestDb.StartPage()
        TestDb.Empty("patmicrobioreqmst", "patmicrobioreqdet", "microbiology_specimens", "microbiology_special")
        TestDb.Exec("INSERT INTO microbiology_specimens (slno_specimens, description, type) VALUES (1, 'BLOOD', 'S'), (2, 'URINE', 'S'), (3, 'SPUTUM', 'S')")
        TestDb.Exec("INSERT INTO patmicrobioreqmst (pmn_code, pmc_patno, ip_no, pd_code) VALUES (7, 'P0009', 'IP9', 'PD1')")
        Dim request As New MicroBiologyDTO With {.PageMode = "N", .PatientNo = "P0001", .IpNo = "IP1", .pdcode = "PD1", .OPIP = "I", .Docode = "D001",
            .Reqdate = New DateTime(2024, 3, 5, 10, 0, 0), .ReqType = "R", .ClinicalNotes = "FEVER", .AntiBioticUsed = "N", .PRSLno = ""}

        Assert.True(New MicroBiologyBLL().SaveMicroBiorequest(New List(Of MicroBiologyDTO) From {
            New MicroBiologyDTO With {.SpecimenNo = 1, .Remarks = "2 BOTTLES"}, New MicroBiologyDTO With {.SpecimenNo = 2, .Remarks = ""}}, request))
        Dim found As DataTable = New MicroBiologyBLL().GetSpecimens("PD1", "P0001", "IP1", "")

        Assert.Equal({"BLOOD", "URINE"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DESCRIPTION"))).OrderBy(Function(s) s).ToArray())
        Assert.Equal(8D, CDec(found.Rows(0)("PMN_CODE")))
        Assert.Equal("FEVER", found.Rows(0)("PMC_CLINICALNOTES"))
        Assert.Equal(New DateTime(2024, 3, 5, 10, 0, 0), found.Rows(0)("PMD_REQDATE"))
        Assert.Equal("ADMN", TestDb.Rows("SELECT pmc_uscode FROM patmicrobioreqdet WHERE pmn_code = 8 AND pmn_slno = 1").Rows(0)(0))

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
        TestDb.Exec("INSERT INTO pathology (pa_code, pt_no, ip_no, pat_mhcode) SELECT g, 'P0002', 'IP2', '01' FROM generate_series(1, 10) g")
        Dim request As New PathologyRequestDto With {.PatientNo = "P0001", .Ipno = "IP1", .DoctorCode = "D001", .Pdcode = "PD2", .PrSlno = "PR1", .History = "LUMP 2 MONTHS",
            .RadioFindngs = "USG: 2 CM NODULE", .Endoscopy = "NIL", .ClinicalDiagnsis = "FIBROADENOMA", .Specimen = "BREAST LUMP", .SpecimenOne = "EXCISION",
            .Comments = "URGENT", .OperationDate = New DateTime(2024, 3, 4, 15, 30, 0)}

        Dim code = New MicroBiologyBLL().SavPathologyRequest(request)
        request.RadioFindngs = "USG: 3 CM NODULE"
        Assert.True(New MicroBiologyBLL().UpdatePathologyRequest(request, code))
        Dim found As DataTable = New MicroBiologyBLL().GetPathologyRequest("P0001", "IP1", "PD2", "D001", "PR1", code)

        Assert.Equal(11, code)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal({"USG: 3 CM NODULE", "NIL", "FIBROADENOMA", "BREAST LUMP", "EXCISION", "URGENT", "ADMN"},
                     {found.Rows(0)("PA_RADIOLOGY"), found.Rows(0)("PA_ENDOSCOPY"), found.Rows(0)("PA_CLINICAL"), found.Rows(0)("PA_SPECMEN"), found.Rows(0)("PA_SPEC1"), found.Rows(0)("COMMENTS"), found.Rows(0)("US_CODE")})
        Assert.Equal(New DateTime(2024, 3, 4, 15, 30, 0), found.Rows(0)("SURGERY_DATE"))
    End Sub

End Class
