' Reads bed-booking, inpatient admission and inpatient bill records for the inpatient admission
' and change-bed screens, using Oracle-dialect SQL (nvl, decode, initcap, (+) outer joins) over
' OLE DB. Each public method opens its own connection from the string that AppSettings supplies,
' builds its SQL with positional "?" markers, and binds values with AddWithValue in the same order
' as the markers appear in the text. The results are loaded into a DataTable or read as a scalar
' count. No state is shared between the methods, and each one disposes its command and connection
' in Finally. On any exception a method logs the method name and the request's raw URL through
' SaveTextToFile, then returns Nothing for tables or 0 for counts.
Imports Cylaza.Sysatro.CAS.CoreManagement
Imports System.Text.RegularExpressions
Imports System.Data.OleDb
Imports System.Web.HttpContext
Imports System.Security
Imports System.Math
Imports System.Reflection


Partial Public Class IPAdmissionDAL

#Region "CHANGE BED"

    ''' <summary>
    ''' Counts non-cancelled bookings whose PT_NO equals Pt_No or whose PTC_PTNAME equals ptname
    ''' exactly. It returns one row per PT_NO, room type description and BKD_BOOKING, newest
    ''' BKD_BOOKING first. For example, three matching rows that share PT_NO and room type but have
    ''' two distinct BKD_BOOKING values come back as two rows with counts of 2 and 1. A null
    ''' argument is bound as an empty string. The method returns Nothing on any failure.
    ''' </summary>
    Public Function GetBedBookingCount(ByVal Pt_No As String, ByVal ptname As String) As DataTable
        Dim ClsAppSettings As New AppSettings()
        Dim oDB As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim rdr As OleDbDataReader
        'clinical user variable
        Dim strUsercode As String = ""
        Dim strSql As String = ""
        Dim dtBedBookingCount As New DataTable
        Try
            oDB.ConnectionString = ClsAppSettings.GetConnectionString()
            oDB.Open()
            ' get the clinical user
            strUsercode = ClsAppSettings.GetClinicalUser()
            cmd.Connection = oDB
            strSql = " select count(*) count,PT_NO,ROOMTYPE.RTC_DESC,BEDBOOKING.BKD_BOOKING from bedbooking,roomtype "
            ' OLE DB "?" markers are positional, so the two AddWithValue calls below must stay in
            ' this order: patient number first, then name.
            strSql &= "where ((BEDBOOKING.PT_NO = ?) OR (BEDBOOKING.PTC_PTNAME = ?)) AND "
            cmd.Parameters.AddWithValue("?", If(Pt_No, ""))
            cmd.Parameters.AddWithValue("?", If(ptname, ""))
            ' The room type join supplies RTC_DESC. Rows whose BKC_CANCEL is null are dropped as
            ' well as 'C' rows, because a comparison with null is never true.
            strSql &= "BEDBOOKING.RT_CODE = ROOMTYPE.RT_CODE AND BEDBOOKING.BKC_CANCEL <> 'C'  "
            ' Every non-aggregated column in the select list is grouped here, so count(*) is the
            ' number of booking rows per group.
            strSql &= "group by PT_NO,RTC_DESC,BKD_BOOKING  ORDER BY BEDBOOKING.BKD_BOOKING DESC "
            cmd.CommandText = strSql
            rdr = cmd.ExecuteReader
            ' Using disposes the reader once Load has copied all rows, which frees the connection
            ' so it can be closed before returning.
            Using rdr
                dtBedBookingCount.Load(rdr)
            End Using
            oDB.Close()
            Return dtBedBookingCount
        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing, since an empty DataTable means no match rather than
            ' an error.
            Return Nothing
        Finally
            ' Disposing the connection here closes it even when an exception skipped the explicit
            ' Close in the Try block.
            cmd.Dispose()
            oDB.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns each non-cancelled booking row for a patient number or name, together with the
    ''' doctor name and room type description. Unlike GetBedBookingCount, it does not group or sort
    ''' the rows. The method returns Nothing on failure.
    ''' </summary>
    Public Function GetBookedBedDetails(ByVal Ptn As String, ByVal ptname As String) As DataTable
        Dim oDB As New OleDbConnection
        Dim ClsAppSettings As New AppSettings()
        Dim cmd As New OleDbCommand
        Dim rdr As OleDbDataReader
        Dim strSQL As String = ""
        Dim dtBookedBed As New DataTable
        Try
            oDB.ConnectionString = ClsAppSettings.GetConnectionString()
            oDB.Open()
            cmd.Connection = oDB
            strSQL = " SELECT BEDBOOKING.BK_SLNO, "
            ' trunc removes the time of day, so BKD_DATE comes back as midnight of the booking
            ' day.
            strSQL &= "            trunc(BEDBOOKING.BKD_DATE) BKD_DATE, "
            strSQL &= "            BEDBOOKING.PT_NO,  "
            strSQL &= "            BEDBOOKING.RT_CODE,            "
            strSQL &= "            DOCTOR.DOC_NAME,           "
            strSQL &= "            BEDBOOKING.BKD_BOOKING,    "
            strSQL &= "            BEDBOOKING.BKC_CANCEL,ROOMTYPE.RTC_DESC   "
            strSQL &= "    FROM BEDBOOKING,ROOMTYPE,DOCTOR "
            ' DOCTOR and ROOMTYPE are inner joins, so a booking with no matching doctor or room
            ' type code is not returned.
            strSQL &= "WHERE BEDBOOKING.DO_CODE = doctor.do_code and  "
            ' The stored name is passed through initcap before comparison, so a stored "ABC DEF"
            ' only matches a ptname given as "Abc Def".
            strSQL &= "        ((BEDBOOKING.PT_NO = ?) OR (initcap(BEDBOOKING.PTC_PTNAME) = ?))" & "AND "
            cmd.Parameters.AddWithValue("?", If(Ptn, ""))
            cmd.Parameters.AddWithValue("?", If(ptname, ""))
            strSQL &= "        BEDBOOKING.RT_CODE = ROOMTYPE.RT_CODE AND "
            strSQL &= "        BEDBOOKING.BKC_CANCEL <> 'C' "
            cmd.CommandText = strSQL
            rdr = cmd.ExecuteReader
            Using rdr
                dtBookedBed.Load(rdr)
            End Using
            oDB.Close()
            Return dtBookedBed
        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oDB.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the full admission record for one IP_NO, with descriptions looked up from about
    ''' twenty master tables. The connection's Session must hold "HoCode", which filters the patient
    ''' payment-type lookups. The result is an empty table when no admission or required join
    ''' matches, and Nothing on failure.
    ''' </summary>
    Public Function GetAdmittedPatientDetails(ByVal ipno As String) As DataTable
        Dim strSql As String = ""
        Dim oDB As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dtIPYes As New DataTable
        Dim ClsAppSettings As New AppSettings()
        Try
            oDB.ConnectionString = ClsAppSettings.GetConnectionString()
            oDB.Open()
            cmd.Connection = oDB

            strSql = " SELECT  ipadmiss.IPD_DATE ,   "
            strSql += "        ipadmiss.PT_NO ,    "
            strSql += "        ipadmiss.SA_CODE ,      "
            strSql += "        ipadmiss.PTC_PTNAME , IPADMISS.ID_CODE, IDPROOFS.IDC_DESC, IPADMISS.IPC_IDNUMBER, "
            strSql += "        ipadmiss.ipc_guardian, ipadmiss.IPC_GUARD_RECODE,ipadmiss.ipc_mothername,IPC_MOTHERNAME, "
            strSql += "        ipadmiss.PTD_DOB ,        "
            strSql += "        ipadmiss.PTN_YEARAGE ,      "
            strSql += "        ipadmiss.PTN_MONTHAGE ,    "
            strSql += "        ipadmiss.PTN_DAYAGE , IPADMISS.PTC_SEX ,'' nat,  "
            strSql += "        ipadmiss.oc_code,ipn_marriageage, "
            strSql += "        ipadmiss.PTC_LOADD1 ,   "
            strSql += "        ipadmiss.PTC_LOADD2 ,     "
            strSql += "        ipadmiss.PTC_LOADD3 ,        "
            strSql += "        ipadmiss.PTC_LOADD4 ,  "
            strSql += "        ipadmiss.IPC_PRADD1, "
            strSql += "        ipadmiss.IPC_PRADD2, "
            strSql += "        ipadmiss.IPC_PRADD3, "
            strSql += "        ipadmiss.IPC_PRADD4, "
            strSql += "        ipadmiss.PTC_LOPIN , "
            strSql += "        ipadmiss.PTC_LOPHONE ,IPADMISS.ptc_mobile,"
            strSql += "        ipc_pradd1,ipc_pradd2 ,ipc_pradd3,ipc_pradd4, "
            strSql += "        ipc_ptqualification,ipc_spousequalifiation, "
            strSql += "        ipadmiss.RE_CODE ,K.REC_DESC KinRelation, "
            strSql += "        ipadmiss.PTC_RELATION , "
            strSql += "        ipadmiss.PT_CODE , "
            strSql += "        ipadmiss.cu_code , "
            strSql += "        ip_cardno,     "
            strSql += "        ipadmiss.IP_CUREF , "
            strSql += "        ipadmiss.ip_refdate, "
            strSql += "        ipadmiss.PTC_TYPE , "
            strSql += "        '' nur_code , "
            strSql += "        ipadmiss.BD_CODE , "
            strSql += "        bed.BDC_NO ,         "
            strSql += "        ipadmiss.DO_CODE , "
            strSql += "        ipadmiss.IPC_ADMITDOCODE ,ipadmiss.IPC_ADMPLAN, "
            strSql += "        ipadmiss.PTC_REFDOCTOR , "
            strSql += "        ipadmiss.RS_CODE , "
            strSql += "        ADMNREASON.RSC_DESC ,  "
            strSql += "        ipadmiss.IP_REMARKS , "
            strSql += "        ipadmiss.IP_NO , "
            strSql += "        ipadmiss.US_CODE , "
            strSql += "        ipadmiss.IPD_DISC , "
            strSql += "        ipadmiss.IPC_STATUS , "
            strSql += "        ipadmiss.RC_CODE   , "
            strSql += "        roomcategory.RCC_DESC, "
            strSql += "        ipadmiss.dmd_date, "
            strSql += "        ipadmiss.dmc_slno, "
            strSql += "        ipadmiss.ipd_part, "
            strSql += "        ipadmiss.rc_code, "
            strSql += "        roomcategory.RCC_DESC, "
            strSql += "        ipadmiss.DIS_USCODE,'' ipnumber,ipadmiss.ipc_icdcode, ipadmiss.INS_SLNO,  "
            ' The flag is derived from INS_SLNO: a null value becomes '0' and yields 'N', while a
            ' value such as 17 yields 'Y'.
            strSql += "        decode(nvl(ipadmiss.INS_SLNO,'0'),'0','N','Y') insurance, "
            strSql += "        IP_STAY,IPADMISS.IPC_INSCLAIM,ipc_empcode,'N' staffcredit, "
            strSql += "        nvl(ipadmiss.IPC_RECAL,'N') IPC_RECAL, "
            strSql += "        ipadmiss.ipc_inspprovalcode,ipadmiss.pk_stdate,ipadmiss.pk_addedon,ipadmiss.pk_addedby, "
            strSql += "        Nvl(ipadmiss.ipc_copayded_split,'N')ipc_copayded_split,ipadmiss.IPC_MHCODE,"
            ' Literal columns such as currfield, nat, nur_code, staffcredit and ipnumber carry the
            ' same fixed value on every row. They only add those column names to the DataTable.
            strSql += "        0 currfield ,NVL(A.PTC_MLC,'N')PTC_MLC , "
            strSql += "        nvl(A.ptc_pttype,'NO')ptc_pttype,"
            strSql += "        ipadmiss.RL_CODE,D.RLC_DESC RELIGION,IPC_DIAGNOSIS, "
            strSql += "        ipadmiss.RG_CODE, C.RGC_DESC REGION,IPC_FATHERNAME,ipc_mlc,"
            strSql += "        IPADMISS.IPC_INHOUSE,IPADMISS.MS_CODE,G.MSC_DESC MARRITALSTATUS, "
            strSql += "        ipadmiss.OC_CODE,I.OCC_DESC Occupation,K.REC_DESC KinRelation,"
            strSql += "        J.DOC_NAME, S.DOC_NAME AS ADMIT_DOC_NAMER,Ipadmiss.Ipc_Rtcode rt_code, "
            ' RTC_DESC is taken from the admission's IPC_RTCODE, not from the bed's room type, so
            ' it can differ from the bed currently assigned. The subquery must match at most one
            ' row, or the query fails and the method returns Nothing.
            strSql += " (Select Rtc_Desc From Roomtype Where Rt_Code = Ipadmiss.Ipc_Rtcode) RTC_DESC, "
            strSql += " bed.ns_code, NURSTATION.NSC_DESC,"
            strSql += "        ipadmiss.IPC_ADMITTYPCODE, ADMISSIONTYPE.ADC_DESCRIPTION,"
            strSql += "        ipadmiss.SC_CODE,SCHEMEMAST.SCC_DESC, ipadmiss.pk_code,packagemaster.PKC_DESC,ipadmiss.IPC_GUARD_RECODE,ipadmiss.st_code,st.ST_DESC,ipadmiss.IPC_CUSTAPPROVALNO,ipadmiss.IPD_CUSTAPPROVALDT, A.PTC_NATIONALITY PTC_NATIONALITY,A.PTN_REGFEE, A.NC_CODE NATIONALCODE, A.PTC_FOREIGNER,CUSTOMER.CUC_NAME,ipc_extrarent,ipadmiss.ipc_eccode IPC_ECCODE,ipadmiss.ipc_eccode_start IPC_ECCODE_START,ipadmiss.IPC_TAXREQ,"
            strSql += "        IPADMISS.IPC_REFDOCODE,REFDOCTOR.DOC_NAME REFDOCNAME,IPADMISS.IPC_REFHOCODE,REFHOSP.RHC_DESC,Ipadmiss.Pkc_Status,ipc_BystanderName,Ipc_BystanderPhone,ipadmiss.IPC_ASSGN_DOCODE,M.DOC_NAME AS ASSIGNED_DOC_NAME,   "
            ' These two scalar subqueries each need at most one active, IP-applicable payment-type
            ' row per patient and hospital code. A second such row makes the query fail.
            strSql += "        (Select Ptc_Blip_Paytype From Patient_Paymenttype Where Patient_Paymenttype.Pt_No = Ipadmiss.Pt_No And Mh_Code = ? "
            ' A missing session value is bound as an empty string. This parameter and the next are
            ' bound before ipno because their markers appear earlier in the SQL text.
            cmd.Parameters.AddWithValue("?", If(CStr(Current.Session("HoCode")), ""))
            strSql += "        And Ptc_Status = 'Y' And Nvl(Ptc_Ipapplicable,'N') = 'Y') Ptc_Blip_Paytype, "
            strSql += "        (Select Ptc_Phip_Paytype From Patient_Paymenttype Where Patient_Paymenttype.Pt_No = Ipadmiss.Pt_No And Mh_Code = ? "
            cmd.Parameters.AddWithValue("?", If(CStr(Current.Session("HoCode")), ""))
            strSql += "        And Ptc_Status = 'Y' And Nvl(Ptc_Ipapplicable,'N') = 'Y') Ptc_Phip_Paytype "
            strSql += "        FROM IPADMISS ipadmiss, PATIENT A, SALUTATION B,REGION C,RELIGION D,MSTATUS G , occupation I, doctor J, relation K ,doctor S, "
            strSql += "        state st,bed,roomcategory,ADMNREASON,SCHEMEMAST,packagemaster,admissiontype,nurstation,roomtype,idproofs,CUSTOMER, "
            strSql += "           REFHOSP,REFDOCTOR, doctor M "
            ' The markers are bound in textual order: HoCode, HoCode, then ipno. Moving any SQL
            ' fragment means reordering the AddWithValue calls too.
            strSql += "       WHERE  ipadmiss.IP_NO = ?  "
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            ' PATIENT, doctor J, bed and roomcategory are inner joins, so an admission missing any
            ' of these links returns no row. Every other lookup is an outer join and yields null
            ' descriptions when its code has no match.
            strSql += "       AND ipadmiss.PT_NO = A.PT_NO        "
            strSql += "       and ipadmiss.SA_CODE=B.SA_CODE(+)         "
            strSql += "       and ipadmiss.RG_CODE=C.RG_CODE(+)         "
            strSql += "       and ipadmiss.RL_CODE=D.RL_CODE(+)         "
            strSql += "       and ipadmiss.MS_CODE=G.MS_CODE(+)          "
            strSql += "       and ipadmiss.OC_CODE=I.OC_CODE(+)         "
            strSql += "       and ipadmiss.RE_CODE = K.RE_CODE(+)         "
            strSql += "       and J.DO_CODE = ipadmiss.DO_CODE       "
            ' The doctor table is joined three times under J, S and M, for DO_CODE,
            ' IPC_ADMITDOCODE and IPC_ASSGN_DOCODE. Only the J match is required.
            strSql += "       and S.DO_CODE(+) = ipadmiss.IPC_ADMITDOCODE  and M.DO_CODE(+) = ipadmiss.IPC_ASSGN_DOCODE     "
            strSql += "       and st.st_code(+) = ipadmiss.st_code       "
            strSql += "       and ipadmiss.bd_code = bed.bd_code       "
            strSql += "       and ipadmiss.rc_code = roomcategory.rc_code        "
            strSql += "       and ipadmiss.rs_code = ADMNREASON.rs_code(+)  "
            strSql += "       and bed.rt_code=roomtype.rt_code(+)"
            strSql += "       and bed.ns_code=nurstation.ns_code(+)"
            strSql += "       and ipadmiss.IPC_ADMITTYPCODE=admissiontype.ad_code(+)"
            strSql += "       and SCHEMEMAST.SC_CODE(+) =ipadmiss.SC_CODE"
            strSql += "       and packagemaster.pk_code(+)=ipadmiss.pk_code AND idproofs.ID_CODE(+)=IPADMISS.ID_CODE AND CUSTOMER.CU_CODE(+)=IPADMISS.CU_CODE"
            strSql += "         AND IPADMISS.IPC_REFDOCODE=REFDOCTOR.DO_CODE(+)"
            strSql += "         AND IPADMISS.IPC_REFHOCODE=REFHOSP.RH_CODE(+)"


            cmd.CommandText = strSql
            Using sqlDtr = cmd.ExecuteReader
                dtIPYes.Load(sqlDtr)
            End Using

            oDB.Close()
            Return dtIPYes
        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oDB.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns a shorter, display-formatted admission row for one IP_NO. The name is prefixed with
    ''' the salutation alias, ptc_type is turned into text, and the age is built as a single string.
    ''' Every join is an inner join, so the admission must have a salutation, a doctor with a
    ''' speciality and department, a bed with a nurse station and room type, and a user, or the
    ''' table comes back empty.
    ''' </summary>
    Public Function GetAdmittedPatientDetailsforprnt(ByVal ipno As String) As DataTable
        Dim strSql As String = ""
        Dim oDB As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dtIPYes As New DataTable
        Dim ClsAppSettings As New AppSettings()
        Try
            oDB.ConnectionString = ClsAppSettings.GetConnectionString()
            oDB.Open()
            cmd.Connection = oDB

            strSql = "SELECT IPADMISS.IPD_DATE, "
            strSql += "       IPADMISS.PT_NO, "
            strSql += "       IPADMISS.IP_NO, "
            strSql += "       IPADMISS.INS_SLNO, "
            strSql += "       BED.BDC_NO, "
            strSql += "       SAC_ALIAS || ' ' || IPADMISS.PTC_PTNAME PTC_PTNAME, "
            strSql += "       IPADMISS.PTC_LOADD1, "
            strSql += "       IPADMISS.PTC_LOADD2, "
            strSql += "       IPADMISS.PTC_LOADD3, "
            strSql += "       IPADMISS.PTC_LOADD4, "
            strSql += "       IPADMISS.PTC_LOPIN, "
            strSql += "       IPADMISS.PTC_LOPHONE, "
            strSql += "       IPADMISS.PTC_SEX, "
            strSql += "       IPADMISS.PTD_DOB, "
            strSql += "       IPADMISS.PTN_YEARAGE, "
            strSql += "       IPADMISS.PTN_MONTHAGE, "
            strSql += "       IPADMISS.PTN_DAYAGE, "
            strSql += "       DEPARTMENT.DPC_DESC dept, "
            strSql += "       IPADMISS.BD_CODE, "

            ' USNAME and USC_NAME both come from the same users row, which is matched on
            ' IPADMISS.US_CODE.
            strSql += "      (SELECT usc_name from users where users.us_code=IPADMISS.US_CODE)USNAME, "

            strSql += "       DOC_NAME, "
            strSql += "       IPADMISS.IP_NO, "
            strSql += "       IPADMISS.US_CODE, "
            strSql += "       PATIENT.MS_CODE, "
            strSql += "       (select msc_desc from mstatus where ms_code=IPADMISS.ms_code) maritalstatus, "
            strSql += "       RTC_DESC, "
            strSql += "       INITCAP (NSC_DESC) NSC_DESC, "
            strSql += "       Patient.rg_code, "
            strSql += "       Patient.ptc_nationality, "
            ' Only 'C' gives 'Cash'. Every other value, including null, gives 'Credit'.
            strSql += "       DECODE (IPADMISS.ptc_type, 'C', 'Cash', 'Credit') ptc_type, "
            strSql += "       INITCAP (USC_NAME) USC_NAME, "
            ' Each age part that is zero or null becomes a single space, and TRIM strips the
            ' spaces at the ends. For example, year 5, month 3 and day 0 give '5Yrs  3Mnts   '
            ' followed by ' ', which TRIM turns into "5Yrs  3Mnts".
            strSql += "       TRIM ( "
            strSql += "          DECODE (NVL (IPADMISS.PTN_YEARAGE, 0), "
            strSql += "                  0, ' ', "
            strSql += "                  IPADMISS.PTN_YEARAGE || 'Yrs  ') "
            strSql += "          || DECODE (NVL (IPADMISS.PTN_MONTHAGE, 0), "
            strSql += "                     0, ' ', "
            strSql += "                     IPADMISS.PTN_MONTHAGE || 'Mnts   ') "
            strSql += "          || DECODE (NVL (IPADMISS.PTN_DAYAGE, 0), "
            strSql += "                     0, ' ', "
            strSql += "                     IPADMISS.PTN_DAYAGE || 'Days')) "
            strSql += "          age, "
            strSql += "       IPADMISS.st_code, "
            strSql += "       (select st_desc from state where st_code=ipadmiss.st_code) stdesc, "
            strSql += "       IPADMISS.ipc_guardian, "
            strSql += "       IPADMISS.ipc_guard_recode, "
            strSql += "       IPADMISS.ptc_relation, "
            strSql += "       IPADMISS.ptc_mobile,IPADMISS.PTC_REFDOCTOR "
            strSql += "  FROM IPADMISS, "
            strSql += "       Patient, "
            strSql += "       BED, "
            strSql += "       DEPARTMENT, "
            strSql += "       SPECIALITY, "
            strSql += "       DOCTOR, "
            strSql += "       salutation, "
            strSql += "       nurstation, "
            strSql += "       roomtype, "
            strSql += "       users "
            strSql += " WHERE     IPADMISS.IP_NO = ? "
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            strSql += "       AND IPADMISS.SA_CODE = salutation.sa_code "
            ' The department is reached through the admitting doctor's speciality, so a doctor
            ' without a speciality or department removes the row.
            strSql += "       AND (DEPARTMENT.DP_CODE = SPECIALITY.DP_CODE) "
            strSql += "       AND (SPECIALITY.SP_CODE = DOCTOR.SP_CODE) "
            strSql += "       AND (DOCTOR.DO_CODE = IPADMISS.DO_CODE) "
            strSql += "       AND (IPADMISS.PT_NO = PATIENT.PT_NO) "
            strSql += "       AND (BED.BD_CODE = IPADMISS.BD_CODE) "
            strSql += "       AND BED.NS_CODE = NURSTATION.NS_CODE "
            strSql += "       AND BED.RT_CODE = ROOMTYPE.RT_CODE "
            strSql += "       AND users.us_code = IPADMISS.us_code "
            cmd.CommandText = strSql
            Using sqlDtr = cmd.ExecuteReader
                dtIPYes.Load(sqlDtr)
            End Using
            oDB.Close()
            Return dtIPYes
        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oDB.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts the pharmacy bills on pbillmast for an IP_NO that are not cancelled and have bmc_cacr
    ''' 'I'. The method returns 0 both when there are no such bills and when the query fails, so the
    ''' two cases cannot be told apart.
    ''' </summary>
    Public Function CheckAdmissionPharmacybill(ByVal ipno As String) As Integer
        Dim ClsAppSettings As New AppSettings()
        Dim oDB As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim rowsAffected As Integer
        Dim strNewrefno As String
        'clinical user variable
        Dim strUsercode As String = ""
        Dim strSql As String = ""
        strNewrefno = "0"
        Try
            oDB.ConnectionString = ClsAppSettings.GetConnectionString()
            oDB.Open()
            ' get the clinical user
            strUsercode = ClsAppSettings.GetClinicalUser()
            cmd.Connection = oDB
            ' Here a null bmc_cancel counts as not cancelled because nvl maps it to 'N'. This
            ' differs from the BKC_CANCEL test in the booking queries.
            strSql = " select count ( *) from pbillmast where ip_no = ? and nvl(bmc_cancel,'N') ='N' and bmc_cacr ='I'  "
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            cmd.CommandText = strSql
            ' ExecuteScalar returns an Object that is converted implicitly to String and then
            ' parsed by CInt. For example, a count of 2 becomes "2" and then 2.
            strNewrefno = cmd.ExecuteScalar
            rowsAffected = CInt(strNewrefno)
        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            rowsAffected = 0
        Finally
            cmd.Dispose()
            oDB.Dispose()
        End Try
        Return rowsAffected
    End Function
    ''' <summary>
    ''' Counts bills on billmast with the same rules as CheckAdmissionPharmacybill. It returns 0 for
    ''' no bills and also on failure.
    ''' </summary>
    Public Function checkAdmissionLabbill(ByVal ipno As String) As Integer
        Dim ClsAppSettings As New AppSettings()
        Dim oDB As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim rowsAffected As Integer
        Dim strNewrefno As String
        'clinical user variable
        Dim strUsercode As String = ""
        Dim strSql As String = ""
        strNewrefno = "0"
        Try
            oDB.ConnectionString = ClsAppSettings.GetConnectionString()
            oDB.Open()
            ' get the clinical user
            strUsercode = ClsAppSettings.GetClinicalUser()
            cmd.Connection = oDB
            ' strSql starts empty, so the appended fragments form exactly one statement. The ip_no
            ' marker is the only parameter.
            strSql &= "SELECT count (*) "
            strSql &= "FROM billmast "
            strSql &= "WHERE ip_no    =? "
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            strSql &= "AND nvl(bmc_cancel,'N') ='N' "
            strSql &= "AND bmc_cacr   = 'I'"
            cmd.CommandText = strSql
            strNewrefno = cmd.ExecuteScalar
            rowsAffected = CInt(strNewrefno)
        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            rowsAffected = 0
        Finally
            cmd.Dispose()
            oDB.Dispose()
        End Try
        Return rowsAffected
    End Function
    ''' <summary>
    ''' Returns the rmc_relesetype value of every rmall row for the IP_NO, ordered by rm_slno from
    ''' lowest to highest. The table is empty when none exist, and the method returns Nothing on
    ''' failure.
    ''' </summary>
    Public Function checkAdmissionReleseType(ByVal ipno As String) As DataTable
        Dim ClsAppSettings As New AppSettings()
        Dim oDB As New OleDbConnection
        Dim ccb As New OleDbCommand
        Dim strClinicalUser As String

        'clinical user variable
        Dim strUsercode As String = ""
        Dim dtRelesetype As New DataTable
        Dim strSql As String = ""
        strClinicalUser = ""
        Dim strPvtsms As String = ""
        Dim cmd As New OleDbCommand

        Try
            oDB.ConnectionString = ClsAppSettings.GetConnectionString()
            oDB.Open()
            ' get the clinical user
            strUsercode = ClsAppSettings.GetClinicalUser()
            cmd.Connection = oDB


            ' Ordering by rm_slno lets a caller read the first and last rows of the table as the
            ' earliest and latest entries.
            strSql = strSql + "SELECT rmc_relesetype FROM rmall WHERE ip_no=? ORDER BY rmall.rm_slno ASC"
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            cmd.CommandText = strSql
            Using sqlDtr = cmd.ExecuteReader
                dtRelesetype.Load(sqlDtr)
            End Using

            oDB.Close()
            strPvtsms = ""
            Return dtRelesetype


        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oDB.Dispose()
        End Try
    End Function
#End Region

End Class
