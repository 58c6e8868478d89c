' Builds the read-only data behind outpatient bill printing, plus the lookups for doctors,
' customers, salutations and a generated number. Each method opens its own OleDb connection from
' the AppSettings connection string, runs one SQL text and returns a DataTable or a scalar. The
' consolidated print method first reads a payroll flag, a central-hospital flag and the "Multi"
' app setting. It combines them with the optional flag to choose pieces of one large join. The
' lookup methods append a caller-supplied fragment after a fixed WHERE clause. On an exception,
' every method logs through SaveTextToFile with the request URL and returns Nothing.
#Region "Imports"

Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Configuration
Imports Cylaza.Sysatro.CAS.CoreData

#End Region

Partial Public Class OPBillDAL


#Region "Service And Pharmacy"
    ''' -----------------------------------------------------------------------------
    ''' Project	 : Sysatro.CAS.SqlDataLayer
    ''' Class	 : OPBillDAL
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Method  for GetConsolidatedPrintPatient 
    ''' </summary>
    ''' <returns>
    ''' Datatable
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function GetConsolidatedPrintPatient(ByVal opcslno As String, Optional ByVal flag As String = "") As System.Data.DataTable
        ' This one instance supplies the connection string and also the error logging used in the
        ' Catch block.
        Dim ocasauthentication As New AppSettings
        Dim adores As System.Data.DataTable
        Dim adocomm As New OleDbCommand
        Dim adoconn As New OleDbConnection
        Dim sql As String = ""
        ' Holds the text "Y" or "N" rather than a Boolean. It starts as "N" so that the EmpName
        ' column stays an empty literal unless the payroll query returns "Y".
        Dim blnPayroll As String
        ' Receives HOC_CENTRALHOSPITAL as a string. Convert.ToString turns a null or DBNull result
        ' into an empty string, so the later comparison with "Y" is simply false in that case.
        Dim multicheck As Object
        adores = New System.Data.DataTable
        blnPayroll = "N"
        Try
            adoconn.ConnectionString = ocasauthentication.GetConnectionString()
            adoconn.Open()
            adocomm.Connection = adoconn
            ' When the "Multi" key is missing, the value becomes "N" and the single-hospital
            ' branch builds POC_NAME. Any value other than exactly "N" takes the multi-hospital
            ' branch.
            Dim sMuliHosp As String = ConfigurationManager.AppSettings.Item("Multi")
            If IsNothing(sMuliHosp) Then
                sMuliHosp = "N"
            Else
            End If
            ' Reads the payroll option for the hospital code held in the session, with single
            ' quotes doubled inside the literal. NVL maps a null column to 'N'. If no row matches,
            ' ExecuteScalar yields Nothing, which also fails the later test for "Y".
            sql = " select nvl(OPC_PAYROLL,'N') OPC_PAYROLL from vw_opparam where  MH_CODE='" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "'"
            adocomm.CommandText = sql
            blnPayroll = adocomm.ExecuteScalar


            ' This query has no filter, so ExecuteScalar takes the first column of whichever
            ' HOSPITAL row comes back first.
            sql = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            adocomm.CommandText = sql
            multicheck = Convert.ToString(adocomm.ExecuteScalar)

            ' In the fixed select list, gross adds the four opdn amounts of the detail line and
            ' net subtracts opdn_discount from that sum. Age shows the first non-zero of year,
            ' month or day followed by the sex word. For example, year 0 and month 5 give
            ' "5M/Female"; if all three are zero, a blank comes before the sex word.
            sql = "SELECT " & _
                     "opbillmast.op_no, " & _
                     "opbillmast.opd_date,opbillmast.opn_gross,opbillmast.opn_discount, " & _
                     "opbillmast.opc_slno,opbillmast.opn_netamt ," & _
                     "opbillmast.opc_cacr, " & _
                     "opbillmast.do_code, opbillmast.OPC_COPAYDED_SPLIT,opbillmast.OPC_COPAYDED_INSSLNO,opbillmast.OPN_COPAYDED_CREDIT,  " & _
                     "(opdn_oprecipt + opdn_surgery + opdn_billing + opdn_pharmacy) gross, " & _
                     "opdn_discount, " & _
                     "opbillmast.opn_refund, " & _
                     "opbillmast.opn_advance, " & _
                     "(opdn_oprecipt + opdn_surgery + opdn_billing + opdn_pharmacy) " & _
                     "- opdn_discount " & _
                     "   net, " & _
                     "opbillmast.opn_cancel, opbillmast.opn_round, " & _
                     "opbillmast.us_code, " & _
                     "opbillmast.bl_code, " & _
                     " (opbillmast.pt_no) pt_no, " & _
                     "sac_alias || ' ' || INITCAP (patient.ptc_ptname) ptc_name," & _
                     "(" & _
                      "DECODE ( " & _
                         "NVL (patient.ptN_YEARAGE, 0), " & _
                         "0, DECODE ( " & _
                               "NVL (patient.ptN_MONTHAGE, 0), " & _
                               "0, DECODE (NVL (patient.ptN_DAYAGE, 0), " & _
                                          "0, ' ', " & _
                                          "TO_CHAR (patient.ptN_DAYAGE) || 'D/'), " & _
                               "TO_CHAR (patient.ptN_MONTHAGE) || 'M/'), " & _
                         "TO_CHAR (patient.ptN_YEARAGE) || 'Y/') " & _
                        "|| DECODE (patient.ptc_sex,'M','Male','F','Female','T','Trasgender','O','Other')" & _
                        ")" & _
                      "Age, " & _
                     "INITCAP (procategory.pcc_desc) pcc_desc, " & _
                     "opbilldetl.pc_code, " & _
                     "opbillmast.cu_code, " & _
                     "(SELECT vsd_date " & _
                        "FROM visitkey " & _
                       "WHERE vsc_slno = op_vistno) " & _
                        "visitdate, " & _
                     "NVL (opbillmast.rpn_totcopayment, 0) rpn_copayment, " & _
                     "DECODE (opbillmast.opc_cacr," & _
                             "'R', NVL (opbillmast.rpn_ptpayable, 0)," & _
                             "NVL (opbillmast.rpn_ptpayable, 0)) " & _
                        "rpn_ptpayable, " & _
                     "DECODE (opbillmast.opc_cacr," & _
                             "'R', NVL (rpn_notinsured, 0)," & _
                             "NVL (rpn_notinsured, 0)) " & _
                        "rpn_notinsured, " & _
                     "NVL (opbillmast.rpn_totdeduct, 0) rpn_deduct, " & _
                     "OPBILLMAST.ins_slno, " & _
                     "opbillmast.sc_code, " & _
                     "INITCAP (patient.ptc_loadd1)PTC_LOADD1, " & _
                     "INITCAP (patient.ptc_loadd2)ptc_loadd2, " & _
                     "INITCAP (patient.ptc_loadd3)ptc_loadd3, " & _
                     "INITCAP (patient.ptc_loadd4)ptc_loadd4, " & _
                     "patient.ptn_yearage, " & _
                     "patient.ptn_monthage, " & _
                     "patient.ptn_dayage, " & _
                     "patient.ptc_sex, " & _
                     "INITCAP (CNC_DESC)CNC_DESC, " & _
                     "INITCAP (USC_NAME)USC_NAME, " & _
                     "opbillmast.CU_CODE, " & _
                     "INITCAP (CURRANCY) CURRANCY, " & _
                     "opc_desc, " & _
                     "patient.pt_code,patient.PTD_DOB, " & _
                     "opbillmast.opc_chqno, " & _
                     "opbillmast.opc_cardno, " & _
                     "opbillmast.OPN_CREDIT, " & _
                     "INITCAP (PATTYPE.PTC_DESC) PTC_DESC, " & _
                     "INITCAP (DOCTOR.DOC_NAME) DOC_NAME, " & _
                     "INITCAP (DEPARTMENT.DPC_DESC) DPC_DESC, " & _
                     "INITCAP (INC_DESC) INC_DESC, " & _
                     "INS_POLICYNO, "

            ' Single-hospital POC_NAME is a scalar subquery matching policies on IN_CODE. It adds
            ' the hospital filter on both tables only when the central-hospital flag is "Y".
            ' DISTINCT collapses repeated copies of the same policy name so that the subquery
            ' yields one value.
            If sMuliHosp = "N" Then
                sql += "(SELECT distinct INITCAP (POC_NAME) POC_NAME FROM PATINSURANCE,POLICYMASTER "
                sql += " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                sql += " AND PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE "
                If Convert.ToString(multicheck) = "Y" Then
                    sql += " AND POLICYMASTER.MH_CODE = '" &
                    Replace(HttpContext.Current.Session("HoCode").ToString, "'", "''") & "' "
                    sql += " AND PATINSURANCE.PTC_MHCODE = '" &
                        Replace(HttpContext.Current.Session("HoCode").ToString, "'", "''") & "' "
                End If
                ' Flag "TC" links insurance through the co-pay deducted insurance serial instead
                ' of the bill's INS_SLNO. The same choice recurs in every POC_NAME branch, in the
                ' main WHERE clause and for the customer join, and these places must stay in step.
                If flag = "TC" Then
                    sql += "            AND PATINSURANCE.INS_SLNO(+) = OPBILLMAST.OPC_COPAYDED_INSSLNO "
                Else
                    sql += "            AND PATINSURANCE.INS_SLNO(+) = OPBILLMAST.INS_SLNO "

                End If
                ' Closes the scalar subquery and aliases it. The trailing comma is needed because
                ' more columns are appended next.
                sql += ")POC_NAME,"
            Else
                ' In the multi-hospital branch, the first half matches policies on TP_CODE. The
                ' UNION ALL half covers insurance rows with a null TP_CODE, matching them on
                ' IN_CODE instead. Both halves are always restricted to the session hospital on
                ' the policy and the patient insurance rows.
                sql += "(SELECT distinct INITCAP (POC_NAME) POC_NAME FROM PATINSURANCE,POLICYMASTER "
                sql += " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                sql += " AND PATINSURANCE.TP_CODE = POLICYMASTER.TP_CODE"
                sql += " AND POLICYMASTER.MH_CODE = '" &
                    Replace(HttpContext.Current.Session("HoCode").ToString, "'", "''") & "' "
                sql += " AND PATINSURANCE.PTC_MHCODE = '" &
                    Replace(HttpContext.Current.Session("HoCode").ToString, "'", "''") & "' "
                If flag = "TC" Then
                    sql += "            AND PATINSURANCE.INS_SLNO(+) = OPBILLMAST.OPC_COPAYDED_INSSLNO "
                Else
                    sql += "            AND PATINSURANCE.INS_SLNO(+) = OPBILLMAST.INS_SLNO "
                End If
                sql += " UNION ALL "
                sql += "SELECT distinct INITCAP (POC_NAME) POC_NAME FROM PATINSURANCE,POLICYMASTER "
                sql += " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                sql += " AND PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE "
                sql += " AND PATINSURANCE.TP_CODE IS NULL "
                sql += " AND POLICYMASTER.MH_CODE = '" &
                Replace(HttpContext.Current.Session("HoCode").ToString, "'", "''") & "' "
                sql += " AND PATINSURANCE.PTC_MHCODE = '" &
                    Replace(HttpContext.Current.Session("HoCode").ToString, "'", "''") & "' "

                If flag = "TC" Then
                    sql += "            AND PATINSURANCE.INS_SLNO(+) = OPBILLMAST.OPC_COPAYDED_INSSLNO "
                Else
                    sql += "            AND PATINSURANCE.INS_SLNO(+) = OPBILLMAST.INS_SLNO "
                End If
                sql += ")POC_NAME,"
            End If

            ' opccacr maps 'C', 'R' and 'M' to words; any other value, including null, prints as
            ' 'OP Credit'. The tax and cess amounts are wrapped in NVL, so a missing value reads
            ' as 0 rather than null in the report.
            sql += "       PATIENT.PTC_LOADD1, " &
                   "       PATIENT.PTC_LOADD2, " &
                   "       PATIENT.PTC_LOADD3, " &
                   "       PATIENT.PTC_LOADD4, " &
                   "       PATIENT.PTC_MOBILE, " &
                   "       CASE " &
                   "          WHEN opbillmast.opc_cacr = 'C' THEN 'Cash' " &
                   "          WHEN opbillmast.opc_cacr = 'R' THEN 'Credit' " &
                   "          WHEN opbillmast.opc_cacr = 'M' THEN 'Complementary' " &
                   "          ELSE 'OP Credit' " &
                   "       END " &
                   "          AS opccacr,Initcap(CUSTOMER.CUC_NAME) CUC_NAME,CUC_GSTIN,NVL(OPDN_SALETAXCH,0) TAXCH,NVL(OPDN_SALETAXCR,0) TAXCR,NVL(OPN_TOTTAX,0) TOTTAX,nvl(OPN_SALETAXCOPAYDED,0) OPN_SALETAXCOPAYDED,  " &
                   "    Nvl(Opdn_Cessch,0) Cessch,Nvl(Opdn_Cesscr,0) Cesscr,Nvl(Opn_Totcess,0) Totcess,Nvl(Opn_Cesscopayded,0) Opn_Cesscopayded, " &
                   "  PATIENT.PTC_CIVILCARDNO NATIONALID,"


            ' EmployeeID is always selected. EmpName looks up the payroll employee master by
            ' trimmed alias only when payroll is "Y". Otherwise an empty literal keeps the same
            ' column name, so the result has the same shape in both cases.
            sql += "Patient.Ptc_Empid EmployeeID, "
            If blnPayroll = "Y" Then
                sql = sql + "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Patient.Ptc_Empid)) EmpName "

            Else
                sql = sql + "'' EmpName "
            End If
            ' These are comma joins, so every relation comes from the WHERE clause that follows.
            ' Tables whose conditions use (+) are Oracle outer joins; the rest are inner joins.
            sql = sql + "  FROM opbillmast, " &
               "       procategory, " &
               "       opbilldetl, " &
               "       salutation, " &
               "       patient, " &
               "       users, " &
               "       opcounter, " &
               "       HOSPITAL, " &
               "       pattype, " &
               "       doctor, " &
               "       department, " &
               "       speciality, " &
               "       patinsurance, " &
               "       INSURANCEMASTER, " &
               "       customer "


            ' Filters to the requested bill serial. The users, counter, patient, category,
            ' salutation and patient-type joins are inner joins, so a missing row in any of them
            ' drops the bill from the result. The doctor, speciality and department chain is
            ' outer-joined, so a bill without a doctor still returns rows with those columns null.
            sql = sql + " WHERE     opbillmast.opc_slno = '" & Replace(opcslno, "'", "''") & "' " &
               "            AND opbillmast.opc_slno = opbilldetl.opc_slno  " &
               "           AND opbillmast.US_CODE = users.us_code " &
               "           AND OPBILLMAST.CN_CODE = OPCOUNTER.CN_CODE " &
               "         AND opbillmast.pt_no = patient.pt_no " &
               "            AND opbilldetl.pc_code = procategory.pc_code " &
               "             AND salutation.sa_code = patient.sa_code " &
               "          AND PATTYPE.PT_CODE = PATIENT.PT_CODE " &
               "         AND DOCTOR.DO_CODE(+) = OPBILLMAST.DO_CODE " &
               "         AND SPECIALITY.SP_CODE(+) = DOCTOR.SP_CODE " &
               "         AND DEPARTMENT.DP_CODE(+) = SPECIALITY.DP_CODE "


            If flag = "TC" Then
                sql += "            AND PATINSURANCE.INS_SLNO(+) = OPBILLMAST.OPC_COPAYDED_INSSLNO "
            Else
                sql += "            AND PATINSURANCE.INS_SLNO(+) = OPBILLMAST.INS_SLNO "

            End If


            ' Insurance master and customer are outer-joined, so cash bills without an insurer or
            ' customer keep their rows. With "TC", the customer comes from OPC_COPAYDED_CUCODE
            ' instead of cu_code.
            sql += "              AND INSURANCEMASTER.IN_CODE(+) = patinsurance.in_code"
            If flag = "TC" Then
                sql += "            and CUSTOMER.CU_CODE (+)= opbillmast.OPC_COPAYDED_CUCODE"
            Else
                sql += "            and CUSTOMER.CU_CODE (+)= opbillmast.cu_code"
            End If


            adocomm.CommandText = sql
            ' Using closes the reader before the method returns, and Load copies all rows into the
            ' DataTable first, so the table stays usable after the connection is disposed.
            Using dr As OleDbDataReader = adocomm.ExecuteReader
                adores.Load(dr)
            End Using
            Return adores
        Catch ex As Exception
            ' The message records the class, the method, the exception text and the request's raw
            ' URL. HttpContext.Current is therefore needed even on the error path.
            ocasauthentication.SaveTextToFile("Method : " & _
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
            ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
            " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing on failure rather than an empty table, so they must test for
            ' Nothing before reading rows.
            Return Nothing
        Finally
            ' Finally also runs after the Return statements in Try and Catch, so the command and
            ' connection are disposed on every path.
            adocomm.Dispose()
            adoconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the print data from billmast for one visit. The opcslno argument is matched against
    ''' billmast.vsc_slno and visitkey.vsc_slno, so it carries a visit serial here, not a bill
    ''' serial. One row comes back per billmast row of that visit.
    ''' </summary>
    Public Function GetApproximateConsolidatedPrintPatient(ByVal opcslno As String, Optional ByVal flag As String = "") As System.Data.DataTable
        Dim ocasauthentication As New AppSettings
        Dim adores As System.Data.DataTable
        Dim adocomm As New OleDbCommand
        Dim adoconn As New OleDbConnection
        Dim sql As String = ""
        Dim blnPayroll As String

        adores = New System.Data.DataTable
        blnPayroll = "N"
        Try
            adoconn.ConnectionString = ocasauthentication.GetConnectionString()
            adoconn.Open()
            adocomm.Connection = adoconn


            Dim sMuliHosp As String = ConfigurationManager.AppSettings.Item("Multi")
            If IsNothing(sMuliHosp) Then
                sMuliHosp = "N"
            Else
            End If

            ' Uses ANSI LEFT JOINs, so a bill is kept even when its doctor, patient, user,
            ' counter, salutation or customer row is missing; those columns are then null. The
            ' salutation comes from billmast.sa_code rather than the patient record. The Age
            ' expression follows the same year, month, day and sex format as the consolidated
            ' print. Billdate repeats bmd_date under a second name.
            sql = "SELECT   billmast.bm_no, " &
                  "       billmast.bmd_date, " &
                  "       billmast.bmn_groamt, " &
                  "       billmast.bmn_disamt, " &
                  "       billmast.bmc_slno, " &
                  "       billmast.bmn_netamt, " &
                  "       billmast.bmc_cacr, " &
                  "       billmast.bmn_credit, " &
                  "       billmast.bmn_tottax, " &
                  "       billmast.bmn_totcess, " &
                  "       billmast.rpn_ptpayable, " &
                  "       billmast.bmn_totdeduct, " &
                  "       billmast.rpn_totcopayment, " &
                  "       billmast.bmn_refund, " &
                  "       billmast.bmn_advamount, " &
                  "       billmast.bmc_cancel, " &
                  "       doctor.doc_name, " &
                  "       patient.pt_no, " &
                  "       patient.ptd_dob, " &
                  "       patient.ptn_yearage, " &
                  "       patient.ptn_monthage, " &
                  "       patient.ptn_dayage, " &
                  "       patient.ptc_sex, " &
                  "       initcap(patient.ptc_loadd1) ptc_loadd1, " &
                  "       initcap(patient.ptc_loadd2) ptc_loadd2, " &
                  "       initcap(patient.ptc_loadd3) ptc_loadd3, " &
                  "       initcap(patient.ptc_loadd4) ptc_loadd4, " &
                  "       users.usc_name, " &
                  "       initcap(cnc_desc) cnc_desc, " &
                  "       sac_alias || ' ' || INITCAP (patient.ptc_ptname) ptc_name," &
                    "(" &
                      "DECODE ( " &
                         "NVL (patient.ptN_YEARAGE, 0), " &
                         "0, DECODE ( " &
                               "NVL (patient.ptN_MONTHAGE, 0), " &
                               "0, DECODE (NVL (patient.ptN_DAYAGE, 0), " &
                                          "0, ' ', " &
                                          "TO_CHAR (patient.ptN_DAYAGE) || 'D/'), " &
                               "TO_CHAR (patient.ptN_MONTHAGE) || 'M/'), " &
                         "TO_CHAR (patient.ptN_YEARAGE) || 'Y/') " &
                        "|| DECODE (patient.ptc_sex,'M','Male','F','Female','T','Trasgender','O','Other')" &
                     ")" &
                  "          Age, " &
                  "       cuc_name, " &
                  "       cuc_gstin, " &
                  "       patient.ptc_civilcardno nationalid, " &
                  "       billmast.bmd_date Billdate, " &
                  "       ( " &
                  "        SELECT" &
                  "       vsd_date" &
                  "       FROM" &
                  "        visitkey" &
                  "       WHERE" &
                  "       vsc_slno = '" & Replace(opcslno, "'", "''") & "'" &
                  "       ) visitdate" &
                  "       FROM billmast " &
                  "       LEFT JOIN  " &
                  "       doctor ON doctor.do_code = billmast.do_code  " &
                  "       LEFT JOIN  " &
                  "        patient ON patient.pt_no = billmast.pt_no   " &
                  "       LEFT JOIN  " &
                  "        users ON billmast.us_code = users.us_code " &
                  "       LEFT JOIN  " &
                  "       opcounter ON billmast.cn_code = opcounter.cn_code " &
                  "       LEFT JOIN  " &
                  "       salutation ON salutation.sa_code = billmast.sa_code " &
                  "       LEFT JOIN  " &
                  "       customer ON customer.cu_code = billmast.cu_code    " &
                  "       WHERE " &
                  "       billmast.vsc_slno = '" & Replace(opcslno, "'", "''") & "' "
            ' Loads into a table as in the consolidated method. Logging, the Nothing result on
            ' error and disposal in Finally also work the same way.
            adocomm.CommandText = sql
            Using dr As OleDbDataReader = adocomm.ExecuteReader
                adores.Load(dr)
            End Using
            Return adores
        Catch ex As Exception
            ocasauthentication.SaveTextToFile("Method : " &
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " &
            ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl &
            " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            adocomm.Dispose()
            adoconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' GetRPNo
    ''' </summary>
    ''' <param name="blcode"></param>
    ''' <param name="ptype"></param>
    ''' <param name="mhcode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRPNo(ByVal blcode As String, ByVal ptype As String, ByVal mhcode As String) As String

        Dim rpno As String
        Dim ocasauthentication As New AppSettings
        Dim adocomm As New OleDbCommand
        Dim adoconn As New OleDbConnection
        Dim sql As String = ""
        rpno = ""
        Try
            adoconn.ConnectionString = ocasauthentication.GetConnectionString()
            adoconn.Open()
            adocomm.Connection = adoconn
            ' Each argument has its single quotes doubled before it is placed inside a quoted
            ' literal, so a value such as O'Brien arrives as one argument.
            sql = "Select GEN_RPNO( '" & Replace(blcode, "'", "''") & "','" & Replace(ptype, "'", "''") & "','N','" & Replace(mhcode, "'", "''") & "') from dual"
            adocomm.CommandText = sql
            ' Appending an empty string turns a null function result into "", so on success
            ' callers get a string and never Nothing. Nothing comes back only from the Catch
            ' block.
            rpno = adocomm.ExecuteScalar & ""
            Return rpno
        Catch ex As Exception
            ocasauthentication.SaveTextToFile("Method : " & _
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
            ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
            " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            adocomm.Dispose()
            adoconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' GetRPDoctor
    ''' </summary>
    ''' <param name="Sql"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    '''   20090703
    ''' </history>
    Public Function GetRPDoctor(ByVal Sql As String) As System.Data.DataTable
        Dim ocasauthentication As New AppSettings
        Dim adores As System.Data.DataTable
        Dim adocomm As New OleDbCommand
        Dim adoconn As New OleDbConnection
        Dim strsql As String = ""
        adores = New System.Data.DataTable
        Try
            adoconn.ConnectionString = ocasauthentication.GetConnectionString()
            adoconn.Open()
            adocomm.Connection = adoconn
            strsql = " SELECT  DOCTOR.DO_CODE,DOCTOR.DOC_NAME, initcap(DOCTOR.DOC_NAME)doctorname ,DOCTOR.DOC_ALIAS ,DOCTOR_multi.DOC_RENTYPE, " &
            " DOCTOR_multi.DOC_NONCON,DOCTOR_multi.DON_CONFIRST,DOCTOR.DT_CODE,doc_qual,DOCTOR_MULTI.DOC_TAXCODE,TAX.TXC_DESC,TAX.TXN_SALPER,NVL(DOCTOR_MULTI.DON_TAXSPLITPER,0)DON_TAXSPLITPER FROM DOCTOR , DOCTOR_MULTI ,TAX  " &
            "wHERE ( DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE )   and  (  DOCTOR.DOC_STATUS = 'Y') and  (  DOCTOR_MULTI.DOC_STATUS = 'Y') " &
            " AND  DOCTOR_MULTI.DOC_TAXCODE=TAX.TX_CODE(+) "
            ' The caller's fragment is inserted directly after the fixed conditions and before
            ' ORDER BY, with no separator. It must begin with its own connector, such as " AND
            ' ...", and end with a space. An empty string lists all active doctors.
            strsql += Sql
            strsql += "ORDER BY DOCTOR.DOC_ORDER ,DOCTOR.DOC_NAME ASC "
            ' The limit is applied in an outer query because Oracle assigns ROWNUM before ORDER BY
            ' within one query level. Wrapping keeps the first 50 rows after sorting by DOC_ORDER,
            ' then name. For example, 120 matching doctors return the 50 lowest in that order.
            strsql = "SELECT * FROM (" & strsql & ") WHERE ROWNUM <= 50"
            adocomm.CommandText = strsql
            Using dr As OleDbDataReader = adocomm.ExecuteReader
                adores.Load(dr)
            End Using
            Return adores
        Catch ex As Exception
            ocasauthentication.SaveTextToFile("Method : " & _
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
            ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
            " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            adocomm.Dispose()
            adoconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' GetRPCustomer
    ''' </summary>
    ''' <param name="Sql"></param>
    ''' <returns>Datatable</returns>
    ''' <remarks></remarks>
    ''' <history>
    '''   20090703
    ''' </history>
    Public Function GetRPCustomer(ByVal Sql As String) As System.Data.DataTable
        Dim ocasauthentication As New AppSettings
        Dim adores As System.Data.DataTable
        Dim adocomm As New OleDbCommand
        Dim adoconn As New OleDbConnection
        Dim strsql As String = ""
        adores = New System.Data.DataTable
        Try
            adoconn.ConnectionString = ocasauthentication.GetConnectionString()
            adoconn.Open()
            adocomm.Connection = adoconn

            strsql = " SELECT CUSTOMER.CU_CODE, CUSTOMER.CUC_NAME, " & _
               "   CUSTOMER.CUC_ALIAS,NVL(CUSTOMER_MULTI.CUC_BLACKLISTED,'N') CUC_BLACKLISTED  " & _
                     " FROM CUSTOMER, CUSTOMER_MULTI  " & _
                     "WHERE CUSTOMER.CU_CODE = CUSTOMER_MULTI.CU_CODE " & _
                     " AND (CUSTOMER.CUC_STATUS = 'Y') AND ( CUSTOMER_MULTI.CUC_STATUS = 'Y' ) "
            ' The fragment is appended after the fixed conditions. It needs its own leading
            ' connector, such as " AND ...", because no separator is added; the ORDER BY that
            ' follows starts with a space.
            strsql += Sql
            strsql += " ORDER BY CUSTOMER.CUC_NAME ASC  "
            adocomm.CommandText = strsql
            Using dr As OleDbDataReader = adocomm.ExecuteReader
                adores.Load(dr)
            End Using
            Return adores
        Catch ex As Exception
            ocasauthentication.SaveTextToFile("Method : " & _
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
            ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
            " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            adocomm.Dispose()
            adoconn.Dispose()
        End Try
    End Function

    ''' <summary>
    '''   GetRPSalutation
    ''' </summary>
    ''' <param name="Sql"></param>
    ''' <param name="Orderby"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    '''   20090703
    ''' </history>
    Public Function GetRPSalutation(ByVal Sql As String, Optional ByVal Orderby As String = "") As System.Data.DataTable
        Dim ocasauthentication As New AppSettings
        Dim adores As System.Data.DataTable
        Dim adocomm As New OleDbCommand
        Dim adoconn As New OleDbConnection
        Dim strsql As String = ""
        adores = New System.Data.DataTable
        Try
            adoconn.ConnectionString = ocasauthentication.GetConnectionString()
            adoconn.Open()
            adocomm.Connection = adoconn

            strsql = " SELECT SALUTATION.SA_CODE," & _
               "SALUTATION.SAC_ALIAS,DECODE(NVL(SALUTATION.SAN_ORDER,99999),0,99999,SAN_ORDER) SANORDER FROM SALUTATION WHERE (SALUTATION.SAC_STATUS ='Y') and SAC_SEX in ('F','M')  "
            ' The fragment needs a leading connector. Because the default ORDER BY is appended
            ' with no leading space, the fragment must also end with whitespace.
            strsql += Sql
            ' A non-empty Orderby replaces the default sort completely and must contain the ORDER
            ' BY keywords itself, for example "ORDER BY SANORDER". A value of Nothing or an empty
            ' string falls back to sorting by alias.
            If Not Orderby Is Nothing AndAlso Orderby.Length > 0 Then
                strsql += Orderby
            Else
                strsql += "ORDER BY SALUTATION.SAC_ALIAS  ASC  "
            End If
            adocomm.CommandText = strsql
            Using dr As OleDbDataReader = adocomm.ExecuteReader
                adores.Load(dr)
            End Using
            Return adores
        Catch ex As Exception
            ocasauthentication.SaveTextToFile("Method : " & _
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
            ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
            " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            adocomm.Dispose()
            adoconn.Dispose()
        End Try
    End Function

#End Region
End Class
