' Reads in-patient data from an Oracle database over OLE DB and returns each result as a new
' DataTable. Each public function follows the same steps: open its own connection from the
' AppSettings connection string, build a SQL string piece by piece, bind values through positional
' "?" parameters, load a reader into the table, then dispose the command and connection in
' Finally. The dashboard and release-request queries also filter on the "HoCode" value in the
' current HTTP session, so they need a live web request. On any exception a function logs through
' AppSettings.SaveTextToFile and returns Nothing instead of throwing, so callers must check for
' Nothing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.DataLayer
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Globalization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web
Partial Public Class InPatientDAL
    Dim sClinicalUser As String = ""
#Region "Dashboard view"
    ''' <summary>
    ''' Builds the dashboard list of admissions that currently hold a bed allocation, one row per
    ''' matching RMALL row, sorted by bed number. Every optional argument only adds or changes
    ''' clauses. Empty OutletCode or NSCode drops that filter. CallFrom "NS" adds a handover column,
    ''' and when UsCode is also set it joins the handover tables. sFrom "BS" widens the occupancy
    ''' filter and adds Rmc_Occupby to the columns. RowLimit caps the result.
    ''' </summary>
    Public Function GetInPatientList(Optional ByVal OutletCode As String = "", Optional ByVal NSCode As String = "", Optional ByVal ShowDischargedPatient As Boolean = False, Optional ByVal DischargeTimeLaps As Date = #12:00:00 AM#, Optional ByVal RowLimit As Boolean = False, Optional ByVal CallFrom As String = "", Optional filter As String = "", Optional UsCode As String = "", Optional sHandover As Boolean = False, Optional ByVal sFrom As String = "") As DataTable
        Dim Apps As New AppSettings
        Dim sSQLString As String = ""
        Dim oDatatable As New DataTable
        Dim oOleDbDataReader As OleDbDataReader
        Dim oOleDbCommand As New OleDbCommand
        Dim oOleDbConnection As New OleDbConnection
        Dim sClinicalUser As String = ""
        Try
            sClinicalUser = Apps.GetClinicalUser()
            oOleDbConnection.ConnectionString = Apps.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            sSQLString = ""

            sSQLString &= "  SELECT IPADMISS.IP_NO, IPADMISS.IPC_CURSTATUS,IPADMISS.DMC_SLNO,bed.RT_CODE,"

            sSQLString &= "         IPADMISS.IPD_DATE,    "
            sSQLString &= "         IPADMISS.PT_NO pt_no,    "
            sSQLString &= "          IPADMISS.INS_SLNO, "
            ' The dots are stripped from the salutation alias, then ". " and the stored name are
            ' appended and the whole is initcapped. For example, alias "Mr." with name "JOHN DOE"
            ' gives "Mr" || ". " || "JOHN DOE", and initcap turns that into "Mr. John Doe".
            sSQLString &= "       initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || IPADMISS.PTC_PTNAME) PatientName ,  "
            sSQLString &= "            patient.PTC_PATIENTIMAGENAME PatientPhoto, "
            sSQLString &= "            rmall.bd_code, "

            sSQLString &= "            ipadmiss.do_Code, "
            sSQLString &= "            trim(bed.bdc_no) BedNo, "
            sSQLString &= "            initcap(doctor.doc_name) DoctorName,doctor.DOC_REGNO DocRegNo,NVL(roommaster.RMC_DESC,'') as RMC_DESC, "
            sSQLString &= "            initcap(admnreason.rsc_desc) Reason,admnreason.rs_code, "
            sSQLString &= "            ipadmiss.sa_code,nvl(IPC_DICREQSTATUS,'N') IsDischargeReq, "
            ' With CallFrom "NS", ndc_slno holds the serial of a handover record dated today for
            ' this patient, or 'N' when there is none. DISTINCT collapses repeats of one serial,
            ' but two different serials make the scalar subquery fail, and the method then returns
            ' Nothing.
            If CallFrom = "NS" Then
                sSQLString &= "            NVL((select distinct NVL(dtl.ndc_slno,'') AS ndc_slno"
                sSQLString &= "            from nursedutyhandoverdetl dtl ,nursedutyhandovermast mst,users"
                sSQLString &= "              where dtl.ndc_slno = mst.ndc_slno"
                sSQLString &= "             and mst.ndc_nurseuscode=users.us_code"
                sSQLString &= "             AND dtl.pt_no =IPADMISS.PT_NO "
                sSQLString &= "     AND  mst.ndd_dutydate between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')   "
                ' The filter text is spliced in right after the date condition, inside the
                ' subquery, so it must begin with a connector such as AND.
                If filter <> "" Then
                    sSQLString &= "       " & filter & ""
                End If
                sSQLString &= " ),'N') AS ndc_slno,"
            End If

            sSQLString &= "          nurstation.ns_Code ns_Code,  "
            ' Counts this admission's special-care rows whose cancel flag is null.
            sSQLString &= " (select count(*) from specialcaredetl where  specialcaredetl.IP_NO=IPADMISS.IP_NO and specialcaredetl.scc_cancel is null) specialcare,"

            ' This correlated subquery picks up the department through the doctor's speciality.
            ' The outer joins leave DPC_DESC null when the doctor has no speciality or the
            ' speciality has no department.
            sSQLString &= " (SELECT initcap(department.DPC_DESC) "
            sSQLString &= "FROM department, "
            sSQLString &= "  speciality "
            sSQLString &= "WHERE ipadmiss.do_code = doctor.do_code "
            sSQLString &= "AND doctor.SP_CODE         =speciality.SP_CODE(+) "
            sSQLString &= "AND speciality.DP_CODE=department.DP_CODE(+) "
            sSQLString &= ") DPC_DESC, "

            ' drugGiven is 'N' when at least one dose on a not-completed schedule is due at or
            ' before now and is neither given nor omitted. Otherwise it is null. Because the
            ' filter already forces the given flag to 'N', DISTINCT reduces the matches to one
            ' row.
            sSQLString &= "    (SELECT DISTINCT NVL(PATDRUGIVEN.PTC_GIVEN,'N') from PATDRUGIVEN,PatDrugSchMast where PATDRUGIVEN.IP_NO= PatDrugSchMast.IP_NO and  "
            sSQLString &= " PATDRUGIVEN.PDC_SLNO= PatDrugSchMast.PDC_SLNO and nvl(PatDrugSchMast.PDC_COMPLETED,'N')='N' and  PATDRUGIVEN.IP_NO=ipadmiss.ip_no AND NVL (patdrugiven.ptc_given, 'N') = 'N' AND NVL (patdrugiven.PTC_OMIT, 'N') = 'N' "
            ' The current time is written in invariant culture with a 12-hour clock and AM/PM
            ' marker, so 14:05:09 becomes "02:05:09 PM". The Oracle mask parses it back the same
            ' way.
            sSQLString &= "     AND patdrugiven.ptd_date <= TO_DATE ('" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture()) & "','dd/mm/yyyy hh:mi:ss PM')) AS drugGiven,     "

            sSQLString &= "            nvl(ptc_precautionalert,'N') IsPrecautionAlert,ipadmiss.PTN_DAYAGE, ipadmiss.PTN_MONTHAGE, ipadmiss.PTN_YEARAGE,Patient.PTC_SEX, "
            ' InfectStatus is 'CN' when the CN-type status is 'Y'. Otherwise it is 'VL' when the
            ' VL-type status is 'Y', and 'N' when that status is 'N' or missing. For example, CN
            ' 'N' with VL 'Y' falls through to the inner decode and yields 'VL'.
            sSQLString &= " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y', 'CN', "
            sSQLString &= " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,to_char(ipd_disc,'dd/MM/yyyy') as Discdate,  "
            ' Passissue counts release requests for this admission whose cancel flag is 'N' or
            ' null.
            sSQLString &= " (select count(*) from IPPATIENTRELEASEREQ where  IPPATIENTRELEASEREQ.IP_NO=ipadmiss.IP_NO and NVL(IPPATIENTRELEASEREQ.IRC_CANCEL,'N')='N') Passissue ,"
            sSQLString &= "   nvl(patient.ptc_pttype,'NO') pttype ,"
            sSQLString &= "trunc(IPADMISS.IPD_DATE) TRUNCIPD_DATE,customer.CUC_NAME,customer.CU_Code, "
            ' Counts the patient's surgery requests dated from midnight today onward whose status
            ' is neither 'C' nor 'P'. A null status passes the test because NVL maps it to 'N'.
            sSQLString &= "Nvl((Select Count(*) From Patsurreqmast Where Rq_Surdate >= To_date(to_char(Sysdate,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sSQLString &= "And Patsurreqmast.Pt_No = Patient.Pt_No And Nvl(Rq_Status,'N') Not In ('C','P')),0) SurgeryReqcount,Ipadmiss.Ipc_Mlc,Ipadmiss.Pkc_Status,Admnreason.Rsc_Color, "
            sSQLString &= " ipadmiss.sc_code,(select scc_desc from schememast where sc_code=ipadmiss.SC_CODE) SchemeName "
            If sFrom = "BS" Then
                sSQLString &= ",Rmall.Rmc_Occupby "
            End If
            sSQLString &= "    FROM IPADMISS,patient,       "
            sSQLString &= "            doctor, "
            sSQLString &= "            admnreason, "
            sSQLString &= "            rmall, roommaster, "
            ' The handover tables are added to FROM only in this case; their join conditions are
            ' appended further down under the same test.
            If CallFrom = "NS" And UsCode <> "" Then
                sSQLString &= "  nursedutyhandoverdetl dtl,"
                sSQLString &= " nursedutyhandovermast mst,"

            End If
            sSQLString &= "            bed, nurstation,Salutation,customer "
            sSQLString &= "    where    patient.pt_no =ipadmiss.pt_no and         "
            sSQLString &= "                ipadmiss.ip_no = rmall.ip_no and  "
            sSQLString &= "            ipadmiss.do_code = doctor.do_code and "
            sSQLString &= "            ipadmiss.rs_code = admnreason.rs_code and "
            sSQLString &= "            rmall.bd_code = bed.bd_code and "
            sSQLString &= "            bed.ns_code = nurstation.ns_Code and "
            sSQLString &= "            ipadmiss.cu_code = customer.cu_code(+) and "
            ' Every clause up to the occupancy filter ends with "and", so the occupancy filter
            ' must stay the last of them.
            sSQLString &= "            ipadmiss.IPC_MHCODE = ? and "
            ' OLE DB binds "?" by position, so each AddWithValue must run right after the text
            ' holding its marker. Appending "" turns a missing session value into an empty string.
            oOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            ' A Nothing OutletCode or NSCode throws on .Length here, which lands in the Catch and
            ' returns Nothing.
            If OutletCode.Length > 0 Then
                sSQLString &= "            nurstation.ou_code = ?  and "
                oOleDbCommand.Parameters.AddWithValue("?", OutletCode)
            End If
            If NSCode.Length > 0 Then
                sSQLString &= "            nurstation.ns_code = ?  and "
                oOleDbCommand.Parameters.AddWithValue("?", NSCode)
            End If
            ' Discharged mode applies only when sFrom is empty. It keeps two kinds of rows:
            ' admissions with no status and no release type, and discharged ones with release type
            ' 'D' whose actual release is null or falls on or after midnight today.
            If ShowDischargedPatient = True And sFrom = "" Then
                sSQLString &= "  ( (IPADMISS.IPC_STATUS IS NULL AND rmall.rmc_relesetype IS NULL) "
                sSQLString &= "  OR (ipd_disc IS NOT NULL AND rmall.rmc_relesetype = 'D' "
                sSQLString &= "  AND (IPADMISS.IPD_ACTRELEASE IS NULL "
                sSQLString &= "  OR IPADMISS.IPD_ACTRELEASE >= "
                sSQLString &= "  to_date('" & Date.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture()) & "','dd/MM/yyyy')))) AND"
                ' The default #12:00:00 AM# means no cutoff. When a cutoff is given, NVL with
                ' SYSDATE keeps patients who are still admitted and those discharged at or after
                ' the cutoff. The 'am' mask also accepts a PM marker.
                If DischargeTimeLaps <> #12:00:00 AM# Then
                    sSQLString &= "        NVL (IPD_DISC, SYSDATE) >= TO_DATE ('" & DischargeTimeLaps.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture()) & "', 'dd/MM/yyyy hh:mi:ss am') AND "
                End If
            Else
                ' Outside discharged mode, only admissions with no status and no release type
                ' remain.
                sSQLString &= "            IPADMISS.IPC_STATUS is null  and   "
                sSQLString &= "            rmall.rmc_relesetype is null and  "
            End If
            If sFrom = "BS" Then
                sSQLString &= "            rmall.rmc_occupby In ('P','B') "
            Else
                sSQLString &= "            rmall.rmc_occupby In ('P') "
            End If

            sSQLString &= "            and roommaster.RM_CODE(+)=BED.RM_CODE "
            sSQLString &= "            and patient.SA_CODE=Salutation.sa_code(+) "
            ' With sHandover False, only unapproved handovers addressed to UsCode are kept. With
            ' sHandover True, approved handovers for any user are kept. In both cases the duty
            ' date must be today or later, and the handover detail must belong to this patient.
            If CallFrom = "NS" And UsCode <> "" Then
                sSQLString &= " AND dtl.ndc_slno =mst.ndc_slno"
                If sHandover = False Then
                    sSQLString &= " AND NDC_NURSEHANDOVERUSCODE=?"
                    oOleDbCommand.Parameters.AddWithValue("?", UsCode)
                    sSQLString &= " AND dtl.NDC_Approved='N'"
                Else
                    sSQLString &= " AND dtl.NDC_Approved='Y'"
                End If
                sSQLString &= " AND ndd_dutydate >= to_date('" & Date.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture()) & "','dd/MM/yyyy')"
                sSQLString &= " AND dtl.pt_no     =ipadmiss.pt_no"
            End If
            sSQLString &= " ORDER BY bdc_no"
            ' The ordered query is wrapped before ROWNUM is applied, because ROWNUM in the same
            ' query is assigned before ORDER BY. This way the first 110 rows by bed number are
            ' kept.
            If RowLimit = True Then sSQLString = "SELECT * FROM (" & sSQLString & ") WHERE ROWNUM <= 110"
            oOleDbCommand.CommandText = sSQLString

            ' DataTable.Load reads the reader to the end, and the Using block closes it before the
            ' table is returned.
            oOleDbDataReader = oOleDbCommand.ExecuteReader()
            Using oOleDbDataReader
                oDatatable.Load(oOleDbDataReader)
            End Using
            Return oDatatable
        Catch ex As Exception
            ' The log entry records the class, the method, the exception message and the requested
            ' URL. Reading HttpContext.Current.Request here means a failure outside a web request
            ' would throw again from the Catch.
            Apps.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after both the Return in Try and the Return in Catch, so the connection
            ' is released on every path.
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns the detail row for one admission. It is not filtered by the session's HoCode. The
    ''' inner joins require a doctor, reason, bed, salutation, nurse station and room type, plus an
    ''' RMALL row with occupancy 'P' on the admission's own bed. An admission that lacks any of
    ''' these gives an empty table.
    ''' </summary>
    Public Function GetInPatientInfo(ByVal InPatientCode As String) As DataTable
        Dim Apps As New AppSettings
        Dim sSQLString As String = ""
        Dim oDatatable As New DataTable
        Dim oOleDbCommand As New OleDbCommand
        Dim oOleDbConnection As New OleDbConnection
        Try
            oOleDbConnection.ConnectionString = Apps.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            sSQLString = ""

            sSQLString &= "SELECT NVL (IPADMISS.IPC_DICREQSTATUS, 'N') IPC_DICREQSTATUS,"
            sSQLString &= " NVL (PATIENT.PTC_PRECAUTIONALERT, 'N') IsPrecautionAlert,"
            sSQLString &= " IPADMISS.IP_NO InPatient_ID,"
            sSQLString &= " IPADMISS.IPC_STATUS,"
            sSQLString &= " IPADMISS.IPD_DATE AdmitDate,IPADMISS.IPD_DISC DischargeDate,"
            sSQLString &= " IPADMISS.IPD_ACTRELEASE ActualReleaseDate,"
            sSQLString &= " IPADMISS.IPC_ADMITDOCODE AdmitDoCode,"
            sSQLString &= " IPADMISS.SC_CODE ScCode,"
            ' Uses the current rate code when one is set and falls back to the admission's
            ' RC_CODE.
            sSQLString &= " NVL(IPADMISS.IPC_CURRCCODE, IPADMISS.RC_CODE) As RcCode,"
            sSQLString &= " IPADMISS.DT_CODE DTCODE ,"
            sSQLString &= " initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || IPADMISS.PTC_PTNAME) PatientName ,"
            sSQLString &= " PATIENT.PT_NO PatientNo,"
            sSQLString &= " ipadmiss.PTC_SEX Sex,"
            sSQLString &= " ipadmiss.PTN_YEARAGE YearAge,"
            sSQLString &= " ipadmiss.PTN_MONTHAGE MonthAge,"
            sSQLString &= " ipadmiss.PTN_DAYAGE DayAge,"
            sSQLString &= " PATIENT.PTC_SPOUSE spouse,PATIENT.PTC_BLOODGROUP,"
            sSQLString &= " (select BGC_ALIAS from BLOODGROUP where BG_CODE =PATIENT.PTC_BLOODGROUP) BLOODGROUP,"
            ' Uses the patient's own number when no credit-limit patient is recorded.
            sSQLString &= " NVL(PTC_CRLIMITPTNO, patient.PT_NO) PTC_CRLIMITPTNO,"
            sSQLString &= " PATIENT.PTC_MOBILE, PATIENT.PTC_LOPHONE,"
            ' Oracle stores '' as null and DECODE treats two nulls as equal, so a null admission
            ' address line falls back to the patient's registered line.
            sSQLString &= " DECODE (ipadmiss.PTC_LOADD1, '', PATIENT.PTC_LOADD1,ipadmiss.PTC_LOADD1) AS address1,"
            sSQLString &= " DECODE (ipadmiss.PTC_LOADD2, '', PATIENT.PTC_LOADD2,ipadmiss.PTC_LOADD2) AS address2,"
            sSQLString &= " DECODE (ipadmiss.PTC_LOADD3,'', PATIENT.PTC_LOADD3,ipadmiss.PTC_LOADD3) AS address3,"
            sSQLString &= " DOCTOR.DO_CODE DoCode,"
            sSQLString &= " initcap(DOCTOR.DOC_NAME) DoctorName,"
            sSQLString &= " initcap(NURSTATION.NSC_DESC) NursingStation,"
            sSQLString &= " initcap(ROOMTYPE.RTC_DESC) RoomType,"
            sSQLString &= " initcap(trim(BED.BDC_NO)) BedNo,"
            sSQLString &= " (BED.BD_CODE) BedCode,"
            sSQLString &= " ADMNREASON.RSC_DESC AdmitReason,"
            sSQLString &= " sysdate SystemDate"
            sSQLString &= ",PATIENT.PTD_DOB,"
            sSQLString &= " ROOMMASTER.RMC_DESC As RMC_DESC,"
            sSQLString &= "RMALL.RM_SLNO as RMallSlno,IPADMISS.PTC_TYPE,"

            sSQLString &= " IPADMISS.PK_CODE AS PK_CODE, Initcap(PACKAGEMASTER.PKC_DESC) AS PKC_DESC, "
            ' BillDate comes from the uncancelled discharge bill. More than one such bill makes
            ' the scalar subquery fail, and the method returns Nothing.
            sSQLString &= " (select DMD_DATE from disbillmast where IPADMISS.ip_no = disbillmast.ip_no and nvl(DMC_CANCEL, 'N') = 'N') BillDate,NVL(IPADMISS.IPC_TAXREQ,'N') IPC_TAXREQ , "

            ' Any sex code other than M, F or T, including null, decodes to 'Other'.
            sSQLString &= " decode(PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Gender ,"
            sSQLString &= " NVL(IPADMISS.IPC_BLOCKIPCREDITPH,'N') BLOCKIPCREDITPH , NVL(IPADMISS.IPC_BLOCKIPCREDITBL,'N') BLOCKIPCREDITBL,Ipadmiss.Pkc_Status,IPADMISS.INS_SLNO InsuranceSlno,PATIENT.PTC_EMAIL, "
            sSQLString &= " DOCTOR.doc_qual "
            ' DISREQUESTDETL is outer-joined and none of its columns are selected. An admission
            ' with several such rows therefore comes back once per row, and one with none still
            ' gives a single row.
            sSQLString &= " FROM IPADMISS,PATIENT,DOCTOR,ADMNREASON,RMALL,BED,NURSTATION,ROOMTYPE,SALUTATION,ROOMMASTER,DISREQUESTDETL,PACKAGEMASTER"
            sSQLString &= " WHERE IPADMISS.IP_NO = ?"
            ' A Nothing code becomes '', which Oracle treats as null. An IP_NO comparison with
            ' null matches nothing, so the table comes back empty.
            oOleDbCommand.Parameters.AddWithValue("?", If(InPatientCode, ""))
            sSQLString &= " AND IPADMISS.IP_NO = RMALL.IP_NO"
            sSQLString &= " AND IPADMISS.DO_CODE = DOCTOR.DO_CODE"
            sSQLString &= " AND IPADMISS.RS_CODE = ADMNREASON.RS_CODE"
            sSQLString &= " AND IPADMISS.BD_CODE = BED.BD_CODE"
            sSQLString &= " AND IPADMISS.SA_CODE = SALUTATION.SA_CODE"
            sSQLString &= " AND IPADMISS.IP_NO = DISREQUESTDETL.IP_NO(+)"
            sSQLString &= " AND IPADMISS.PT_NO=PATIENT.PT_NO"
            sSQLString &= " AND RMALL.RMC_OCCUPBY = 'P'"
            sSQLString &= " AND RMALL.BD_CODE = BED.BD_CODE"
            sSQLString &= " AND BED.NS_CODE = NURSTATION.NS_CODE"
            sSQLString &= " AND BED.RT_CODE = ROOMTYPE.RT_CODE"
            sSQLString &= " AND (ROOMMASTER.RM_CODE(+) = BED.RM_CODE)"
            sSQLString &= "       AND IPADMISS.PK_CODE = PACKAGEMASTER.PK_CODE(+) "
            sSQLString &= " ORDER BY BED.BDC_NO"

            oOleDbCommand.CommandText = sSQLString


            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDatatable.Load(oOleDbDataReader)
            End Using
            Return oDatatable
        Catch ex As Exception
            Apps.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists release requests that are still open (IRC_MARK 'N') and not cancelled with 'C', for
    ''' the session's HoCode. The list can be narrowed to one outlet through the bed's nurse
    ''' station. Rows are ordered by request date, then DMD_DATE, then admission date.
    ''' </summary>
    Public Function GetRelieveRequestList(Optional ByVal OutletCode As String = "", Optional ByVal SearchText As String = "") As DataTable
        Dim Apps As New AppSettings
        Dim sSQLString As String = ""
        Dim oDatatable As New DataTable
        Dim oOleDbCommand As New OleDbCommand
        Dim oOleDbConnection As New OleDbConnection
        Try
            oOleDbConnection.ConnectionString = Apps.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            sSQLString = ""
            sSQLString &= "  SELECT IPD_DATE,IPPATIENTRELEASEREQ.IPC_SLNO ,IPPATIENTRELEASEREQ.PT_NO,BED.BD_CODE,BED.RT_CODE,   "
            sSQLString &= "         IPPATIENTRELEASEREQ.IP_NO , "
            sSQLString &= "    INITCAP (REPLACE (SALUTATION.SAC_ALIAS, '.', '')|| '. ' || IPADMISS.PTC_PTNAME)  PatientName,    "
            sSQLString &= "  IPADMISS.PTN_DAYAGE,IPADMISS.PTN_MONTHAGE,   "
            sSQLString &= "       IPADMISS.PTN_YEARAGE,PTC_SEX,  "
            sSQLString &= "            TRIM (bed.bdc_no) BedNo,IPPATIENTRELEASEREQ.IRD_DATE,IRC_REMARKS,ROOMMASTER.RMC_DESC, "
            sSQLString &= "       DMD_DATE,INITCAP(DOCTOR.DOC_NAME) DOC_NAME "
            sSQLString &= "            FROM IPADMISS,ROOMMASTER,IPPATIENTRELEASEREQ,BED,SALUTATION,NURSTATION,DOCTOR "
            sSQLString &= "            WHERE IPADMISS.IP_NO=IPPATIENTRELEASEREQ.IP_NO "
            sSQLString &= "            AND IPPATIENTRELEASEREQ.IRC_MARK='N' "
            sSQLString &= "            AND IPADMISS.BD_CODE=BED.BD_CODE "
            sSQLString &= "            AND IPADMISS.SA_CODE=SALUTATION.SA_CODE "
            sSQLString &= "            AND NURSTATION.NS_CODE=BED.NS_CODE "
            sSQLString &= "            AND IPADMISS.DO_CODE =DOCTOR.DO_CODE "
            sSQLString &= "            AND ROOMMASTER.RM_CODE(+) =BED.RM_CODE "
            ' NVL keeps requests whose cancel flag is null; only an explicit 'C' removes a row.
            sSQLString &= "            AND NVL(IPPATIENTRELEASEREQ.IRC_CANCEL,'N')<>'C' "
            sSQLString &= "            AND IPPATIENTRELEASEREQ.MH_CODE=? "
            oOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            ' Skipping this block leaves the HoCode parameter as the only bound value, which
            ' matches the single "?" in the text.
            If OutletCode.Length > 0 Then
                sSQLString &= "          AND nurstation.ou_code = ? "
                oOleDbCommand.Parameters.AddWithValue("?", OutletCode)
            End If
            sSQLString &= "order by IRD_DATE,dmd_date,ipd_date  "

            oOleDbCommand.CommandText = sSQLString

            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDatatable.Load(oOleDbDataReader)
            End Using
            Return oDatatable
        Catch ex As Exception
            Apps.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the same columns, joins and order as GetRelieveRequestList. The only difference is
    ''' the mark flag: this method selects rows with IRC_MARK 'Y', so the two methods split requests
    ''' by that flag.
    ''' </summary>
    Public Function GetRelieveRequestCloseList(Optional ByVal OutletCode As String = "", Optional ByVal SearchText As String = "") As DataTable
        Dim Apps As New AppSettings
        Dim sSQLString As String = ""
        Dim oDatatable As New DataTable
        Dim oOleDbCommand As New OleDbCommand
        Dim oOleDbConnection As New OleDbConnection
        Try
            oOleDbConnection.ConnectionString = Apps.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            sSQLString = ""
            sSQLString &= "  SELECT IPD_DATE,IPPATIENTRELEASEREQ.IPC_SLNO ,IPPATIENTRELEASEREQ.PT_NO,BED.BD_CODE,BED.RT_CODE, "
            sSQLString &= "         IPPATIENTRELEASEREQ.IP_NO , "
            sSQLString &= "    INITCAP (REPLACE (SALUTATION.SAC_ALIAS, '.', '')|| '. ' || IPADMISS.PTC_PTNAME)  PatientName,    "
            sSQLString &= "  IPADMISS.PTN_DAYAGE,IPADMISS.PTN_MONTHAGE,   "
            sSQLString &= "       IPADMISS.PTN_YEARAGE,PTC_SEX,  "
            sSQLString &= "            TRIM (bed.bdc_no) BedNo,IPPATIENTRELEASEREQ.IRD_DATE,IRC_REMARKS,ROOMMASTER.RMC_DESC, "
            sSQLString &= "       DMD_DATE,INITCAP(DOCTOR.DOC_NAME) DOC_NAME "
            sSQLString &= "            FROM IPADMISS,IPPATIENTRELEASEREQ,BED,ROOMMASTER,SALUTATION,NURSTATION,DOCTOR "
            sSQLString &= "            WHERE IPADMISS.IP_NO=IPPATIENTRELEASEREQ.IP_NO "
            sSQLString &= "            AND IPPATIENTRELEASEREQ.IRC_MARK='Y' "
            sSQLString &= "            AND IPADMISS.BD_CODE=BED.BD_CODE "
            sSQLString &= "            AND IPADMISS.SA_CODE=SALUTATION.SA_CODE "
            sSQLString &= "            AND NURSTATION.NS_CODE=BED.NS_CODE "
            sSQLString &= "            AND IPADMISS.DO_CODE =DOCTOR.DO_CODE "
            sSQLString &= "            AND ROOMMASTER.RM_CODE(+) =BED.RM_CODE "
            sSQLString &= "            AND NVL(IPPATIENTRELEASEREQ.IRC_CANCEL,'N')<>'C' "
            sSQLString &= "            AND IPPATIENTRELEASEREQ.MH_CODE=? "
            oOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            ' The outlet marker and its parameter are added together, keeping the positional
            ' binding in step with the text.
            If OutletCode.Length > 0 Then
                sSQLString &= "          AND nurstation.ou_code = ? "
                oOleDbCommand.Parameters.AddWithValue("?", OutletCode)
            End If
            sSQLString &= "order by IRD_DATE,dmd_date,ipd_date  "

            oOleDbCommand.CommandText = sSQLString

            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDatatable.Load(oOleDbDataReader)
            End Using
            Return oDatatable
        Catch ex As Exception
            Apps.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function


End Class
