' Reads and updates radiology scan results for two stages of a workflow: listing entered results
' still awaiting verification and marking them checked, then listing printed results ready for
' delivery or already delivered for re-delivery. Each read method opens its own OleDb connection,
' builds an Oracle query as text, and binds values through positional "?" markers. BindPgCodeList
' turns a comma-separated procedure-group list into markers and adds the matching parameters to
' the same command. OleDb matches parameters by position only, so the order of markers in the text
' and the order of AddWithValue calls must stay in step. Read failures are logged through
' AppSettings.SaveTextToFile and come back as Nothing rather than as an exception, while the save
' method runs all its updates in one transaction.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class RadiologyDAL

#Region "Result Verification"

    ''' <summary>
    ''' Returns one row per scan result that has been entered but not yet verified, billed within
    ''' the date range and in the given procedure groups, with patient, doctor, infection, lock and
    ''' remark columns; on any error it logs and returns Nothing, so callers must check for Nothing.
    ''' </summary>
    Public Function GetResultVerificationList(Ou_Code As String, pg_codes As String, FrmDate As Date, ToDate As Date, Optional sPcCode As String = "") As DataTable

        Dim conManager As New AppSettings
        Dim oleDBConn As New OleDbConnection
        Dim oleDBCom As New OleDb.OleDbCommand
        Dim ResultODT As New DataTable
        Dim DrWiseODT As New DataTable
        Dim SQLstr As String = ""

        Try


            oleDBConn.ConnectionString = conManager.GetConnectionString
            oleDBConn.Open()
            oleDBCom.Connection = oleDBConn

            ' Session values are read with ToString, so a missing "HoCode" or "UserCode" raises a
            ' NullReferenceException that the Catch turns into a Nothing result.
            DrWiseODT = GetDrWiseViewStatus(HttpContext.Current.Session("HoCode").ToString(), HttpContext.Current.Session("UserCode").ToString())


            SQLstr = "       SELECT scanresult.SRC_RADDOCODE,"
            SQLstr &= "            scanresult.scan_no,NVL(scanresult.SRC_PRILIMINARY,'N')SRC_PRILIMINARY,scanresult.SRC_PRILIMINARYUSER,"
            SQLstr &= "            scanresult.bmc_cnt,"
            SQLstr &= "            billmast.bmc_slno,"
            SQLstr &= "            billmast.BM_NO,"
            SQLstr &= "            billmast.BMD_DATE,"
            SQLstr &= "            DECODE (billmast.BMC_IPOP, 'I', 'IP', 'OP') bmc_ipopind,"
            SQLstr &= "            billmast.PT_NO,"
            ' The name joins the salutation alias, with its dots removed, and the patient's name;
            ' when the subquery finds no patient row, the bill's own Ptc_Name column is used
            ' instead.
            SQLstr &= "            Nvl((SELECT initcap(REPLACE(salutation.sac_alias,'.','') || '. '  || PATIENT.PTC_PTNAME  ) FROM PATIENT,salutation  WHERE PATIENT.PT_NO(+)=billmast.PT_NO AND PATIENT.sa_code = salutation.sa_code ),Ptc_Name)  PTC_NAME,"
            SQLstr &= "            scanresult.PD_CODE,"
            SQLstr &= "            prodescription.pdc_desc,"
            SQLstr &= "             NVL (billmast.BMC_ER, 'N') BMC_ER,"
            SQLstr &= "            scanresult.scan_CHECKED,"
            SQLstr &= "            billdetl.bdc_radorderno,"
            SQLstr &= "       NVL (BMC_PRIORITY, 'N') TSC_URGENT, "
            SQLstr &= "            NVL (BMC_MLC, 'N') BMC_MLC, "
            SQLstr &= "            INS_SLNO,"

            ' Each count subquery gives the number of active ('Y') disease-status rows of one type
            ' for the bill's patient; COUNT already yields 0 when no rows match.
            SQLstr &= "            (SELECT NVL (COUNT (*), 0)"
            SQLstr &= "               FROM PAT_DIS_STATUS"
            SQLstr &= "              WHERE     PAT_DIS_STATUS.pt_no = BILLMAST.PT_NO"
            SQLstr &= "                    AND pdc_distype = 'VL'"
            SQLstr &= "                    AND pdc_status = 'Y')"
            SQLstr &= "               vl_diseases,"
            SQLstr &= "            (SELECT NVL (COUNT (*), 0)"
            SQLstr &= "               FROM PAT_DIS_STATUS"
            SQLstr &= "              WHERE     PAT_DIS_STATUS.pt_no = BILLMAST.PT_NO"
            SQLstr &= "                    AND pdc_distype = 'CN'"
            SQLstr &= "                    AND pdc_status = 'Y')"
            SQLstr &= "               cn_diseases,"

            SQLstr &= "                 nvl(      (select NVL (patient.PTC_PTTYPE, 'N') PTC_PTTYPE from patient where patient.pt_no= billmast.PT_NO),'N') PTC_PTTYPE,"

            ' The reporting doctor's name is found only when both the doctor row and its
            ' doctor_multi row for the bill's MH_CODE are active and the doctor's speciality
            ' belongs to a department of type 'R'; a missing salutation falls back to 'Dr'.
            SQLstr &= "            (SELECT nvl((select initcap(salutation.SAC_ALIAS) from salutation where salutation.sa_code= DOCTOR.sa_code),'Dr')||'. '|| initcap( DOCTOR.DOC_NAME) DOC_NAME"
            SQLstr &= "               FROM doctor,"
            SQLstr &= "                    doctor_multi,"
            SQLstr &= "                    department,"
            SQLstr &= "                    speciality"
            SQLstr &= "              WHERE     Doctor.do_code = doctor_multi.do_code"
            SQLstr &= "                    AND doctor.doc_STATUS = 'Y'"
            SQLstr &= "                    AND doctor_multi.doc_STATUS = 'Y'"
            SQLstr &= "                    AND doctor.sp_code = speciality.sp_code"
            SQLstr &= "                    AND department.dp_code = speciality.dp_code"
            SQLstr &= "                    AND department.DPC_DPTYPE = 'R'"
            SQLstr &= "                    AND doctor_multi.MH_CODE = BILLMAST.MH_CODE"
            SQLstr &= "                    AND DOCTOR.DO_CODE = SCANRESULT.SRC_RADDOCODE)"
            SQLstr &= "               Doc_Name,"
            ' CN takes precedence: InfectStatus is 'CN' when the CN status is 'Y', otherwise 'VL'
            ' when the VL status is 'Y', otherwise 'N'; a missing status row counts as 'N'.
            SQLstr &= " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=scanresult.PT_NO),'N'),'Y', 'CN', "
            SQLstr &= " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=scanresult.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,"
            ' BlockUser names the holder of an uncancelled lock on this exact bill, count and
            ' procedure only when the lock was logged within the last 2/1440 of a day, which is
            ' two minutes; older locks leave the column null. The insured flag further on is 'Y'
            ' whenever INS_SLNO is not null.
            SQLstr &= "                         (SELECT USC_NAME"
            SQLstr &= "             FROM users, RADIOLOGYRESULTLOCK "
            SQLstr &= "             WHERE USERS.US_CODE = RADIOLOGYRESULTLOCK.US_CODE "
            SQLstr &= "         AND RADIOLOGYRESULTLOCK.BMC_SLNO = scanresult.bmc_slno"
            SQLstr &= "         AND BMC_CNT = scanresult.bmc_cnt"
            SQLstr &= "         AND RADIOLOGYRESULTLOCK.PD_CODE = scanresult.pd_code"
            SQLstr &= "         AND RADIOLOGYRESULTLOCK.RLC_CANCELLED = 'N'  AND RADIOLOGYRESULTLOCK.RLD_LOGDATE>=(SYSDATE - 2/1440))  BlockUser, NVL (billdetl.BMC_PRIORITY, 'L') BMC_PRIORITY,  BILLMAST.BMC_CACR,decode(nvl(ins_slno,'N'),'N','N','Y') insured,nvl(bmc_donor,'N') bmc_donor,"
            ' Remarks prefer the bill line's own remark and fall back to the request-detail remark
            ' matched on bill, procedure, request serial and item number, with the bill count
            ' converted to a number for that comparison.
            SQLstr &= " NVL(billdetl.BDC_PEREMARKS, "
            SQLstr &= "(SELECT remarks FROM PATPROCDREQDET  WHERE PATPROCDREQDET.BMC_SLNO(+) = billdetl.bmc_Slno"
            SQLstr &= " AND PATPROCDREQDET.PD_CODE (+)  = BILLDETL.PD_CODE   AND PATPROCDREQDET.PR_SLNO (+)  = billdetl.PR_SLNO And   To_Number(Billdetl.Bmc_Cnt) =  patprocdreqdet.prn_itemslno  )) Remarks,"
            SQLstr &= "         UPPER(BILLDETL.BDC_PRODESC) PRODESC, "
            SQLstr &= "        BILLDETL.BDC_INSTRUCTIONS TECHINSTNS,billmast.BMC_REMARKS BillingRemark,scanresult.SRC_LINKEDBMCSLNO, scanresult.SRC_LINKEDBMCCNT, scanresult.SRC_LINKEDPDCODE "
            SQLstr &= "       FROM scanresult,"
            SQLstr &= "            billmast,"
            SQLstr &= "            billdetl,"
            SQLstr &= "            prodescription"
            SQLstr &= "      WHERE     scanresult.bmc_slno = billmast.bmc_slno"
            SQLstr &= "            AND billdetl.bmc_slno = billmast.bmc_slno"
            SQLstr &= "            AND scanresult.pd_code = billdetl.pd_code"
            SQLstr &= "            AND scanresult.bmc_cnt = billdetl.bmc_cnt"
            SQLstr &= "            AND prodescription.pd_code = scanresult.PD_CODE"
            ' These are plain comparisons, so rows whose SCAN_ENTERED or SCAN_CHECKED is null are
            ' excluded as well. Results with a sub-procedure code are also left out, so only
            ' top-level procedures are listed.
            SQLstr &= "            AND scanresult.scan_ENTERED <> 'N'"
            SQLstr &= "            AND scanresult.TSC_PDCODESUB IS NULL"
            SQLstr &= "            AND scanresult.scan_CHECKED <> 'Y'"

            ' Dates are written in dd/MM/yyyy with the invariant culture so they always match the
            ' Oracle format mask. The lower bound starts at midnight, and the upper bound adds
            ' 23:59:59 so that bills stamped at any time on the last day are included.
            SQLstr &= "             AND billdetl.bmd_date BETWEEN TO_DATE ('" & FrmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            SQLstr &= "                    'dd/mm/yyyy')"
            SQLstr &= "                                               AND TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',"
            SQLstr &= "                    'dd/mm/yyyy hh24:mi:ss')"

            SQLstr &= "            AND billmast.bmc_cancel IS NULL"
            SQLstr &= "            AND prodescription.pg_code IN"
            ' BindPgCodeList adds its parameters at this point, so they take the first positions;
            ' the optional parameters below must be appended in the same order as their markers in
            ' the text.
            SQLstr &= "                   (" & BindPgCodeList(oleDBCom, pg_codes) & ")"

            ' A blank or whitespace-only Ou_Code skips this filter; a Nothing Ou_Code throws on
            ' Trim and ends in the Catch.
            If Ou_Code.Trim.Length > 0 Then
                SQLstr &= "             AND billdetl.ORIGINAL_OUCODE = ?"
                oleDBCom.Parameters.AddWithValue("?", Ou_Code.Trim)
            End If

            If sPcCode <> "" Then
                SQLstr &= " and Prodescription.pc_code=? "
                oleDBCom.Parameters.AddWithValue("?", sPcCode)
            End If

            ' Only the first row of the doctor-wise setting is consulted. When its
            ' MHC_SHOWVERI_DRONLY flag is 'Y' (case and surrounding spaces ignored) and it has a
            ' non-empty DO_CODE, the list is limited to results reported by that doctor; otherwise
            ' results for all doctors are returned.
            If DrWiseODT.Rows.Count > 0 Then
                If UCase(Trim(DrWiseODT.Rows(0)("MHC_SHOWVERI_DRONLY"))) = "Y" Then
                    If Not IsDBNull(DrWiseODT.Rows(0)("DO_CODE")) Then
                        Dim sDoCode As String = UCase(Trim(DrWiseODT.Rows(0)("DO_CODE")))
                        If Len(sDoCode) > 0 Then
                            SQLstr &= " and scanresult.SRC_RADDOCODE =?"
                            oleDBCom.Parameters.AddWithValue("?", sDoCode)
                        End If
                    End If
                End If
            End If

            ' Newest bill date comes first, then bill number, then procedure description.
            SQLstr &= "   ORDER BY billdetl.bmd_date DESC, billmast.bm_no, prodescription.pdc_desc"

            oleDBCom.CommandText = SQLstr

            Using sdr As OleDbDataReader = oleDBCom.ExecuteReader()
                ResultODT.Load(sdr)
            End Using

            oleDBConn.Close()

            Return ResultODT

        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request, so this method expects to run inside
            ' a web request.
            conManager.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            ' The connection is closed again here because the success path closes it before
            ' returning; Close on an already closed OleDbConnection does nothing.
            oleDBConn.Close()
            oleDBCom.Dispose()
            oleDBConn.Dispose()
            conManager = Nothing
        End Try

    End Function


    'Start of Save Radiology Result - Result Verification
    Public Function SaveRadiologyResultVerification(lstDTO As List(Of RadiologyResultVerificatioDTO)) As Boolean

        ' Marks each listed scan result as checked, recording the status, the user code and the
        ' database time, all inside one transaction. Either every DTO's update is committed, or on
        ' the first failure all of them are rolled back and False is returned. An empty list
        ' commits nothing and returns True.
        Dim conManager As New AppSettings
        Dim oleDBCmd As New OleDbCommand
        Dim oleDBConn As New OleDbConnection
        Dim oleDBTrans As OleDbTransaction
        Dim strSQL As String = ""
        ' The connection is opened and the transaction is started outside the Try, so a failure
        ' here reaches the caller as an exception instead of a False result.
        oleDBConn.ConnectionString = conManager.GetConnectionString
        oleDBConn.Open()
        oleDBCmd.Connection = oleDBConn
        oleDBTrans = oleDBConn.BeginTransaction
        oleDBCmd.Transaction = oleDBTrans

        Try
            For Each dto As RadiologyResultVerificatioDTO In lstDTO
                'update scanresult table
                strSQL = "  UPDATE scanresult "
                strSQL &= "  SET scan_checked = ?, "
                strSQL &= "   SCAN_CHECKUSCODE = ?,"
                strSQL &= "  SCAN_CHECKEDDATE =sysdate"
                strSQL &= "  WHERE scan_no=?"
                oleDBCmd.CommandText = strSQL
                ' One command is reused for every DTO, so its parameters are cleared before the
                ' three values are bound in marker order: status, user code, scan number.
                oleDBCmd.Parameters.Clear()
                oleDBCmd.Parameters.AddWithValue("?", CStr(dto.ChkStatus))
                oleDBCmd.Parameters.AddWithValue("?", dto.usCode.Trim())
                oleDBCmd.Parameters.AddWithValue("?", CStr(dto.ScanNo))

                Dim r As Integer = oleDBCmd.ExecuteNonQuery()
                ' A scan number that matches no row affects zero rows; throwing sends control to
                ' the Catch, which also rolls back the updates already made for earlier DTOs.
                If r = 0 Then
                    Throw New Exception("Failed to update scanresult in SaveRadiologyResultVerification() RadiologyDAL")
                End If
                r = 0
            Next

            oleDBTrans.Commit()
            oleDBConn.Close()
            Return True
        Catch ex As Exception
            oleDBTrans.Rollback()
            conManager.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oleDBCmd.Dispose()
            oleDBConn.Dispose()
        End Try
    End Function

#End Region

#Region "Result Delivery/Re-Delivery"
    'Purpose : Required for the Result Delivery Form.
    Public Function GetDeliveryDetails(ByVal OuCode As String, ByVal PgCode As String, ByVal Fdate As DateTime, ByVal Tdate As DateTime) As DataTable

        ' Lists results that are entered, checked as 'Y' or 'P', and printed, whose report status
        ' is anything but 'I', billed within the date range, together with any film rows not yet
        ' issued. Errors are logged and give Nothing.
        Dim ConManager As New AppSettings
        Dim OleDBConn As New OleDbConnection
        Dim OleDBCom As New OleDbCommand
        Dim ODT As New DataTable
        Dim sqlstr As String = ""

        Try
            OleDBConn.ConnectionString = ConManager.GetConnectionString
            OleDBConn.Open()
            OleDBCom.Connection = OleDBConn

            ' Film columns come from an outer-joined inline view of film rows whose issue flag is
            ' not 'I'. A result without film rows still appears with null film columns, and a
            ' result with several such rows appears once per film. A constant '2' is also selected
            ' as a column without a name.
            sqlstr &= "Select Radiologyfilmdetl.Flc_Desc,Radiologyfilmdetl.Fl_Code,Radiologyfilmdetl.Fln_Used, "
            sqlstr &= "Scanresult.Scan_No,'2',Scanresult.Src_Radorderno,Scanresult.Ip_No,Scanresult.Bmc_Cnt, "
            sqlstr &= "Billmast.Bmc_Slno,Billmast.Bm_No,Billmast.Bmd_Date,Billmast.Pt_No, "
            sqlstr &= "(Select Initcap(Replace(Salutation.Sac_Alias,'.','') || '. '|| Patient.Ptc_Ptname) From "
            sqlstr &= "Patient,Salutation Where Patient.Pt_No (+) = Billmast.Pt_No And Patient.Sa_Code = Salutation.Sa_Code) Ptc_Name, "
            sqlstr &= "Billmast.Bmc_Er,Scanresult.Pd_Code,Prodescription.Pdc_Desc,Salutation.Sac_Alias, "
            sqlstr &= "Decode(Billmast.Bmc_Ipop,'I','IP','OP') Bmc_Ipopind, "
            sqlstr &= "Nvl((Select Nvl(Patient.Ptc_Pttype,'N') Ptc_Pttype From Patient Where Patient.Pt_No = Billmast.Pt_No),'N') Ptc_Pttype, "
            ' Ages are joined with zero in place of nulls; year 3, month 2 and a null day give
            ' "3Years 2Months 0Days ".
            sqlstr &= "Nvl(Billmast.Ptn_Yearage,0) || 'Years ' || Nvl(Billmast.Ptn_Monthage,0) || 'Months '|| Nvl(Billmast.Ptn_Dayage,0)|| 'Days ' Ptage, "
            ' Any sex code other than M, F, T or O, null included, maps to 'Other'.
            sqlstr &= "Decode(Billmast.Ptc_Sex,'M','Male','F','Female','T','Transgender','O','Other','Other') Sex "
            sqlstr &= "From Scanresult,Billmast,Prodescription,Salutation,Billdetl, "
            sqlstr &= "(Select Filmsize.Flc_Desc,Radiologyfilmdetl.Fl_Code,Radiologyfilmdetl.Fln_Used, "
            sqlstr &= "Radiologyfilmdetl.Bmc_Slno, Radiologyfilmdetl.Bmc_Cnt, Radiologyfilmdetl.Pd_Code, "
            sqlstr &= "Flc_Issued "
            sqlstr &= "From Radiologyfilmdetl,Filmsize "
            sqlstr &= "Where Radiologyfilmdetl.Fl_Code = Filmsize.Fl_Code (+) "
            sqlstr &= "And Flc_Issued <> 'I') Radiologyfilmdetl "
            sqlstr &= "Where Scanresult.Bmc_Slno = Billmast.Bmc_Slno "
            sqlstr &= "And Radiologyfilmdetl.Bmc_Slno(+) = Scanresult.Bmc_Slno "
            sqlstr &= "And Radiologyfilmdetl.Bmc_Cnt(+) = Scanresult.Bmc_Cnt "
            sqlstr &= "And Radiologyfilmdetl.Pd_Code(+) = Scanresult.Pd_Code "
            sqlstr &= "And Prodescription.Pd_Code = Scanresult.Pd_Code "
            sqlstr &= "And Salutation.Sa_Code = Scanresult.Sa_Code "
            ' NVL makes null flags count as 'N', so a result needs explicit 'Y' values for entered
            ' and printed, and 'Y' or 'P' for checked.
            sqlstr &= "And Nvl(Scanresult.Scan_Entered,'N') = 'Y' "
            sqlstr &= "And (( Nvl(Scanresult.Scan_Checked,'N') = 'Y') "
            sqlstr &= "Or (Nvl(Scanresult.Scan_Checked,'N') = 'P')) "
            sqlstr &= "And Nvl(Scanresult.Scan_Printed,'N') = 'Y' "
            sqlstr &= "And Scanresult.Tsc_Pdcodesub Is Null "
            ' The procedure-group parameters are added here, ahead of the optional OuCode
            ' parameter, matching the order of the markers in the text.
            sqlstr &= "And Prodescription.Pg_Code In (" & BindPgCodeList(OleDBCom, PgCode) & ") "
            ' A report status of 'I' excludes the result here; GetReDeliveryDetails selects
            ' exactly those results.
            sqlstr &= "And Nvl(Scanresult.Src_Repstatus,'N') <> 'I' "
            sqlstr &= "And Billdetl.Bmd_Date >= To_Date('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sqlstr &= "And Billdetl.Bmd_Date <= To_Date('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            sqlstr &= "And Billdetl.Bmc_Slno = Billmast.Bmc_Slno "
            sqlstr &= "And Scanresult.Pd_Code = Billdetl.Pd_Code "
            sqlstr &= "And Scanresult.Bmc_Cnt = Billdetl.Bmc_Cnt "

            If OuCode.Trim.Length > 0 Then
                ' The previous fragment ends with a space, so this clause joins cleanly, and its
                ' marker comes last in the text, matching the last parameter added.
                sqlstr &= "And Billdetl.Original_Oucode = ?"
                OleDBCom.Parameters.AddWithValue("?", OuCode.Trim)
            End If

            OleDBCom.CommandText = sqlstr
            'Fill the Data to Datatable
            Using OleDBDR As OleDbDataReader = OleDBCom.ExecuteReader()
                ODT.Load(OleDBDR)
            End Using

            OleDBConn.Close()

            Return ODT

        Catch ex As Exception
            ConManager.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDBConn.Close()
            OleDBCom.Dispose()
            OleDBConn.Dispose()
            ConManager = Nothing
        End Try

    End Function

    'Purpose : Required for the Result ReDelivery Form.
    Public Function GetReDeliveryDetails(ByVal OuCode As Object, ByVal PgCode As String, ByVal Fdate As DateTime, ByVal Tdate As DateTime) As DataTable

        ' Lists results with report status 'I', the same entry, check and print rules as
        ' GetDeliveryDetails, film rows already issued, and the latest delivery time and recipient
        ' for each result. Errors are logged and give Nothing.
        Dim ConManager As New AppSettings
        Dim OleDBConn As New OleDbConnection
        Dim OleDBCom As New OleDbCommand
        Dim ODT As New DataTable
        Dim sqlstr As String = ""

        Try
            OleDBConn.ConnectionString = ConManager.GetConnectionString
            OleDBConn.Open()
            OleDBCom.Connection = OleDBConn

            sqlstr &= "Select Radiologyfilmdetl.Flc_Desc,Radiologyfilmdetl.Fl_Code,Radiologyfilmdetl.Fln_Used, "
            sqlstr &= "Scanresult.Scan_No,'2',Scanresult.Src_Radorderno,Scanresult.Ip_No,Scanresult.Bmc_Cnt, "
            sqlstr &= "Billmast.Bmc_Slno,Billmast.Bm_No,Billmast.Bmd_Date,Billmast.Pt_No, "
            sqlstr &= "(Select Initcap(Replace(Salutation.Sac_Alias,'.','') || '. '|| Patient.Ptc_Ptname) From "
            sqlstr &= "Patient,Salutation Where Patient.Pt_No (+) = Billmast.Pt_No And Patient.Sa_Code = Salutation.Sa_Code) Ptc_Name, "
            sqlstr &= "Billmast.Bmc_Er,Scanresult.Pd_Code,Prodescription.Pdc_Desc,Salutation.Sac_Alias, "
            sqlstr &= "Decode(Billmast.Bmc_Ipop,'I','IP','OP') Bmc_Ipopind, "
            sqlstr &= "Nvl((Select Nvl(Patient.Ptc_Pttype,'N') Ptc_Pttype From Patient Where Patient.Pt_No = Billmast.Pt_No),'N') Ptc_Pttype, "
            sqlstr &= "Nvl(Billmast.Ptn_Yearage,0) || 'Years ' || Nvl(Billmast.Ptn_Monthage,0) || 'Months '|| Nvl(Billmast.Ptn_Dayage,0)|| 'Days ' Ptage, "
            sqlstr &= "Decode(Billmast.Ptc_Sex,'M','Male','F','Female','T','Transgender','O','Other','Other') Sex, "
            ' Together with the Group By, Max collapses several matching delivery rows into one
            ' row per result. A missing recipient is shown as '--'.
            sqlstr &= "Max(Testresultdelivery.Tsd_Deliverytime) Deliverytime, "
            sqlstr &= "Nvl(Max(Testresultdelivery.Tsc_Deliveredto),'--') Deliveredto "
            sqlstr &= "From Scanresult,Billmast,Prodescription,Salutation,Billdetl,Testresultdelivery, "
            sqlstr &= "(Select Filmsize.Flc_Desc,Radiologyfilmdetl.Fl_Code,Radiologyfilmdetl.Fln_Used, "
            sqlstr &= "Radiologyfilmdetl.Bmc_Slno, Radiologyfilmdetl.Bmc_Cnt, Radiologyfilmdetl.Pd_Code, "
            sqlstr &= "Flc_Issued "
            sqlstr &= "From Radiologyfilmdetl,Filmsize "
            sqlstr &= "Where Radiologyfilmdetl.Fl_Code = Filmsize.Fl_Code(+) "
            sqlstr &= "And Flc_Issued = 'I') Radiologyfilmdetl "
            sqlstr &= "Where Scanresult.Bmc_Slno = Billmast.Bmc_Slno "
            sqlstr &= "And Radiologyfilmdetl.Bmc_Slno(+) = Scanresult.Bmc_Slno "
            sqlstr &= "And Radiologyfilmdetl.Bmc_Cnt(+) = Scanresult.Bmc_Cnt "
            sqlstr &= "And Radiologyfilmdetl.Pd_Code(+) = Scanresult.Pd_Code "
            sqlstr &= "And Prodescription.Pd_Code = Scanresult.Pd_Code "
            sqlstr &= "And Salutation.Sa_Code = Scanresult.Sa_Code "
            sqlstr &= "And Nvl(Scanresult.Scan_Entered,'N') = 'Y' "
            sqlstr &= "And (( Nvl(Scanresult.Scan_Checked,'N') = 'Y') "
            sqlstr &= "Or (Nvl(Scanresult.Scan_Checked,'N') = 'P')) "
            sqlstr &= "And Nvl(Scanresult.Scan_Printed,'N') = 'Y' "
            sqlstr &= "And Scanresult.Tsc_Pdcodesub Is Null "
            ' Delivery rows are joined on bill and procedure. The correlated subquery keeps only
            ' rows carrying the latest delivery time for their bill, count, procedure and
            ' sub-procedure code. Null sub-procedure codes are matched explicitly because null =
            ' null is not true in SQL.
            sqlstr &= "And Testresultdelivery.Bmc_Slno = Scanresult.Bmc_Slno "
            sqlstr &= "And Testresultdelivery.Pd_Code = Scanresult.Pd_Code "
            sqlstr &= "And Testresultdelivery.Tsd_Deliverytime = "
            sqlstr &= "(Select Max(Tsd_Deliverytime) "
            sqlstr &= "From Testresultdelivery Sub "
            sqlstr &= "Where Sub.Bmc_Slno = Testresultdelivery.Bmc_Slno "
            sqlstr &= "And Sub.Bmc_Cnt = Testresultdelivery.Bmc_Cnt "
            sqlstr &= "And Sub.Pd_Code = Testresultdelivery.Pd_Code "
            sqlstr &= "And (Sub.Tsc_Pdcodesub = Testresultdelivery.Tsc_Pdcodesub Or (Sub.Tsc_Pdcodesub Is Null And Testresultdelivery.Tsc_Pdcodesub Is Null))) "
            ' The procedure-group parameters are bound here, before the optional OuCode parameter
            ' below, so their positions match the markers.
            sqlstr &= "And Prodescription.Pg_Code In (" & BindPgCodeList(OleDBCom, PgCode) & ") "
            sqlstr &= "And Nvl(Scanresult.Src_Repstatus,'N') ='I' "
            sqlstr &= "And Billdetl.Bmd_Date >= To_Date('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sqlstr &= "And Billdetl.Bmd_Date <= To_Date('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            sqlstr &= "And Billdetl.Bmc_Slno = Billmast.Bmc_Slno "
            sqlstr &= "And Scanresult.Pd_Code = Billdetl.Pd_Code "
            sqlstr &= "And Scanresult.Bmc_Cnt = Billdetl.Bmc_Cnt "

            ' OuCode is declared as Object, so Trim is resolved at run time; a String works, while
            ' Nothing raises an exception that the Catch turns into a Nothing result.
            If OuCode.Trim.Length > 0 Then
                sqlstr &= "And Billdetl.Original_Oucode = ? "
                OleDBCom.Parameters.AddWithValue("?", OuCode.Trim)
            End If

            ' Group By must repeat every selected expression that is not aggregated. The age
            ' expression is copied verbatim, and Bmc_Ipop and Ptc_Sex are grouped raw because
            ' their DECODE outputs depend only on them. Any column added to the select list needs
            ' a matching entry here. The OuCode clause is appended before this so it stays in the
            ' WHERE part.
            sqlstr &= "Group By Radiologyfilmdetl.Flc_Desc,Radiologyfilmdetl.Fl_Code,Radiologyfilmdetl.Fln_Used, "
            sqlstr &= "Scanresult.Scan_No,'2',Scanresult.Src_Radorderno,Scanresult.Ip_No,Scanresult.Bmc_Cnt, "
            sqlstr &= "Billmast.Bmc_Slno,Billmast.Bm_No,Billmast.Bmd_Date,Billmast.Pt_No, "
            sqlstr &= "Billmast.Bmc_Er,Scanresult.Pd_Code,Prodescription.Pdc_Desc,Salutation.Sac_Alias, "
            sqlstr &= "Billmast.Bmc_Ipop,Billmast.Ptc_Sex,"
            sqlstr &= "Nvl(Billmast.Ptn_Yearage,0) || 'Years ' || Nvl(Billmast.Ptn_Monthage,0) || 'Months '|| Nvl(Billmast.Ptn_Dayage,0)|| 'Days ' "

            OleDBCom.CommandText = sqlstr
            'Fill the Data to Datatable
            Using OleDBDR As OleDbDataReader = OleDBCom.ExecuteReader()
                ODT.Load(OleDBDR)
            End Using
            OleDBConn.Close()
            Return ODT

        Catch ex As Exception
            ConManager.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDBConn.Close()
            OleDBCom.Dispose()
            OleDBConn.Dispose()
            ConManager = Nothing
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Turns a comma-separated code list into one "?" marker per usable code and adds each code to
    ''' cmd as a parameter in the same order. It returns the markers joined by commas for an IN
    ''' list. Callers must call it before adding any parameter whose marker comes later in the text.
    ''' </summary>
    Private Shared Function BindPgCodeList(cmd As OleDbCommand, codes As String) As String
        Dim marks As New List(Of String)
        ' A Nothing list throws on Split, and the calling method's Catch handles the exception.
        For Each item As String In codes.Split(","c)
            Dim v As String = item.Trim()
            ' One surrounding pair of single quotes is stripped and doubled quotes become single,
            ' so both quoted-literal lists and bare lists work: "'A1', 'B''C', X" yields A1, B'C
            ' and X and returns "?,?,?". A lone "'" is shorter than two characters and is kept as
            ' it is.
            If v.Length >= 2 AndAlso v.StartsWith("'") AndAlso v.EndsWith("'") Then
                v = v.Substring(1, v.Length - 2).Replace("''", "'")
            End If
            ' Empty entries, such as those from ",," or "''", are skipped. If no code remains, the
            ' result is an empty string and the caller's query ends up with "IN ()", which Oracle
            ' rejects, so the caller logs the error and returns Nothing.
            If v.Length = 0 Then Continue For
            marks.Add("?")
            cmd.Parameters.AddWithValue("?", v)
        Next
        Return String.Join(",", marks.ToArray())
    End Function

End Class
