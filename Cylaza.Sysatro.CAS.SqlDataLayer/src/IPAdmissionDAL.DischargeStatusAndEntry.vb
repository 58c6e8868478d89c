' Data-access methods for inpatient discharge and death entry, run against an Oracle database
' through OleDb: a day's discharge-progress report, one admission's full record, the transactional
' save of a discharge, and single-value lookups for the discharge date, the open room allocation,
' a death register number and a duplicate check. Each method builds its own connection from
' AppSettings.GetConnectionString, runs its SQL, and disposes the command and connection in
' Finally, so calls share no state. Parameterised statements use positional ? markers, so
' parameters must be added in placeholder order, and the names given to them are only labels.
' Failures are logged through AppSettings.SaveTextToFile with the current request URL; most
' methods then return Nothing, while SaveDischargeEntry rolls back and rethrows.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.Globalization

Partial Public Class IPAdmissionDAL
#Region "Death Entry"

    ''' <summary>
    ''' Returns discharge-progress rows for admissions at hospital HoCode that have a non-cancelled
    ''' discharge request whose discharge date, or request date when no discharge date is set, falls
    ''' on the day of Reqdate. One Oracle statement does this. The patient_information CTE picks the
    ''' admissions, and each later CTE takes the latest or earliest timestamp of one step per ip_no.
    ''' The final SELECT left-joins all of these onto every live request of the admission and orders
    ''' the rows by request time. An admission with several live requests therefore appears once per
    ''' request, including requests dated on other days.
    ''' </summary>
    Public Function GetDischargeStatus(ByVal HoCode As String, ByVal Reqdate As DateTime) As DataTable
        Dim dbconn As New OleDbConnection()
        Dim appset As New AppSettings()
        Dim dbcmd As New OleDbCommand()
        Dim sql As String = ""
        Dim dt As New DataTable()

        Try
            ' The clinical user value is pasted directly in front of the dischargesummary table
            ' name in the dissummary CTE, so it must already carry whatever separator the schema
            ' reference needs; it is neither quoted nor escaped.
            Dim MODName = ""
            MODName = appset.GetClinicalUser()

            dbconn.ConnectionString = appset.GetConnectionString()
            dbconn.Open()
            dbcmd.Connection = dbconn

            ' Only the date part of Reqdate is used, and it is formatted with the invariant
            ' culture so the text fits the dd/MM/yyyy mask; the window runs from 00:00:00 to
            ' 23:59:59 of that day. HoCode has each quote doubled so it stays inside its literal.
            ' The (+) joins keep admissions with no bed, nursing station, customer, scheme or
            ' discharge bill. Doctor, speciality and salutation are inner joins, so an admission
            ' missing any of those is left out.
            sql = " WITH patient_information AS (  SELECT A.pt_no , initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || A.PTC_PTNAME) PTC_PTNAME , b.bdc_no ,c.doc_name,d.spc_desc  ,e.nsc_desc, " & _
                  "               A.ip_no , A.dmd_date billdate, b.bd_code,f.dm_no DisBillNo,f.DMC_CACR DisBillMode,f.dmc_slno DisBillSerial,a.ipd_disc DischargeInitiated ,CUSTOMER.CUC_NAME,CUSTOMER.CU_CODE,A.SC_CODE, SCHEMEMAST.SCC_DESC, A.ins_slno   FROM ipadmiss A ,bed b , doctor c, speciality d,nurstation e,disbillmast f ,CUSTOMER ,SCHEMEMAST,SALUTATION  WHERE " & _
                  "               A.bd_code = b.bd_code (+) and b.ns_code=e.ns_code(+)  AND A.CU_CODE=CUSTOMER.CU_CODE(+)  AND A.SC_CODE=SCHEMEMAST.SC_CODE(+) and a.dmc_slno=f.dmc_slno(+) AND  A.do_code = c.do_code AND c.sp_code = d.sp_code AND A.SA_CODE = SALUTATION.SA_CODE  AND  A.IPC_MHCODE='" & HoCode.Replace("'", "''") & "' and " & _
                  "                 A.ip_no IN  (SELECT ip_no  FROM  disrequestdetl WHERE cancel_user IS NULL AND  " & _
                  "                nvl(DISCHARGE_DATE,REQ_DATE) BETWEEN to_date('" & Reqdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')  " & _
                  "                 AND to_date('" & Reqdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) ), " & _
                  "        medreturnreq AS   (   SELECT  f.ip_no, MAX(f.mrd_date)  mediretreq  FROM patient_information P   LEFT OUTER JOIN mretreqmast f  on  " & _
                  "                                              nvl(f.mrc_cancel,'N') = 'N' AND   f.ip_no = P.ip_no  GROUP BY f.ip_no ), " & _
                  "        dismedication  AS (SELECT g.ip_no,MAX(g.drd_date) dismedication,MAX(g.DRD_ISSUEDATE) dismedicationbill FROM patient_information   LEFT OUTER JOIN patdrgreqmst g ON nvl(g.drc_dischargeadvice,'N') = 'Y'   " & _
                  "                                              AND  nvl(g.drc_cancel,'N') = 'N' AND   g.ip_no = patient_information.ip_no GROUP BY  g.ip_no ), " & _
                  "        medireturn AS (SELECT h.ip_no,MAX(i.mrd_date) medireturn FROM patient_information p  LEFT OUTER JOIN pbillmast h ON h.ip_no = p.ip_no  " & _
                  "                                            LEFT OUTER JOIN  mretdetl i ON nvl(i.mrc_cancel,'N') = 'N' AND i.bmc_slno = h.bmc_slno GROUP BY  h.ip_no ),                                         " & _
                  "        medicinesales  AS (SELECT  j.ip_no, MAX(j.bmd_date) medicine FROM patient_information p  LEFT OUTER JOIN pbillmast j " & _
                  "                                           ON  nvl(j.bmc_cancel,'N') = 'N' AND  j.ip_no = p.ip_no GROUP BY  j.ip_no ), " & _
                  "        ipreceipt_setle AS (SELECT m.ip_no  , MAX(k.ird_date) settlement  FROM patient_information p  LEFT OUTER JOIN ipadmiss m ON m.ip_no = p.ip_no " & _
                  "                                          LEFT OUTER JOIN ipreceipt  k  ON nvl(k.irc_cancel,'N') = 'N' AND k.dmc_slno = m.dmc_slno GROUP BY m.ip_no  ), " & _
                  "        dissummary AS (SELECT l.ip_no, MAX(l.aprvd_date) DischApprov, MAX(l.DISCHARGEDATE)  dischsumm FROM patient_information p  LEFT OUTER JOIN " & MODName & "dischargesummary  l ON  " & _
                  "                                           l.ip_no =p. ip_no GROUP BY l.ip_no),  " & _
                  "        cleaningrequest AS ( SELECT  MIN(m.REQ_DATE) hkrequest,max(m.CLEANED_DATE)hkcomplete,m.ip_no,m.bd_code FROM patient_information p LEFT OUTER JOIN HK_CLEANING m  " & _
                  "                                          ON m.bd_code = p.bd_code and m.REQ_DATE > nvl(p.billdate,sysdate-1) GROUP BY m.ip_no, m.bd_code ) " & _
                  " SELECT  patient_information.pt_no , patient_information.ptc_ptname,patient_information.ip_no,patient_information.bdc_no bed_no,patient_information.doc_name,patient_information.nsc_desc, " & _
                  "             patient_information.spc_desc,patient_information.bd_code , drd.req_date  DischargeIntimation,drd.req_date,nvl(drd.discharge_date,trunc(drd.req_date)) PlanningDate,  " & _
                  "             DECODE (drd.disch_reason, " & _
                  "                       'R', 'Recovered', " & _
                  "                       'E', 'Expired', " & _
                  "                       'Q', 'Discharge on Request', " & _
                  "                       'U', 'Unchabged', " & _
                  "                       'D', 'Diagnosis Only', " & _
                  "                       'A', 'Absconded', " & _
                  "                       'T', 'Autopsy', " & _
                  "                       'H', 'Transfer to Other hospital', " & _
                  "                       'O', 'Others') disch_reason,drd.disch_reason ReasonCode," & _
                  "             CASE WHEN  nvl(medreturnreq.mediretreq ,drd.req_date-1) >  drd.req_date THEN medreturnreq.mediretreq ELSE null END               MedicineReturnRequest, " & _
                  "             CASE WHEN  nvl(dismedication.dismedication ,drd.req_date - 1) >  drd.req_date THEN dismedication.dismedication ELSE null END        DischargeMedicine , " & _
                  "             nvl(DischApprov ,dissummary.dischsumm )        DischargeSummaryFinalised, " & _
                  "             CASE WHEN  nvl(medireturn.medireturn,drd.req_date -1 ) >  drd.req_date THEN medireturn.medireturn ELSE null END        MedicineReturnFinalised, " & _
                  "             CASE WHEN  dismedication.dismedicationbill > dismedication.dismedication THEN dismedication.dismedicationbill ELSE NULL END DischargeMedicineBilled," & _
                  "             patient_information.DischargeInitiated,"

            ' Each CASE WHEN nvl(step, req_date - 1) > req_date shows a step's time only when it
            ' is later than the discharge request; a missing step becomes one day before the
            ' request, fails the test and stays null. With the request at 10:00, a receipt at
            ' 09:30 gives null and one at 10:45 is shown. Total_time is the request-to-bill gap in
            ' days times 1440, rounded to whole minutes: a bill 2 h 30 min after the request is
            ' 0.10417 days, giving 150. Cleaning times count only requests raised after the bill
            ' date, or after one day before now when there is no bill.
            sql = sql + "             patient_information.billdate  BillGenerated, patient_information.DisBillNo,patient_information.DisBillMode, patient_information.DisBillSerial," & _
            "             CASE WHEN  nvl(ipreceipt_setle.settlement,drd.req_date-1 ) >  drd.req_date THEN ipreceipt_setle.settlement ELSE null END        BillReceipt, " & _
            "            cleaningrequest.hkrequest RoomCleanRequest," & _
            "            cleaningrequest.hkcomplete RoomReady," & _
            "            round((patient_information.billdate - drd.req_date) *24*60,'0') Total_time " & _
            "            ,PATIENT_INFORMATION.CUC_NAME,PATIENT_INFORMATION.CU_CODE,PATIENT_INFORMATION.SC_CODE,PATIENT_INFORMATION.SCC_DESC,PATIENT_INFORMATION.INS_SLNO       " & _
            "            FROM patient_information   " & _
            "            LEFT OUTER JOIN disrequestdetl drd ON drd.cancel_user IS NULL  AND  drd.ip_no = patient_information.ip_no  " & _
            "            LEFT OUTER JOIN   MedReturnReq  ON MedReturnReq.ip_no =patient_information.ip_no " & _
            "            LEFT OUTER JOIN   dismedication  ON dismedication.ip_no =patient_information.ip_no " & _
            "            LEFT OUTER JOIN   medireturn  ON medireturn.ip_no = patient_information.ip_no " & _
            "           LEFT OUTER JOIN   medicinesales ON medicinesales.ip_no = patient_information.ip_no " & _
            "           LEFT OUTER JOIN   ipreceipt_Setle ON ipreceipt_Setle.ip_no = patient_information.ip_no " & _
            "           LEFT OUTER JOIN   dissummary ON dissummary.ip_no = patient_information.ip_no " & _
            "           LEFT OUTER JOIN   cleaningrequest  ON cleaningrequest.bd_code = patient_information.bd_code " & _
            "           ORDER BY drd.req_date "


            ' The DECODE turns the one-letter reason into its label, gives null for any other
            ' code, and keeps the raw code as ReasonCode. DischargeMedicineBilled appears only
            ' when the latest issue date is after the latest drug request flagged as discharge
            ' advice. DischargeSummaryFinalised is the approval date or, when that is null, the
            ' summary's discharge date. Cleaning rows join on bed code alone and are grouped per
            ' ip_no and bed, so a bed cleaned under several admissions gives one output row per
            ' group.
            dbcmd.CommandText = sql

            ' The full SQL text is written to the log before every run, through the same
            ' SaveTextToFile used for errors, with no exception attached.
            appset.SaveTextToFile("Method : " & sql, Nothing, "", "")
            ' DataTable.Load takes its columns from the reader's schema, so column names are the
            ' SELECT aliases as Oracle reports them, which are upper-case for unquoted aliases.
            Using drIP As OleDbDataReader = dbcmd.ExecuteReader()
                dt.Load(drIP)
            End Using
            dbconn.Close()

            Return dt

        Catch ex As Exception
            ' Errors are logged and not rethrown. The caller gets Nothing, so a failure is not
            ' mistaken for a day with no requests. The log text reads the current HTTP request,
            ' so this path needs to run inside a web request.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbcmd.Dispose()
            dbconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads one admission's record, selected by IP_NO through the single ? placeholder. Inner
    ''' joins to patient, salutation, doctor, room category, bed and admission reason mean that an
    ''' admission lacking any of these links returns an empty table rather than a partial row.
    ''' Several columns are constants: nat, nur_code, ns_code and ipnumber are empty strings,
    ''' staffcredit is 'N' and currfield is 0. The insurance column is 'N' when INS_SLNO is null or
    ''' '0', and 'Y' otherwise.
    ''' </summary>
    Public Function GetDischargeDetails(IpNo As String) As DataTable
        Dim dbconn As New OleDbConnection()
        Dim appset As New AppSettings()
        Dim dbcmd As New OleDbCommand()
        Dim sql As String = ""
        Dim dt As New DataTable()

        Try
            dbconn.ConnectionString = appset.GetConnectionString()
            dbconn.Open()
            dbcmd.Connection = dbconn

            sql = "   SELECT  IPADMISS.IPD_DATE ,     " & _
                    "        IPADMISS.PT_NO ,      " & _
                    "        IPADMISS.SA_CODE ,      " & _
                    "        SALUTATION.SAC_DESC,    " & _
                    "        DOCTOR.DOC_NAME,    " & _
                    "        SALUTATION.SA_CODE,   " & _
                    "        IPADMISS.PTC_PTNAME ,   " & _
                    "        ROOMCATEGORY.RCC_DESC,ROOMCATEGORY.RC_CODE ,BED.BDC_NO ,ADMNREASON.RSC_DESC," & _
                    "         ipc_guardian, IPC_GUARD_RECODE,ipc_mothername,   " & _
                    "        IPADMISS.PTD_DOB ,          " & _
                    "        IPADMISS.PTN_YEARAGE ,        " & _
                    "        IPADMISS.PTN_MONTHAGE ,      " & _
                    "        IPADMISS.PTN_DAYAGE , IPADMISS.PTC_SEX ,'' nat,    " & _
                    "        IPADMISS.oc_code,ipn_marriageage,   " & _
                    "        IPADMISS.PTC_LOADD1 ,     " & _
                    "        IPADMISS.PTC_LOADD2 ,       " & _
                    "        IPADMISS.PTC_LOADD3 ,          " & _
                    "        IPADMISS.PTC_LOADD4 ,    " & _
                    "        ipadmiss.st_code,            " & _
                    "        IPADMISS.PTC_LOPIN ,           " & _
                    "        IPADMISS.PTC_LOPHONE ,       IPADMISS.ptc_mobile,     " & _
                    "        ipc_pradd1,ipc_pradd2 ,ipc_pradd3,ipc_pradd4,   " & _
                    "        ipc_ptqualification,ipc_spousequalifiation,   " & _
                    "        IPADMISS.RE_CODE ,           " & _
                    "        IPADMISS.PTC_RELATION ,   " & _
                    "        IPADMISS.PT_CODE ,   " & _
                    "        IPADMISS.cu_code ,   " & _
                    "        ip_cardno,       " & _
                    "        ipadmiss.IP_CUREF ,   " & _
                    "        ip_refdate,   " & _
                    "        IPADMISS.PTC_TYPE ,   " & _
                    "        '' nur_code ,   " & _
                    "        '' ns_code,       " & _
                    "        IPADMISS.BD_CODE ,           " & _
                    "        IPADMISS.DO_CODE ,             " & _
                    "        IPADMISS.PTC_REFDOCTOR ,   " & _
                    "        IPADMISS.RS_CODE ,             " & _
                    "        ipadmiss.IP_REMARKS ,         " & _
                    "        IPADMISS.IP_NO ,           " & _
                    "        IPADMISS.US_CODE ,            " & _
                    "        IPADMISS.IPD_DISC ,            " & _
                    "        IPADMISS.IPC_STATUS ,          " & _
                    "        IPADMISS.RC_CODE   ,   " & _
                    "        ipadmiss.dmd_date,   " & _
                    "        ipadmiss.dmc_slno  ,   " & _
                    "        ipadmiss.ipd_part,   " & _
                    "        ipadmiss.DIS_USCODE,'' ipnumber,IPADMISS.sc_code,ipc_icdcode, INS_SLNO    ,   " & _
                    "       decode(nvl(ipadmiss.INS_SLNO,'0'),'0','N','Y') insurance    ,   " & _
                    "        IP_STAY,IPADMISS.IPC_INSCLAIM,ipc_empcode,'N' staffcredit,   " & _
                    "        nvl(IPC_RECAL,'N') IPC_RECAL,   " & _
                    "        ipc_inspprovalcode,pk_code ,pk_stdate,pk_addedon,pk_addedby,   " & _
                    "        Nvl(ipc_copayded_split,'N')ipc_copayded_split,IPC_MHCODE    ,0 currfield ,NVL(PATIENT.PTC_MLC,'N')PTC_MLC ,   " & _
                    "          nvl(patient.ptc_pttype,'NO')ptc_pttype, IPC_ADMITTYPCODE,IPADMISS.RL_CODE,IPC_DIAGNOSIS,   " & _
                    "          ipadmiss.RG_CODE,IPC_FATHERNAME,ipc_mlc,IPADMISS.IPC_INHOUSE,IPADMISS.MS_CODE   " & _
                    "FROM IPADMISS ,PATIENT,SALUTATION,DOCTOR,ROOMCATEGORY,BED,ADMNREASON " & _
                    "WHERE ( IPADMISS.IP_NO = ? )  AND IPADMISS.PT_NO = PATIENT.PT_NO AND SALUTATION.SA_CODE=IPADMISS.SA_CODE " & _
                    " AND IPADMISS.DO_CODE=DOCTOR.DO_CODE AND ROOMCATEGORY.RC_CODE=IPADMISS.RC_CODE AND IPADMISS.BD_CODE=BED.BD_CODE AND ADMNREASON.RS_CODE=IPADMISS.RS_CODE"

            dbcmd.CommandText = sql
            ' A Nothing IpNo is bound as an empty string rather than DBNull; the parameter name is
            ' only a label, since OleDb binds by position.
            dbcmd.Parameters.AddWithValue("@IpNo", If(IpNo, ""))
            Using dataread2 As OleDbDataReader = dbcmd.ExecuteReader()
                dt.Load(dataread2)
            End Using
            dbconn.Close()
            sql = ""
            Return dt
        Catch ex As Exception
            ' After logging, control leaves Try without a Return, so the function gives back
            ' Nothing; callers must check for it before reading rows.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dbconn.Dispose()
        Finally
            dbconn.Dispose()
            dbcmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Records a discharge as two updates under one transaction. The admission row gets the
    ''' discharge date, status and discharging user. The room-allocation row identified by Slno and
    ''' ipno gets the same date as its release date and the same status as its release type.
    ''' Dischargedate must be text in day/month/year order because Oracle parses it with to_date;
    ''' text that does not fit raises an error, which rolls back both updates. A result of True only
    ''' means no error occurred, because affected row counts are not checked: an ipno or Slno that
    ''' matches nothing still commits.
    ''' </summary>
    Public Function SaveDischargeEntry(ByVal status As String, ByVal Uscode As String, ByVal ipno As String, ByVal Slno As String, ByVal Dischargedate As String) As Boolean
        Dim dbconn As New OleDbConnection()
        Dim appset As New AppSettings()
        Dim dbcmd As New OleDbCommand()
        Dim dbtrans As OleDbTransaction = Nothing
        Dim sql As String = ""
        Dim dt As New DataTable()

        Try
            dbconn.ConnectionString = appset.GetConnectionString()
            dbconn.Open()
            dbcmd.Connection = dbconn
            ' The transaction has to be set on the command before it executes, because OleDb will
            ' not run a command on a connection with a pending transaction unless the command
            ' carries that transaction.
            dbtrans = dbconn.BeginTransaction
            dbcmd.Transaction = dbtrans

            sql = sql & "UPDATE ""IPADMISS"" " & _
                      "   SET ""IPD_DISC"" = to_date(?,'dd/mm/YYYY'), " & _
                      "       ""IPC_STATUS"" = ?, " & _
                      "       ""DIS_USCODE"" = ? " & _
                      " WHERE ""IP_NO"" = ? "
            dbcmd.CommandText = sql
            dbcmd.Parameters.AddWithValue("@Dischargedate", If(Dischargedate, ""))
            dbcmd.Parameters.AddWithValue("@status", If(status, ""))
            dbcmd.Parameters.AddWithValue("@Uscode", If(Uscode, ""))
            dbcmd.Parameters.AddWithValue("@ipno", If(ipno, ""))
            dbcmd.ExecuteNonQuery()

            sql = " UPDATE ""RMALL"" " & _
                  "   SET ""RMD_RELESEDATE"" =  to_date(?,'dd/mm/YYYY'), ""RMC_RELESETYPE"" = ? "
            sql = sql & " WHERE     ""RM_SLNO"" = ? " & _
                        "       AND ""IP_NO"" = ? "
            ' Only allocation rows whose RMC_OCCUPBY is 'P' are released; rows with other values
            ' for the same serial and admission stay unchanged.
            sql = sql & "       AND ""RMC_OCCUPBY"" = 'P' "
            dbcmd.CommandText = sql
            ' Clearing is required because binding is positional; otherwise the four earlier
            ' parameters would stay first in the collection and bind to this statement's
            ' placeholders.
            dbcmd.Parameters.Clear()
            dbcmd.Parameters.AddWithValue("@Dischargedate", If(Dischargedate, ""))
            dbcmd.Parameters.AddWithValue("@status", If(status, ""))
            dbcmd.Parameters.AddWithValue("@Slno", If(Slno, ""))
            dbcmd.Parameters.AddWithValue("@ipno", If(ipno, ""))
            dbcmd.ExecuteNonQuery()


            dbtrans.Commit()
            dbconn.Close()
            Return True
        Catch ex As Exception
            ' The transaction is still Nothing when opening the connection or starting the
            ' transaction failed, and in that case there is nothing to roll back.
            If dbtrans IsNot Nothing Then
                If dbtrans IsNot Nothing Then dbtrans.Rollback()
            End If
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The database error is kept as InnerException, so the caller can reach the cause
            ' behind the generic message.
            Throw New Exception("Failed to Save Patient Discharge entry", ex)
        Finally
            dbcmd.Dispose()
            dbconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads DISCHARGE_DATE from the admission's discharge requests whose CANCEL_DATE is null.
    ''' ExecuteScalar takes the first column of the first row, and with several live requests and no
    ''' ORDER BY, the row chosen is not fixed. No row, or a null date, gives Nothing.
    ''' </summary>
    Public Function Getdate(ByVal Ipno As String) As String
        Dim dbconn As New OleDbConnection()
        Dim appset As New AppSettings()
        Dim dbcmd As New OleDbCommand()
        Dim sql As String = ""
        Dim dt As New DataTable()

        Try
            dbconn.ConnectionString = appset.GetConnectionString()
            dbconn.Open()
            dbcmd.Connection = dbconn
            sql = sql + " SELECT DISREQUESTDETL.DISCHARGE_DATE "
            sql = sql + "FROM DISREQUESTDETL "
            sql = sql + "WHERE ip_no =? AND DISREQUESTDETL.CANCEL_DATE IS NULL "

            dbcmd.CommandText = sql
            dbcmd.Parameters.AddWithValue("@Ipno", If(Ipno, ""))
            Dim result As Object = dbcmd.ExecuteScalar
            ' When the provider returns a DateTime, CStr formats it with the current culture's
            ' date pattern and adds the time when it is not midnight, so any caller parsing this
            ' text depends on the server culture.
            Dim date1 As String = If(result Is Nothing OrElse IsDBNull(result), Nothing, CStr(result))

            dbconn.Close()

            Return date1
        Catch ex As Exception
            ' As in GetDischargeDetails, the function returns Nothing after logging, the same
            ' value as when no request exists.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dbconn.Dispose()
        Finally
            dbconn.Dispose()
            dbcmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds the admission's allocation rows at hospital mhcode that have no release type yet and
    ''' have RMC_OCCUPBY of 'P'. Because the query selects every column, ExecuteScalar returns
    ''' RMALL's first column from the first row found, converted to String implicitly under Option
    ''' Strict Off. No matching row gives Nothing, and the row chosen among several is not fixed.
    ''' </summary>
    Public Function GetSLNO(ByVal Ipno As String, mhcode As String) As String
        Dim dbconn As New OleDbConnection()
        Dim appset As New AppSettings()
        Dim dbcmd As New OleDbCommand()
        Dim sql As String = ""
        Dim dt As New DataTable()

        Try
            dbconn.ConnectionString = appset.GetConnectionString()
            dbconn.Open()
            dbcmd.Connection = dbconn

            ' SaveDischargeEntry writes the status into RMC_RELESETYPE on release, so once a
            ' discharge is saved with a non-empty status, the released row no longer matches this
            ' query.
            sql = "  select * from RMALL where IP_NO=? AND RMALL.RMC_RELESETYPE IS NULL AND RMALL.RMC_MHCODE = ? AND RMC_OCCUPBY='P' "

            dbcmd.CommandText = sql
            dbcmd.Parameters.AddWithValue("@Ipno", If(Ipno, ""))
            dbcmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
            Dim srno As String = dbcmd.ExecuteScalar

            dbconn.Close()

            Return srno
        Catch ex As Exception
            ' After an error the function returns Nothing, the same value as when no row matches,
            ' so a caller cannot tell the two cases apart from the result alone.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dbconn.Dispose()
        Finally
            dbconn.Dispose()
            dbcmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' This method is used to get Death register number
    ''' </summary>
    ''' <returns>The Register number in String</returns>
    Public Function GetSerialNo(mhcode As String) As String
        Dim dbconn As New OleDbConnection()
        Dim appset As New AppSettings()
        Dim dbcmd As New OleDbCommand()
        Dim sql As String = ""
        Dim dt As New DataTable()

        Try
            dbconn.ConnectionString = appset.GetConnectionString()
            dbconn.Open()
            dbcmd.Connection = dbconn

            ' The register number comes entirely from the database function GEN_DEATH_REG_NO,
            ' called once for hospital mhcode through a one-row SELECT from dual; the scalar is
            ' converted to String implicitly.
            sql = "select GEN_DEATH_REG_NO(?) from dual"

            dbcmd.CommandText = sql
            dbcmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
            Dim srno As String = dbcmd.ExecuteScalar

            dbconn.Close()

            Return srno
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbcmd.Dispose()
            dbconn.Dispose()
        End Try
    End Function

    Public Function GetRelation() As DataTable
        Dim dbconn As New OleDbConnection()
        Dim appset As New AppSettings()
        Dim dbcmd As New OleDbCommand()
        Dim sql As String = ""
        Dim dt As New DataTable()

        Try
            dbconn.ConnectionString = appset.GetConnectionString()
            dbconn.Open()
            dbcmd.Connection = dbconn

            ' Returns every column of the whole Relation table, sorted by rec_desc in ascending
            ' order; the caller picks the columns it needs. On error the result is Nothing, not an
            ' empty table.
            sql = "select * from Relation order by rec_desc asc"

            dbcmd.CommandText = sql
            Using dataread2 As OleDbDataReader = dbcmd.ExecuteReader()
                dt.Load(dataread2)
            End Using
            dbconn.Close()

            Return dt

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbcmd.Dispose()
            dbconn.Dispose()
        End Try
    End Function


    Public Function ChkDeathEntryDuplication(ByVal pno As String) As String
        Dim dbconn As New OleDbConnection()
        Dim appset As New AppSettings()
        Dim dbcmd As New OleDbCommand()
        Dim sql As String = ""
        Dim dt As New DataTable()

        Try
            dbconn.ConnectionString = appset.GetConnectionString()
            dbconn.Open()
            dbcmd.Connection = dbconn

            Dim Chk As String = ""

            ' The duplicate test is done entirely by the database function
            ' CHK_duplicate_deathentry for pno. Its result is returned unchanged apart from the
            ' implicit String conversion, so that function sets the meaning of the value. On error
            ' the method returns Nothing, which a caller has to tell apart from any value the
            ' function itself returns.
            sql = " select CHK_duplicate_deathentry(?) from dual "


            dbcmd.CommandText = sql
            dbcmd.Parameters.AddWithValue("@pno", If(pno, ""))
            Chk = dbcmd.ExecuteScalar


            dbconn.Close()

            Return Chk

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbcmd.Dispose()
            dbconn.Dispose()
        End Try
    End Function

#End Region

End Class
