' Seeds two OP visits of one patient, each with a reference from D001 to D002, then stores a reply
' on the first reference. It checks that the summary for V100 shows only that reference with its
' reply, and that the second reference keeps a NULL reply.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ReferenceRequestSummaryBLL.SaveReferredToDoctorRemarks stores the referred doctor's reply on the
''' reference request (VISITREQMAST); GetOPReferenceRequestSummary shows the OP visit's references
''' with both doctors and the reply.
''' </summary>
Public Class ReferenceRequestSummaryBLLTests

    <Fact>
    Public Sub ReplyIsStoredAndShownInTheVisitsSummary()
        TestDb.StartPage()
        TestDb.Empty("visitreqmast", "visitmast", "visitdetl", "doctor", "speciality", "multihospital")
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, vsc_ent) VALUES ('V100', 'C'), ('V101', 'C')")
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no) VALUES ('V100', 'P0001'), ('V101', 'P0001')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', '01'), ('D002', 'MEERA NAIR', '01')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc) VALUES ('01', 'GENERAL MEDICINE')")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc) VALUES ('01', 'GENERAL HOSPITAL')")
        ' Request type 'E' on the first request is shown as Emergency; the second request has no
        ' type.
        TestDb.Exec("INSERT INTO visitreqmast (vrq_slno, pt_no, vsc_slno, do_code, vrc_reqby, vrc_remarks, vrc_reqtype, vrc_mhcode) VALUES " &
                    "('0124000005', 'P0001', 'V100', 'D002', 'D001', 'KINDLY EVALUATE', 'E', '01'), ('0124000006', 'P0001', 'V101', 'D002', 'D001', 'REVIEW', NULL, '01')")

        ' The reply is located only by the request serial passed with the text.
        Dim saved = New ReferenceRequestSummaryBLL().SaveReferredToDoctorRemarks("0124000005", "ECG NORMAL, NO CARDIAC CAUSE")
        Dim summary As DataTable = New ReferenceRequestSummaryBLL().GetOPReferenceRequestSummary("P0001", "V100")

        Assert.True(saved)
        Assert.Equal(1, summary.Rows.Count)
        Assert.Equal("ECG NORMAL, NO CARDIAC CAUSE", summary.Rows(0)("VisitReplyRemark"))
        Assert.Equal("KINDLY EVALUATE", summary.Rows(0)("VisitRemark"))
        Assert.Equal("ANIL KUMAR", summary.Rows(0)("ReqByDocName"))
        Assert.Equal("MEERA NAIR", summary.Rows(0)("ReqToDocName"))
        Assert.Equal("Emergency", summary.Rows(0)("RequestType"))
        ' The other request, for the same patient and doctors, is left untouched.
        Assert.True(IsDBNull(TestDb.Rows("SELECT vrc_replyremarks FROM visitreqmast WHERE vrq_slno = '0124000006'").Rows(0)(0)))
    End Sub

End Class
