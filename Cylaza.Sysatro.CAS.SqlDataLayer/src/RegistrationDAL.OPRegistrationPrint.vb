' Builds the data for printing an outpatient registration token or receipt, and records how many
' times a receipt has been printed. OPRegistrationPrint reads a payroll flag for the session's
' hospital code. It then chooses one of four Oracle queries, depending on whether a receipt serial
' and a visit serial are supplied, and loads the rows into a DataTable. For the two receipt-based
' queries it then marks the receipt as printed, or raises its copy counter, inside the same
' transaction. OpPrintCopy overwrites that copy counter directly. Both methods open their own
' OleDb connection from AppSettings, log failures through SaveTextToFile, and rethrow them wrapped
' in a new exception.
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class RegistrationDAL

#Region "Token Printing"
    ''' <summary>
    ''' Returns one row per receipt detail line, or a single patient-level row, for a token or
    ''' receipt print. A Nothing argument compares equal to "" in VB string comparison, so Nothing
    ''' and empty select the same branch. Only the two branches that have a receipt serial change
    ''' data: they update RECEIPTMAST for that serial after the rows are read.
    ''' </summary>
    Public Function OPRegistrationPrint(ByVal rpcslno As String, ByVal ptno As String, Optional ByVal vscslno As String = "") As DataTable
        Dim objpat As AppSettings = New AppSettings()
        Dim conn As New OleDb.OleDbConnection()
        Dim cmd As New OleDb.OleDbCommand()
        Dim Trans As OleDb.OleDbTransaction = Nothing
        Dim lst As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim query As String = ""
        ' Counts which branch ran. It is raised only by the two receipt branches, and a value
        ' above zero is what enables the print-tracking update after loading.
        Dim loadfalg As Double = 0
        ' Defaults to "N". If the parameter query returns no row, ExecuteScalar gives Nothing,
        ' which also fails the = "Y" test, so EmpName stays an empty literal.
        Dim payrolldtl As String = "N"
        Try
            conn.ConnectionString = objpat.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' Every read below runs inside this transaction. It is committed only after the
            ' print-tracking update. The other paths just close the connection.
            Trans = conn.BeginTransaction
            cmd.Transaction = Trans

            ' nvl turns a null OPC_PAYROLL into 'N', so only an explicit 'Y' adds the
            ' employee-name subquery.
            query = " select nvl(OPC_PAYROLL,'N') OPC_PAYROLL from vw_opparam where  MH_CODE=?"
            cmd.CommandText = query
            ' OleDb binds "?" placeholders by position, and the parameter name is ignored.
            ' Convert.ToString gives "" when the session has no HoCode.
            cmd.Parameters.AddWithValue("hocode", Convert.ToString(Web.HttpContext.Current.Session("HoCode")))
            payrolldtl = cmd.ExecuteScalar
            ' Clearing is required because the command object is reused. Otherwise this parameter
            ' would bind to the first "?" of the main query.
            cmd.Parameters.Clear()

            ' Receipt plus visit. Here visitmast and visitdetl are inner-joined, so a receipt with
            ' no matching visit detail for the line's doctor yields no rows.
            If rpcslno <> "" And vscslno <> "" Then
                query = " SELECT   patient.sa_code, INITCAP (patient.ptc_ptname),INITCAP (patient.ptc_loadd1)ptc_loadd1, INITCAP (patient.ptc_loadd2)ptc_loadd2, "
                query = query + " INITCAP (patient.ptc_loadd3)ptc_loadd3, INITCAP(patient.ptc_loadd4) ptc_loadd4, patient.ptc_lopin,patient.ptc_lophone, patient.ptc_sex, patient.ptd_dob, "
                query = query + "  patient.ptd_date, patient.ptn_yearage, patient.ptn_monthage, patient.ptn_dayage, patient.ptc_insurance,SAC_ALIAS||' '|| patient.PTC_PTNAME PTC_NAME, "
                ' Age text is the largest non-zero unit plus the sex. For example, year 0, month
                ' 5, sex 'F' gives "5M/Female", and year 34, sex 'M' gives "34Y/Male". With all
                ' ages zero or null it gives a space and then the sex word. Any code other than M,
                ' F or T reads "Other".
                query = query + "  (decode(nvl(ptN_YEARAGE,0),0,decode(nvl(ptN_MONTHAGE,0),0, decode(nvl(ptN_DAYAGE,0),0,' ',to_char(ptN_DAYAGE)||'D/') ,to_char(ptN_MONTHAGE) ||'M/') ,to_char(ptN_YEARAGE) ||'Y/')|| "
                query = query + "decode(PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') )Age, patient.ptc_insurancecompany, receiptmast.us_code, patient.vsc_slno,receiptmast.rpc_slno,patient.pt_no,PATIENT.PTC_MOBILE ,nvl( VISITMAST.VSC_CANCEL,'N')  VSC_CANCEL, "
                query = query + "  ptc_nationality, receiptmast.rp_no, receiptmast.rpd_date,receiptmast.rpc_cacr, receiptdetl.do_code, receiptdetl.pd_code, "
                query = query + " receiptdetl.pd_code pdcd, receiptdetl.rpn_disamt, INITCAP (salutation.sac_alias), receiptdetl.rpn_disper, "
                query = query + " receiptdetl.rpn_netamt, INITCAP (prodescription.pdc_desc) pdc_desc,prodescription.pdc_alias, INITCAP (procategory.pcc_alias) pcc_alias, "
                query = query + " receiptdetl.rpn_groamt,NVL (receiptmast.rpn_totcopayment, 0) rpn_totcopayment,NVL (receiptmast.rpn_ptpayable, 0) rpn_ptpayable, "
                query = query + " NVL (receiptmast.rpn_credit, 0) rpn_credit,NVL (receiptdetl.rpc_scheme, 0) rpc_scheme,NVL (receiptmast.rpn_totdeduct, 0) rpn_totdeduct, "
                query = query + " receiptmast.sc_code, INITCAP (currancy), INITCAP (cnc_desc)cnc_desc,INITCAP (usc_name)USC_ALIAS, vsn_token, vsd_apptime, receiptmast.cu_code, "
                query = query + "  INITCAP (doc_name)doc_name,doctor.doc_qual,VSN_SERIALNO,PTC_STANDBY,OPC_TOKEN_CHK,visitdetl.vsc_roomcode,NVL(patient.ptc_mlc,'N') ptc_mlc,pattype.ptc_desc,rpc_no,rpc_cardno, "
                query = query + " nvl(receiptmast.RPN_CASH,0)RPN_CASH,nvl(receiptmast.RPN_CHEQUE,0)RPN_CHEQUE,nvl(receiptmast.RPN_CARD,0)RPN_CARD ,initcap ( department.DPC_DESC )DPC_DESC, INITCAP (department.DPC_ALIAS) DPC_ALIAS,CONSULTINGROOMMASTER.CRC_DESC, (select  s.SAC_DESC  from salutation s where s.SA_CODE =DOCTOR.SA_CODE) docsalu  "
                query = query + " ,CUSTOMER.CUC_NAME ,   receiptmast.RPC_COLLPRINT, SCHEMEMAST.scc_desc,receiptdetl.RPC_CODE,NVL(receiptmast.rpn_printcopy,1) rpn_printcopy,Nvl(Opadvance.Arn_Amount,0) Advance,Tax.Txc_Desc,Nvl(receiptdetl.Rpn_Tottax,0) Tottax,visitmast.vsc_ent, "
                query = query + " (select CSC_DESC from csession where cs_code=visitdetl.cs_code) sessionName,nvl(receiptmast.rpn_advamount,0) rpn_advamount,visitmast.VSC_USERREMARKS UserRemarks,visitmast.vsd_date, "
                query = query + "Patient.Ptc_Empid EmployeeID,receiptmast.rpc_billnoprefix, "
                ' Both arms produce a column named EmpName, so the result has the same shape
                ' whatever the flag is. The subquery matches employee and patient ids after
                ' trimming both.
                If payrolldtl = "Y" Then
                    query = query + "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Patient.Ptc_Empid)) EmpName "
                Else
                    query = query + "'' EmpName "
                End If
                ' Old-style Oracle joins are used, and "(+)" marks the optional side of an outer
                ' join. Doctor, speciality, department, room, customer, scheme, advance and tax
                ' therefore may be missing without dropping the line.
                query = query + "    FROM patient, receiptmast,receiptdetl,salutation,prodescription, visitmast,visitdetl,procategory,progroup, hospital,opcounter,users,doctor,vw_opparam, pattype, department ,  speciality, CONSULTINGROOMMASTER,  customer, schememast,Opadvance,Tax "
                query = query + "   WHERE patient.pt_no = receiptmast.pt_no AND patient.sa_code = salutation.sa_code AND receiptmast.rpc_slno = receiptdetl.rpc_slno "
                query = query + "     AND receiptdetl.do_code = doctor.do_code(+) AND receiptdetl.do_code = visitdetl.do_code AND opcounter.cn_code = receiptmast.cn_code "
                ' The receipt serial is the first "?" here, so its parameter is added immediately
                ' after this fragment. Keeping the adds next to their fragments preserves the
                ' positional order: rpcslno, then ptno.
                query = query + "      AND receiptmast.rpc_slno = ? AND users.us_code = receiptmast.us_code  AND visitdetl.vsc_slno = visitmast.vsc_slno "
                cmd.Parameters.AddWithValue("rpcslno", If(rpcslno, ""))
                query = query + "   AND visitmast.rpc_slno = receiptmast.rpc_slno AND patient.pt_no = ?  AND (progroup.pc_code = procategory.pc_code) "
                cmd.Parameters.AddWithValue("ptno", If(ptno, ""))
                query = query + "      AND (prodescription.pg_code = progroup.pg_code)   AND receiptdetl.pd_code = prodescription.pd_code "
                query = query + "      AND receiptmast.mh_code = VW_OPPARAM.mh_code "
                query = query + "   And patient.pt_code = pattype.pt_code and department.DP_CODE(+) =speciality.dp_code and doctor.SP_CODE =speciality.sp_code(+)   and CONSULTINGROOMMASTER.CRC_CODE(+) =visitdetl.vsc_roomcode  "
                query = query + "  and CUSTOMER.CU_CODE (+)= receiptmast.cu_code And Tax.Tx_Code(+) = Receiptdetl.Rpc_Taxcode "
                ' Rows come back in receipt detail order (rpc_cnt), so the first row carries the
                ' receipt-level values read after loading.
                query = query + "         and SCHEMEMAST.sc_code (+)=receiptmast.sc_code And Receiptmast.Rpc_Arslno = Opadvance.Ar_Slno(+)  ORDER BY receiptdetl.rpc_cnt "
                ' Marks this as a receipt print, so the RECEIPTMAST print-tracking update runs.
                loadfalg = loadfalg + 1
            ElseIf vscslno = "" And rpcslno <> "" Then
                query = " SELECT   patient.sa_code, INITCAP (patient.ptc_ptname),INITCAP (patient.ptc_loadd1)ptc_loadd1, INITCAP (patient.ptc_loadd2)ptc_loadd2, "
                query = query + " INITCAP (patient.ptc_loadd3)ptc_loadd3, INITCAP(patient.ptc_loadd4) ptc_loadd4, patient.ptc_lopin,patient.ptc_lophone, patient.ptc_sex, patient.ptd_dob, "
                query = query + "  patient.ptd_date, patient.ptn_yearage, patient.ptn_monthage, patient.ptn_dayage, patient.ptc_insurance,SAC_ALIAS||' '|| patient.PTC_PTNAME PTC_NAME, "
                query = query + "  (decode(nvl(ptN_YEARAGE,0),0,decode(nvl(ptN_MONTHAGE,0),0, decode(nvl(ptN_DAYAGE,0),0,' ',to_char(ptN_DAYAGE)||'D/') ,to_char(ptN_MONTHAGE) ||'M/') ,to_char(ptN_YEARAGE) ||'Y/')|| "
                query = query + "decode(PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') )Age, patient.ptc_insurancecompany, receiptmast.us_code, patient.vsc_slno,receiptmast.rpc_slno, patient.pt_no,PATIENT.PTC_MOBILE ,nvl( VISITMAST.VSC_CANCEL,'N')  VSC_CANCEL, "
                query = query + "  ptc_nationality, receiptmast.rp_no, receiptmast.rpd_date,receiptmast.rpc_cacr, receiptdetl.do_code, receiptdetl.pd_code, "
                query = query + " receiptdetl.pd_code pdcd, receiptdetl.rpn_disamt, INITCAP (salutation.sac_alias), receiptdetl.rpn_disper, "
                query = query + " receiptdetl.rpn_netamt, INITCAP (prodescription.pdc_desc) pdc_desc,prodescription.pdc_alias, INITCAP (procategory.pcc_alias) pcc_alias, "
                query = query + " receiptdetl.rpn_groamt,NVL (receiptmast.rpn_totcopayment, 0) rpn_totcopayment,NVL (receiptmast.rpn_ptpayable, 0) rpn_ptpayable, "
                query = query + " NVL (receiptmast.rpn_credit, 0) rpn_credit,NVL (receiptdetl.rpc_scheme, 0) rpc_scheme,NVL (receiptmast.rpn_totdeduct, 0) rpn_totdeduct, "
                query = query + " receiptmast.sc_code, INITCAP (currancy), INITCAP (cnc_desc)cnc_desc,INITCAP (usc_name)USC_ALIAS, vsn_token, vsd_apptime, receiptmast.cu_code, "
                query = query + "  INITCAP (doc_name)doc_name,doctor.doc_qual,VSN_SERIALNO,PTC_STANDBY,VW_OPPARAM.OPC_TOKEN_CHK,visitdetl.vsc_roomcode,NVL(patient.ptc_mlc,'N') ptc_mlc,pattype.ptc_desc,rpc_no,rpc_cardno, "
                query = query + " nvl(receiptmast.RPN_CASH,0)RPN_CASH,nvl(receiptmast.RPN_CHEQUE,0)RPN_CHEQUE,nvl(receiptmast.RPN_CARD,0)RPN_CARD ,initcap ( department.DPC_DESC )DPC_DESC, INITCAP (department.DPC_ALIAS) DPC_ALIAS,CONSULTINGROOMMASTER.CRC_DESC, (select  s.SAC_DESC  from salutation s where s.SA_CODE =DOCTOR.SA_CODE) docsalu  "
                ' Without a visit row, vsc_ent and vsd_date fall back to the receipt's RPC_ENT and
                ' RPD_DATE, so those columns are still filled.
                query = query + " ,CUSTOMER.CUC_NAME , SCHEMEMAST.scc_desc,   receiptmast.RPC_COLLPRINT,receiptdetl.RPC_CODE,NVL(receiptmast.rpn_printcopy,1) rpn_printcopy,Nvl(Opadvance.Arn_Amount,0) Advance,Tax.Txc_Desc,Nvl(receiptdetl.Rpn_Tottax,0) Tottax,nvl(visitmast.vsc_ent,receiptmast.RPC_ENT) vsc_ent , "
                query = query + " (select CSC_DESC from csession where cs_code=visitdetl.cs_code) sessionName,nvl(receiptmast.rpn_advamount,0) rpn_advamount,visitmast.VSC_USERREMARKS UserRemarks,nvl(visitmast.vsd_date,receiptmast.RPD_DATE) vsd_date,  "
                query = query + "Patient.Ptc_Empid EmployeeID,receiptmast.rpc_billnoprefix, "
                If payrolldtl = "Y" Then
                    query = query + "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Patient.Ptc_Empid)) EmpName "
                Else
                    query = query + "'' EmpName "
                End If
                query = query + "    FROM patient, receiptmast,receiptdetl,salutation,prodescription, visitmast,visitdetl,procategory,progroup, hospital,opcounter,users,doctor,VW_OPPARAM, pattype, department ,  speciality, CONSULTINGROOMMASTER,  customer, schememast,Opadvance,Tax "
                query = query + "   WHERE patient.pt_no = receiptmast.pt_no AND patient.sa_code = salutation.sa_code AND receiptmast.rpc_slno = receiptdetl.rpc_slno "
                ' Both visitdetl joins carry "(+)", which lets receipt lines for doctors with no
                ' visit detail survive.
                query = query + "     AND receiptdetl.do_code = doctor.do_code(+) AND receiptdetl.do_code = visitdetl.do_code(+) AND opcounter.cn_code = receiptmast.cn_code "
                query = query + "      AND receiptmast.rpc_slno = ? AND users.us_code = receiptmast.us_code  AND visitdetl.vsc_slno(+) = visitmast.vsc_slno "
                cmd.Parameters.AddWithValue("rpcslno", If(rpcslno, ""))
                query = query + "   AND visitmast.rpc_slno(+) = receiptmast.rpc_slno AND patient.pt_no = ?  AND (progroup.pc_code = procategory.pc_code) "
                cmd.Parameters.AddWithValue("ptno", If(ptno, ""))
                query = query + "      AND (prodescription.pg_code = progroup.pg_code)   AND receiptdetl.pd_code = prodescription.pd_code "
                query = query + "      AND receiptmast.mh_code = VW_OPPARAM.mh_code "
                query = query + "   And patient.pt_code = pattype.pt_code and department.DP_CODE(+) =speciality.dp_code and doctor.SP_CODE =speciality.sp_code(+)   and CONSULTINGROOMMASTER.CRC_CODE(+) =visitdetl.vsc_roomcode  "
                query = query + "  and CUSTOMER.CU_CODE (+)= receiptmast.cu_code  And Tax.Tx_Code(+) = Receiptdetl.Rpc_Taxcode "
                query = query + "         and SCHEMEMAST.sc_code (+)=receiptmast.sc_code And Receiptmast.Rpc_Arslno = Opadvance.Ar_Slno(+) ORDER BY receiptdetl.rpc_cnt "
                ' Also counted as a receipt print, so this path updates RECEIPTMAST as well.
                loadfalg = loadfalg + 1
            ElseIf vscslno <> "" And rpcslno = "" Then
                ' Receipt columns are filled with literals ('Null', 'Nil', 0, 'Consultation Fee')
                ' under the same aliases the receipt queries use. rpd_date is the latest
                ' actfeedetails date for this patient and doctor, or the visit date when there is
                ' none.
                query = "SELECT   patient.sa_code, INITCAP (patient.ptc_ptname),INITCAP (patient.ptc_loadd1)ptc_loadd1, INITCAP (patient.ptc_loadd2)ptc_loadd2,INITCAP (patient.ptc_loadd3)ptc_loadd3, INITCAP(patient.ptc_loadd4) ptc_loadd4, patient.ptc_lopin,patient.ptc_lophone, patient.ptc_sex, patient.ptd_dob, patient.ptd_date, patient.ptn_yearage, patient.ptn_monthage, patient.ptn_dayage, patient.ptc_insurance,SAC_ALIAS||' '|| patient.PTC_PTNAME PTC_NAME, (decode(nvl(ptN_YEARAGE,0),0,decode(nvl(ptN_MONTHAGE,0),0, decode(nvl(ptN_DAYAGE,0),0,' ',to_char(ptN_DAYAGE)||'D/') ,to_char(ptN_MONTHAGE) ||'M/') ,to_char(ptN_YEARAGE) ||'Y/')|| decode(PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') )Age, patient.ptc_insurancecompany, visitmast.us_code, patient.vsc_slno,'null' rpc_slno, patient.pt_no,PATIENT.PTC_MOBILE ,nvl( VISITMAST.VSC_CANCEL,'N')  VSC_CANCEL, ptc_nationality, 'Nil' rp_no,nvl((select max(actfeedetails.vsd_date) from actfeedetails  where actfeedetails.pt_no=visitdetl.pt_no  and actfeedetails.do_code=visitdetl.do_code),visitmast.vsd_date) rpd_date, nvl(visitdetl.rpc_cacr,'Null') rpc_cacr, visitdetl.do_code, 'Null' pd_code, 'Null' pdcd, 0 rpn_disamt, INITCAP (salutation.sac_alias), 0 rpn_disper, 0 rpn_netamt, 'Consultation Fee' pdc_desc,'Nil' pdc_alias, 'Nil'  pcc_alias, 0 rpn_groamt,0 rpn_totcopayment,0 rpn_ptpayable, 0 rpn_credit,Null rpc_scheme,0 rpn_totdeduct, Visitmast.sc_code, INITCAP (currancy), INITCAP (cnc_desc)cnc_desc,INITCAP (usc_name)USC_ALIAS, vsn_token, vsd_apptime, 'Null' cu_code, INITCAP (doc_name)doc_name,doctor.doc_qual,VSN_SERIALNO,PTC_STANDBY,OPC_TOKEN_CHK,visitdetl.vsc_roomcode,NVL(patient.ptc_mlc,'N') ptc_mlc,pattype.ptc_desc,'Null' rpc_no,'Null' rpc_cardno, 0 RPN_CASH,0 RPN_CHEQUE,0 RPN_CARD ,initcap ( department.DPC_DESC )DPC_DESC, INITCAP (department.DPC_ALIAS) DPC_ALIAS,CONSULTINGROOMMASTER.CRC_DESC, (select  s.SAC_DESC  from salutation s where s.SA_CODE =DOCTOR.SA_CODE) docsalu  ,'Null' CUC_NAME , SCHEMEMAST.scc_desc,'N' RPC_COLLPRINT,'Null' RPC_CODE,1 rpn_printcopy,0 Advance,'' Txc_Desc,0 Tottax,visitmast.vsc_ent, (select CSC_DESC from csession where cs_code=visitdetl.cs_code) sessionName,0 rpn_advamount,visitmast.VSC_USERREMARKS UserRemarks,visitmast.vsd_date,  "
                query = query + "Patient.Ptc_Empid EmployeeID,'' rpc_billnoprefix, "
                If payrolldtl = "Y" Then
                    query = query + "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Patient.Ptc_Empid)) EmpName "
                Else
                    query = query + "'' EmpName "
                End If
                query = query + "FROM patient, salutation, visitmast, visitdetl, hospital, opcounter, users, doctor, vw_opparam, pattype, department, speciality, CONSULTINGROOMMASTER, schememast  WHERE patient.pt_no = visitmast.pt_no And patient.sa_code = salutation.sa_code  AND visitdetl.do_code = doctor.do_code  AND opcounter.cn_code = visitmast.cn_code "
                ' Positional order here is visit serial first, then patient number, which matches
                ' the two adds that follow.
                query = query + "And Visitmast.Vsc_Slno = ?  AND Visitmast.mh_code = VW_OPPARAM.mh_code AND users.us_code = visitmast.us_code  AND visitdetl.vsc_slno = visitmast.vsc_slno AND patient.pt_no = ? "
                cmd.Parameters.AddWithValue("vscslno", If(vscslno, ""))
                cmd.Parameters.AddWithValue("ptno", If(ptno, ""))
                query = query + " And patient.pt_code = pattype.pt_code and department.DP_CODE(+) =speciality.dp_code and doctor.SP_CODE =speciality.sp_code(+)   and CONSULTINGROOMMASTER.CRC_CODE(+) =visitdetl.vsc_roomcode  and SCHEMEMAST.sc_code (+)=visitmast.sc_code order by rpc_cnt"
            Else
                ' Neither serial is given, so this is a patient-only row. Every visit and receipt
                ' column is a placeholder, and both dates are Sysdate. Rpn_Printcopy is the text
                ' 'Null' in this branch, but it is never read because loadfalg stays zero.
                query = "Select Patient.Sa_Code, Initcap (Patient.Ptc_Ptname),Initcap (Patient.Ptc_Loadd1)Ptc_Loadd1,  Initcap (Patient.Ptc_Loadd2)Ptc_Loadd2,  Initcap (Patient.Ptc_Loadd3)Ptc_Loadd3,  Initcap(Patient.Ptc_Loadd4) Ptc_Loadd4, Patient.Ptc_Lopin,Patient.Ptc_Lophone,  Patient.Ptc_Sex, Patient.Ptd_Dob,   Patient.Ptd_Date, Patient.Ptn_Yearage, Patient.Ptn_Monthage,  Patient.Ptn_Dayage, Patient.Ptc_Insurance,Sac_Alias||' '|| Patient.Ptc_Ptname Ptc_Name,  (Decode(Nvl(Ptn_Yearage,0),0,Decode(Nvl(Ptn_Monthage,0),0, Decode(Nvl(Ptn_Dayage,0),0,' ',To_Char(Ptn_Dayage)||'D/') ,  To_Char(Ptn_Monthage) ||'M/') ,To_Char(Ptn_Yearage) ||'Y/')|| decode(PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') )Age,  Patient.Ptc_Insurancecompany,Patient.Us_Code, Patient.Vsc_Slno,'Null' Rpc_Slno,  Patient.Pt_No,Patient.Ptc_Mobile ,Ptc_Nationality,'Nil' Rp_No,  Sysdate Rpd_Date, 'Null' Rpc_Cacr,'Null' Do_Code, 'Null' Pd_Code,  'Null' Pdcd,0 Rpn_Disamt, Initcap (Salutation.Sac_Alias),  0 Rpn_Disper,0 Rpn_Netamt,'Null' Pdc_Desc,  'Null' Pdc_Alias,'Null' Pcc_Alias,0 Rpn_Groamt,'Null'  VSC_CANCEL,  0 Rpn_Totcopayment,0 Rpn_Ptpayable,  0 Rpn_Credit,'Null' Rpc_Scheme,  0 Rpn_Totdeduct,'Null' Sc_Code, Initcap (Currancy),  'Null'  Cnc_Desc,Initcap(Usc_Name) Usc_Alias,'Nil' Vsn_Token,'Nil' Vsd_Apptime, 'Null' Cu_Code,  'Nil' Doc_Name,'' doc_qual,'Null' Vsn_Serialno,'Null' Ptc_Standby,VW_OPPARAM.Opc_Token_Chk,'Null' Vsc_Roomcode,  Nvl(Patient.Ptc_Mlc,'N') Ptc_Mlc,Pattype.Ptc_Desc,'Null' Rpc_No,'Null' Rpc_Cardno,0 Rpn_Cash,  0 Rpn_Cheque,0 Rpn_Card ,'Nil' Dpc_Desc,  'Null' Dpc_Alias,'Nil' Crc_Desc,  'Null' Docsalu   ,  'Null' Cuc_Name , 'Null' Scc_Desc,'N' RPC_COLLPRINT,'Null' Rpc_Code,'Null' Rpn_Printcopy,0 Advance,'' Txc_Desc,0 Tottax ,'' vsc_ent,'' sessionName, 0 rpn_advamount,'' UserRemarks,Sysdate vsd_date,  "
                query = query + "Patient.Ptc_Empid EmployeeID,'' rpc_billnoprefix, "
                If payrolldtl = "Y" Then
                    query = query + "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Patient.Ptc_Empid)) EmpName "
                Else
                    query = query + "'' EmpName "
                End If
                query = query + " From Patient,Salutation,Hospital,VW_OPPARAM,Pattype,Users "
                query = query + " Where Patient.Sa_Code = Salutation.Sa_Code And Patient.Us_Code = Users.Us_Code "
                ' Patient number binds before the session hospital code, which restricts the
                ' parameter view to the current hospital.
                query = query + " And Patient.Pt_No = ? " & " And VW_OPPARAM.MH_CODE = ? "
                cmd.Parameters.AddWithValue("ptno", If(ptno, ""))
                cmd.Parameters.AddWithValue("hocode", Convert.ToString(Web.HttpContext.Current.Session("HoCode")))
                query = query + " And Patient.Pt_Code = Pattype.Pt_Code"
            End If

            cmd.CommandText = query

            ' The reader is disposed before cmd is reused for the UPDATE below, so no reader is
            ' still open on the connection when the update runs.
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ' Only the receipt branches reach the update. Empty results skip it, and the
            ' transaction is left uncommitted.
            If loadfalg > 0 Then
                If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                    ' Only row 0 is checked, because all lines of one receipt share the same
                    ' RECEIPTMAST values. The first print only sets RPC_COLLPRINT to 'Y'. Each
                    ' later print raises the copy count instead.
                    Dim collprintbool As Boolean = IIf(dt.Rows(0)("RPC_COLLPRINT").ToString() = "Y", True, False)
                    If collprintbool = False Then
                        query = " UPDATE RECEIPTMAST SET RPC_COLLPRINT='Y' WHERE RPC_SLNO=?  "
                    Else
                        ' The conversion is implicit. nvl in the query makes a null count read as
                        ' 1, so a second print writes 2. A non-numeric value would throw and roll
                        ' the transaction back.
                        Dim vint As Integer = dt.Rows(0)("RPN_PRINTCOPY").ToString()
                        vint += 1
                        ' The new count is placed in the SQL as a quoted literal, and Oracle
                        ' converts it to the column type. Only the serial is bound as a parameter.
                        query = " UPDATE RECEIPTMAST SET RPN_PRINTCOPY='" & vint & "' WHERE RPC_SLNO=?  "
                    End If
                    cmd.CommandText = query
                    cmd.Parameters.Clear()
                    ' Parameters are rebuilt so that the single "?" binds the same receipt serial
                    ' the rows were read for.
                    cmd.Parameters.AddWithValue("rpcslno", If(rpcslno, ""))
                    cmd.ExecuteNonQuery()
                    ' Commits the update together with the reads. This is the only commit in the
                    ' method.
                    Trans.Commit()
                End If
            End If
            conn.Close()
            ' The DataTable is returned even when it has no rows. Callers must check Rows.Count.
            Return dt
        Catch ex As Exception
            ' Trans is Nothing only if the failure happened before BeginTransaction, for example
            ' when opening the connection. In that case there is nothing to roll back.
            If Trans IsNot Nothing Then
                If Trans IsNot Nothing Then Trans.Rollback()
            End If
            ' The log line includes the current request's raw URL, so this path relies on an
            ' active HttpContext, as the session reads above do.
            objpat.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException. The outer message is only "Failed
            ' ".
            Throw New Exception("Failed ", ex)
        Finally
            ' Disposal runs on success and on failure, after Close in the success path.
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets the receipt's copy counter to an absolute value, with no transaction. The Integer row
    ''' count is converted to Boolean, so one or more updated rows gives True and no matching
    ''' receipt gives False.
    ''' </summary>
    Public Function OpPrintCopy(ByVal Slno As String, ByVal PrintCount As Integer) As Boolean
        Dim objpat As AppSettings = New AppSettings()
        Dim conn As New OleDb.OleDbConnection()
        Dim cmd As New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim query As String = ""
        Try
            conn.ConnectionString = objpat.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' PrintCount is concatenated as a quoted literal. Only the receipt serial is bound
            ' through the "?" placeholder.
            query = "update receiptmast set rpn_printcopy = '" & PrintCount & "' where rpc_slno =?"
            cmd.CommandText = query
            cmd.Parameters.AddWithValue("slno", If(Slno, ""))
            Dim intRows As Integer = cmd.ExecuteNonQuery()
            conn.Close()
            ' The implicit Integer-to-Boolean conversion happens here. For example, 1 becomes True
            ' and 0 becomes False.
            Return intRows
        Catch ex As Exception
            ' Failures are logged with the method name and request URL, then rethrown wrapped. The
            ' connection is still disposed in Finally.
            objpat.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try


    End Function
#End Region

End Class
