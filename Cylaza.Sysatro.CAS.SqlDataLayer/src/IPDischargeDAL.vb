' Reads inpatient discharge records (admission and discharge dates, the discharge summary,
' discharge medicines, allergies, surgeries and clinical settings) through OLE DB and returns each
' result as a DataTable. Every method follows the same sequence: it opens a new connection from
' the AppSettings connection string, refreshes the shared sClinicalUser schema prefix, builds
' Oracle-style SQL text with outer joins written as (+) and NVL/DECODE, binds positional "?"
' parameters in the same order as their placeholders, loads a reader into a table, and disposes
' the command and connection in Finally. Errors are logged through AppSettings.SaveTextToFile
' together with the current request's raw URL. After logging, the date and summary readers return
' Nothing, while the detail loaders throw a new exception.
Imports System
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Data.OleDb
Imports PriteTo.Sysatro.CAS.Component
Imports PriteTo.Sysatro.CAS.Core

Partial Public Class IPDischargeDAL
    ''' <summary>
    ''' Table-name prefix for clinical tables, written directly in front of names such as
    ''' DISCHARGESUMMARY with no separator added, so any dot must already be part of the value. Each
    ''' method reassigns it from AppSettings.GetClinicalUser before building SQL, which makes it
    ''' instance state shared across calls on the same object.
    ''' </summary>
    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Will Load Discharge Date
    ''' </summary>
    Public Function GetDischargeDate(ByVal PatientNo As String, Optional ByVal IPNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal CVSlno As String = "", Optional ByVal TrSlno As String = "") As DataTable
        ' Returns one row per discharge summary (and per matching transferdoc row) with admission
        ' and discharge dates, the summary doctor's name, the approval flag defaulted to 'N', and
        ' the patient id, newest admission first.
        Dim _dtTemp As DataTable = New DataTable()
        Dim _AppSettings As AppSettings = New AppSettings()
        Dim _LoadDates As OleDbCommand = New OleDbCommand()
        Dim _con As OleDbConnection = New OleDbConnection()
        Dim sSQL As String = ""

        Try
            ' The connection string comes from AppSettings, and the connection is opened before
            ' the command is attached to it and run.
            _con.ConnectionString = _AppSettings.GetConnectionString()
            _con.Open()
            _LoadDates.Connection = _con
            sClinicalUser = _AppSettings.GetClinicalUser()
            sSQL = "   SELECT IPADMISS.IPD_DATE AdmissionDate,IPADMISS.IPD_DISC DischargeDate, DISCHARGESUMMARY.DO_CODE DischargeDoCode,IPADMISS.DO_CODE IPADMISSDoCode, "
            sSQL = sSQL & " INITCAP(DOCTOR.DOC_NAME) DoctorName, DISCHARGESUMMARY.IP_NO,DISCHARGESUMMARY.ds_slno,transferdoc.trd_date,DISCHARGESUMMARY.IPD_DISC disdate,  "
            sSQL = sSQL & " nvl(DISCHARGESUMMARY.DSC_APPROVAL,'N') APPROVED,IPADMISS.PT_NO PatientID "
            ' IPADMISS, DISCHARGESUMMARY and DOCTOR are inner joins, so a summary whose DO_CODE
            ' has no DOCTOR row is dropped. transferdoc is outer-joined, so an admission with two
            ' transfer rows yields two rows for the same summary.
            sSQL = sSQL & " FROM IPADMISS, " & sClinicalUser & "DISCHARGESUMMARY, DOCTOR,transferdoc "
            sSQL = sSQL & " WHERE IPADMISS.IP_NO = DISCHARGESUMMARY.IP_NO "
            sSQL = sSQL & " AND DISCHARGESUMMARY.do_code=doctor.do_code "
            sSQL = sSQL & " AND transferdoc.ip_no (+)=DISCHARGESUMMARY.IP_NO "
            ' IPNo takes priority: when it is non-empty, PatientNo is ignored entirely. OLE DB
            ' binds "?" by position, so each AddWithValue directly follows the text it belongs to
            ' and keeps the placeholder order.
            If IPNo <> "" Then
                sSQL = sSQL & " AND IPADMISS.IP_NO  = ? "
                _LoadDates.Parameters.AddWithValue("?", IPNo)
            Else
                ' The whole PatientNo string is bound as a single value inside IN, so it matches
                ' exactly one PT_NO. A Nothing PatientNo is bound as an empty string.
                sSQL = sSQL & " AND IPADMISS.PT_NO  in (?) "
                _LoadDates.Parameters.AddWithValue("?", If(PatientNo, ""))
            End If
            ' DoCode is compared without trimming, unlike the two serial numbers below.
            If DoCode <> "" Then
                sSQL = sSQL + " AND DISCHARGESUMMARY.DO_CODE=?"
                _LoadDates.Parameters.AddWithValue("?", DoCode)
            End If
            ' A blank CVSlno (after Trim) does not mean "any": it restricts rows to summaries
            ' whose CV_SLNO is null, and TrSlno below works the same way. For example, calling
            ' with only IPNo returns just summaries with neither serial set. Passing Nothing makes
            ' Trim throw, which leads to the Catch path and a Nothing result.
            If Not String.IsNullOrEmpty(CVSlno.Trim()) Then
                sSQL = sSQL + " and  DISCHARGESUMMARY.CV_SLNO=?"
                _LoadDates.Parameters.AddWithValue("?", CVSlno)
            Else
                sSQL = sSQL + " and  DISCHARGESUMMARY.CV_SLNO is null "
            End If
            If Not String.IsNullOrEmpty(TrSlno.Trim()) Then
                sSQL = sSQL + " and DISCHARGESUMMARY.TR_SLNO=? "
                _LoadDates.Parameters.AddWithValue("?", TrSlno)
            Else
                sSQL = sSQL + " and  DISCHARGESUMMARY.TR_SLNO is null"
            End If
            sSQL = sSQL & " ORDER BY IPADMISS.IPD_DATE DESC "
            _LoadDates.CommandText = sSQL
            ' Using closes the reader before Finally disposes the command and connection.
            Using Reader As OleDbDataReader = _LoadDates.ExecuteReader
                _dtTemp.Load(Reader)
            End Using
            Return _dtTemp
        Catch Ex As Exception
            ' The log text reads HttpContext.Current.Request, so this path assumes it runs inside
            ' a web request. Callers must check for a Nothing return rather than expect an
            ' exception.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ' Finally also runs after the Return statements above, so both objects are released on
            ' success and on failure.
            _LoadDates.Dispose()
            _con.Dispose()
        End Try
    End Function

    Public Function GetDischargeSummaryOLD(ByVal PatientNo As String, ByVal IpNo As String, ByVal DSSlno As Long) As DataTable
        ' Loads every column of the discharge summary for one admission and patient. It also loads
        ' patient demographics, the names of the preparing, signing and approving doctors, and the
        ' death-register type. Rows come newest serial first.
        Dim _dtTemp As DataTable = New DataTable()
        Dim _AppSettings As AppSettings = New AppSettings()
        Dim _LoadDetails As OleDbCommand = New OleDbCommand()
        Dim _con As OleDbConnection = New OleDbConnection()
        Dim sSQL As String = ""

        Try
            _con.ConnectionString = _AppSettings.GetConnectionString()
            _con.Open()
            _LoadDetails.Connection = _con
            sClinicalUser = _AppSettings.GetClinicalUser()
            sSQL = "SELECT DISCHARGESUMMARY.Ds_slno,DISCHARGESUMMARY.do_code,DISCHARGESUMMARY.Pt_no,patient.ptn_yearage,patient.ptn_Monthage,patient.ptn_dayage,patient.ptc_ptname,patient.ptC_Sex,"
            sSQL = sSQL & "IPD_Date, patient.ptc_loadd1, patient.ptc_loadd2, patient.ptc_loadd3, DischargeDate, dsc_diagnosis, dsc_clinical, SUTURERMDATE, PLASTERRMDATE, discussion, "
            sSQL = sSQL & "dsc_course,treatment,opnnotes,Dsc_advice,ReviewDate,DSN_DIABETIC,DSN_K,DSN_PROTIEN,DSN_SALT,DSN_cals,DSN_fluids,PhysicalExam,DISCHARGESUMMARY.DEATHDATE,DEATHREGMAST.DRC_TYPE, "
            sSQL = sSQL & "DSN_REVIEWDAYS,DSN_REVIEWTYPE,DSC_DISCHARGECONDITION,DSC_PREOPERATIVE,DSC_POSTOPCOURSE,DSC_OPERPROCD,presentill,pastmedhist,riskfactors,dsc_clinicalsummary,SETDEPTCODE,DISCHARGESUMMARY.tr_slno,DISCHARGESUMMARY.cv_slno, "
            ' The three doctor roles join the same DOCTOR table under separate aliases, and each
            ' join is outer, so a missing PREPAREDCODE, SIGNEDCODE or APPROVEDCODE gives a null
            ' name instead of dropping the row. HC, weight, sbp and dbp default to 0.
            sSQL = sSQL & "DoctorPrepared.doc_name PreparedDrName,DoctorSigned.doc_name SignedDrName,DoctorApproved.doc_name ApprovedDrName,PREPAREDCODE,SIGNEDCODE,APPROVEDCODE,nvl(DSC_SIGNAUTH,'N') DSC_SIGNAUTH,xrayfind,nvl(HC,0) HC,nvl(weight,0) weight ,nvl(sbp,0) sbp ,nvl(dbp,0) dbp "
            sSQL = sSQL & "from " & sClinicalUser & "DISCHARGESUMMARY,patient,DEATHREGMAST,DOCTOR DoctorPrepared,DOCTOR DoctorSigned,DOCTOR DoctorApproved WHERE DISCHARGESUMMARY.IP_NO = ? and patient.pt_no=DISCHARGESUMMARY.pt_no  "
            ' This parameter fills the IP_NO placeholder, which is the first "?" in the text. It
            ' must stay added before the PT_NO parameter.
            _LoadDetails.Parameters.AddWithValue("?", If(IpNo, ""))
            sSQL = sSQL & "and DISCHARGESUMMARY.PREPAREDCODE=DoctorPrepared.do_code(+) and DISCHARGESUMMARY.SIGNEDCODE=DoctorSigned.do_code(+) and DISCHARGESUMMARY.APPROVEDCODE=DoctorApproved.do_code(+) "
            ' DSSlno 0 selects all summaries of the admission. Any other value is written into the
            ' SQL as a literal (for example 57 gives "ds_slno=57 "), so it adds no "?" and does
            ' not shift the positional parameters.
            If DSSlno <> 0 Then
                sSQL = sSQL & "and DISCHARGESUMMARY.ds_slno=" & DSSlno & " "
            End If

            ' Here the death register is outer-joined on patient number, not admission number.
            sSQL = sSQL & "AND DISCHARGESUMMARY.PT_NO  = ? and DISCHARGESUMMARY.pt_no=DEATHREGMAST.pt_no(+) order by ds_slno desc"
            _LoadDetails.Parameters.AddWithValue("?", If(PatientNo, ""))
            _LoadDetails.CommandText = sSQL
            Using Reader As OleDbDataReader = _LoadDetails.ExecuteReader
                _dtTemp.Load(Reader)
            End Using
            Return _dtTemp
        Catch Ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            _LoadDetails.Dispose()
            _con.Dispose()
        End Try
    End Function

    Public Function GetDischargeSummary(ByVal PatientNo As String, ByVal IpNo As String, ByVal DSSlno As Long, Optional ByVal ShowHouseSurgeon As Boolean = False) As DataTable
        ' Loads the same summary as GetDischargeSummaryOLD, with these differences. Doctor names
        ' carry a salutation, and a senior resident name and the register numbers are added. All
        ' DISCHARGESUMMARY columns are returned as well, plus an entry mode. The death register is
        ' matched by admission instead of by patient.
        Dim _dtTemp As DataTable = New DataTable()
        Dim _AppSettings As AppSettings = New AppSettings()
        Dim _LoadDetails As OleDbCommand = New OleDbCommand()
        Dim _con As OleDbConnection = New OleDbConnection()
        Dim sSQL As String = ""
        Try
            _con.ConnectionString = _AppSettings.GetConnectionString()
            _con.Open()
            _LoadDetails.Connection = _con
            sClinicalUser = _AppSettings.GetClinicalUser()
            sSQL = "SELECT DISCHARGESUMMARY.Ds_slno,DISCHARGESUMMARY.do_code,DISCHARGESUMMARY.Pt_no,patient.ptn_yearage,patient.ptn_Monthage,patient.ptn_dayage,patient.ptc_ptname,patient.ptC_Sex,"
            sSQL = sSQL & "IPD_Date, patient.ptc_loadd1, patient.ptc_loadd2, patient.ptc_loadd3, DischargeDate, dsc_diagnosis, dsc_clinical, SUTURERMDATE, PLASTERRMDATE, discussion, "
            sSQL = sSQL & "dsc_course,treatment,opnnotes,Dsc_advice,ReviewDate,DSN_DIABETIC,DSN_K,DSN_PROTIEN,DSN_SALT,DSN_cals,DSN_fluids,PhysicalExam,DISCHARGESUMMARY.DEATHDATE,DEATHREGMAST.DRC_TYPE,DEATHREGMAST.drd_death DEATHREGDATE, "
            sSQL = sSQL & "DSN_REVIEWDAYS,DSN_REVIEWTYPE,DSC_DISCHARGECONDITION,DSC_PREOPERATIVE,DSC_POSTOPCOURSE,DSC_OPERPROCD,presentill,pastmedhist,riskfactors,dsc_clinicalsummary,SETDEPTCODE,DISCHARGESUMMARY.tr_slno,DISCHARGESUMMARY.cv_slno, "
            ' The approved name is built only when the outer join found the doctor: salutation
            ' alias (or 'Dr.' when no salutation row matches), a space, then the name. For
            ' example, no salutation row and doc_name "Rao" gives "Dr. Rao". With no doctor, the
            ' CASE yields null.
            sSQL = sSQL & "  (case when doctorapproved.do_code is not null then nvl((select SALUTATION.sac_alias from salutation where  doctorapproved.sa_code = salutation.sa_code),'Dr.')||' '|| doctorapproved.doc_name end) approveddrname,"
            sSQL = sSQL & " PREPAREDCODE,SIGNEDCODE,APPROVEDCODE,nvl(DSC_SIGNAUTH,'N') DSC_SIGNAUTH,xrayfind,nvl(HC,0) HC,nvl(weight,0) weight ,nvl(sbp,0) sbp ,nvl(dbp,0) dbp,DoctorSeniorRes.doc_name SeniorResDrName, DISCHARGESUMMARY.* "
            sSQL = sSQL & ",DISCHARGESUMMARY.DOC_NAME As RefDocName,DISCHARGESUMMARY.ref_do_code As RefDoCode,DoctorApproved.doc_qual ApprovedDrqual,  "
            sSQL = sSQL & "DoctorApproved.dt_code ApprovedDrdtCode,DISCHARGESUMMARY.review_remarks,Nvl(DISCHARGESUMMARY.DSC_EMPPREPARED,'N') DSC_EMPPREPARED, "
            ' ShowHouseSurgeon switches the preparer and signer to the HOUSESURGEON table. The
            ' same flag is tested again for the FROM list and for the join columns, and all three
            ' places must change together, or the aliases and columns will not match. In this mode
            ' the qualification and registration columns come back as empty literals,
            ' Approvedregno included, although the approver still comes from DOCTOR.
            If ShowHouseSurgeon Then
                sSQL = sSQL & "    'Dr. '|| DoctorPrepared.HSC_DESC PreparedDrName,'Dr. '|| DoctorSigned.HSC_DESC SignedDrName,'' PreparedDrQual,'' SignedDrQual,"
                sSQL = sSQL & " DoctorPrepared.HS_CODE PreparedDrdtcode,DoctorSigned.HS_CODE SignedDrdtCode,'' PreparedRegno,'' SignedRegno,'' Approvedregno"
            Else
                sSQL = sSQL & " (case when doctorprepared.do_code is not null then nvl((select SALUTATION.sac_alias from salutation where  doctorprepared.sa_code = salutation.sa_code),'Dr.')||' '|| doctorprepared.doc_name end) prepareddrname,"
                sSQL = sSQL & " (case when doctorsigned.do_code is not null then nvl((select SALUTATION.sac_alias from salutation where  doctorsigned.sa_code = salutation.sa_code),'Dr.')||' '|| doctorsigned.doc_name end) signeddrname,"
                sSQL = sSQL & " DoctorPrepared.doc_qual PreparedDrQual,DoctorSigned.doc_qual SignedDrQual,"
                sSQL = sSQL & " DoctorPrepared.dt_code PreparedDrdtcode,DoctorSigned.dt_code SignedDrdtCode,DoctorPrepared.doc_regno PreparedRegno,DoctorSigned.doc_regno SignedRegno,DoctorApproved.doc_regno Approvedregno "
            End If
            ' A null DSC_ENTMODE is reported as 'O'.
            sSQL = sSQL & " , NVL(DSC_ENTMODE,'O') EntryMode "
            sSQL = sSQL & " from " & sClinicalUser & "DISCHARGESUMMARY,patient,DEATHREGMAST,"
            If ShowHouseSurgeon Then
                sSQL = sSQL & "HOUSESURGEON DoctorPrepared,HOUSESURGEON DoctorSigned,"
            Else
                sSQL = sSQL & "DOCTOR DoctorPrepared,DOCTOR DoctorSigned,"
            End If
            sSQL = sSQL & "DOCTOR DoctorApproved,DOCTOR DoctorSeniorRes WHERE DISCHARGESUMMARY.IP_NO = ? and patient.pt_no=DISCHARGESUMMARY.pt_no  "
            ' The IP_NO value is bound first and PT_NO last, matching the order of the two "?"
            ' placeholders in the finished text.
            _LoadDetails.Parameters.AddWithValue("?", If(IpNo, ""))
            If ShowHouseSurgeon Then
                sSQL = sSQL & "and DISCHARGESUMMARY.PREPAREDCODE=DoctorPrepared.HS_CODE(+) and DISCHARGESUMMARY.SIGNEDCODE=DoctorSigned.HS_CODE(+) "
            Else
                sSQL = sSQL & "and DISCHARGESUMMARY.PREPAREDCODE=DoctorPrepared.do_code(+) and DISCHARGESUMMARY.SIGNEDCODE=DoctorSigned.do_code(+) "
            End If
            ' The senior resident is outer-joined through dsc_seniorresident, so summaries without
            ' one still appear, with a null SeniorResDrName.
            sSQL = sSQL & "and DISCHARGESUMMARY.APPROVEDCODE=DoctorApproved.do_code(+) and DISCHARGESUMMARY.dsc_seniorresident=DoctorSeniorRes.do_code(+) "
            If DSSlno <> 0 Then
                ' As in GetDischargeSummaryOLD, a nonzero serial number is written in as a
                ' literal, and 0 leaves every summary of the admission.
                sSQL = sSQL & "and DISCHARGESUMMARY.ds_slno=" & DSSlno & " "
            End If

            ' Matching the death register by IP_NO ties the death details to this admission rather
            ' than to any admission of the patient.
            sSQL = sSQL & "AND DISCHARGESUMMARY.PT_NO  = ? and DISCHARGESUMMARY.IP_NO=DEATHREGMAST.IP_NO(+) order by DISCHARGESUMMARY.ds_slno desc"
            _LoadDetails.Parameters.AddWithValue("?", If(PatientNo, ""))
            _LoadDetails.CommandText = sSQL
            Using Reader As OleDbDataReader = _LoadDetails.ExecuteReader
                _dtTemp.Load(Reader)
            End Using
            Return _dtTemp
        Catch EX As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & EX.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, EX, "", "")
            Return Nothing
        Finally
            _LoadDetails.Dispose()
            _con.Dispose()
        End Try
    End Function
    Public Function LoadDischargePrescription(ByVal Dsslno As Long) As DataTable
        ' Returns the medicine lines of one discharge summary in DSN_ORDER order. Dosage, unit and
        ' route are outer-joined, so a medicine without them still appears with null descriptions.
        Dim _AppSettings As New AppSettings
        Dim _con As New OleDb.OleDbConnection
        Dim _cmd As New OleDb.OleDbCommand
        Dim _dt As New DataTable
        Dim _dtTemp As New DataTable
        Dim sSQL As String = ""
        Try
            _con.ConnectionString = _AppSettings.GetConnectionString()
            _con.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            _cmd.Connection = _con
            sSQL = " SELECT DISCHARGEMEDICINE.BRAND_NAME, "
            sSQL = sSQL & "       DISCHARGEMEDICINE.IT_CODE as ItemCode, "
            sSQL = sSQL & "       DISCHARGEMEDICINE.DSC_MEDICINE, "
            sSQL = sSQL & "       DISCHARGEMEDICINE.DS_CODE, "
            sSQL = sSQL & "       nvl(DISCHARGEMEDICINE.vsn_qty,0) vsn_qty , "
            sSQL = sSQL & "       UOM.unc_alias as UomAlias, "
            sSQL = sSQL & "       DISCHARGEMEDICINE.dsn_Number, "
            sSQL = sSQL & "       DISCHARGEMEDICINE.REMARKS, "
            sSQL = sSQL & "       DISCHARGEMEDICINE.DSN_DAYS, "
            sSQL = sSQL & "       nvl(DISCHARGEMEDICINE.DSC_MULTIDOSMARK,'N') as MultiDoseMark, "
            sSQL = sSQL & "       DISCHARGEMEDICINE.DSC_MULTIDOSAGE as MultiDoseDesc, "
            sSQL = sSQL & "       DISCHARGEMEDICINE.DSC_MULTIDOSAGE as MultiDoseQty,        "
            ' dsc_alias falls back from the dosage-master alias to INSULINDOSAGE and then to 0.
            sSQL = sSQL & "       NVL (dosagemast.dsc_alias, NVL (dischargemedicine.INSULINDOSAGE, 0)) "
            ' Frequency shows the free-text multi-dosage when DSC_MULTIDOSMARK is 'Y' (null counts
            ' as 'N'). Otherwise it shows the dosage-master description, or INSULINDOSAGE when no
            ' dosage row matched.
            sSQL = sSQL & "          dsc_alias,decode(nvl(DISCHARGEMEDICINE.DSC_MULTIDOSMARK,'N'),'Y',DISCHARGEMEDICINE.DSC_MULTIDOSAGE,nvl(DOSAGEMAST.DSC_DESC,INSULINDOSAGE)) Frequency, "
            sSQL = sSQL & "    MEDROUTE.MR_DESC Route, "
            ' Period codes H, D, W, M and T become readable words, and any other code, null
            ' included, falls through to 'Days'. The column reference carries the same prefix as
            ' the FROM entry, so the two must stay in step.
            sSQL = sSQL & "       DECODE (" & sClinicalUser & "DISCHARGEMEDICINE.DSC_PERIODTYPE, "
            sSQL = sSQL & "               'H', 'Hours',"
            sSQL = sSQL & "               'D', 'Days', "
            sSQL = sSQL & "               'W', 'Weeks', "
            sSQL = sSQL & "               'M', 'Months','T','To be continued','Days') "
            sSQL = sSQL & "          PeriodTypeDesc "
            sSQL = sSQL & "  FROM " & sClinicalUser & "DISCHARGEMEDICINE, "
            sSQL = sSQL & "       " & sClinicalUser & "DOSAGEMAST, "
            sSQL = sSQL & "       uom,MEDROUTE "
            sSQL = sSQL & " WHERE DOSAGEMAST.DS_CODE(+) = DISCHARGEMEDICINE.DS_CODE "
            sSQL = sSQL & " AND DISCHARGEMEDICINE.DSC_UNCODE = UOM.UN_CODE(+) "
            sSQL = sSQL & " AND DISCHARGEMEDICINE.MR_CODE = MEDROUTE.MR_CODE(+) "
            ' The serial number is concatenated as a literal, and this command has no parameters.
            sSQL = sSQL & "       AND DISCHARGEMEDICINE.DS_SLNO = " & Dsslno
            sSQL = sSQL & "  order by DISCHARGEMEDICINE.DSN_ORDER"
            _cmd.CommandText = sSQL
            Using Reader As OleDbDataReader = _cmd.ExecuteReader
                _dtTemp.Load(Reader)
            End Using
            Return _dtTemp
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' After logging, a new exception is thrown whose message includes the original
            ' message. The original is not attached as the inner exception, unlike in the loaders
            ' below.
            Throw New Exception("Failed to Load LoadDischargePrescriptions," & ex.Message)
        Finally
            _cmd.Dispose()
            _con.Dispose()
        End Try
    End Function
    Public Function LoadDischargeAllergies(ByVal Pt_no As String) As DataTable
        ' Returns the MEDDESC text of each allergy row recorded for the patient, skipping rows
        ' with no description. A Nothing Pt_no is bound as an empty string.
        Dim _AppSettings As New AppSettings
        Dim _con As New OleDb.OleDbConnection
        Dim _cmd As New OleDb.OleDbCommand
        Dim _dt As New DataTable
        Dim _dtTemp As New DataTable
        Dim sSQL As String = ""
        Try
            _con.ConnectionString = _AppSettings.GetConnectionString()
            _con.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            _cmd.Connection = _con
            sSQL = "select MEDDESC from " & sClinicalUser & "PATIENTALLERGIES "
            sSQL = sSQL & "  where PT_NO=? and MEDDESC is not null"
            _cmd.Parameters.AddWithValue("?", If(Pt_no, ""))
            _cmd.CommandText = sSQL
            Using Reader As OleDbDataReader = _cmd.ExecuteReader
                _dtTemp.Load(Reader)
            End Using
            Return _dtTemp
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load Allergies", ex)
        Finally
            _cmd.Dispose()
            _con.Dispose()
        End Try
    End Function
    Public Function GetClinicalParamSettings() As DataTable
        ' Reads the emergency phone number and the progress-note edit days (null becomes 0) from
        ' CLINICALPARAM for the hospital code held in session.
        Dim _AppSettings As New AppSettings
        Dim _con As New OleDb.OleDbConnection
        Dim _cmd As New OleDb.OleDbCommand
        Dim _dt As New DataTable
        Dim _dtTemp As New DataTable
        Dim sSQL As String = ""
        Try
            _con.ConnectionString = _AppSettings.GetConnectionString()
            _con.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            _cmd.Connection = _con
            sSQL = "select EMERGENCY_PHNO,nvl(cpn_progressnoteseditdays,0)cpn_progressnoteseditdays from " & sClinicalUser & "CLINICALPARAM "
            sSQL = sSQL & "  where MH_CODE=?"
            ' The MH_CODE value comes from the "hoCode" session entry. When that entry is absent,
            ' Convert.ToString yields an empty string, so this method needs a live HTTP session.
            _cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            _cmd.CommandText = sSQL
            Using Reader As OleDbDataReader = _cmd.ExecuteReader
                _dtTemp.Load(Reader)
            End Using
            Return _dtTemp
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as the inner exception of the new one.
            Throw New Exception("Failed to Load clinicalparamsettings", ex)
        Finally
            _cmd.Dispose()
            _con.Dispose()
        End Try
    End Function
    Public Function LoadDischargeSurgery(ByVal DsSlno As Long) As DataTable
        ' Returns surgery date and name rows for one discharge summary. The query has no ORDER BY,
        ' so row order is whatever the database returns.
        Dim _AppSettings As New AppSettings
        Dim _con As New OleDb.OleDbConnection
        Dim _cmd As New OleDb.OleDbCommand
        Dim _dt As New DataTable
        Dim _dtTemp As New DataTable
        Dim sSQL As String = ""
        Try
            _con.ConnectionString = _AppSettings.GetConnectionString()
            _con.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            _cmd.Connection = _con
            sSQL = "select SURGDATE,SURGERY from " & sClinicalUser & "DISCHARGESURGERY "
            ' DsSlno is concatenated as a numeric literal; there are no parameters to keep in
            ' order.
            sSQL = sSQL & "  where ds_slno=" & DsSlno
            _cmd.CommandText = sSQL
            Using Reader As OleDbDataReader = _cmd.ExecuteReader
                _dtTemp.Load(Reader)
            End Using
            Return _dtTemp
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load Discharge Surgery", ex)
        Finally
            _cmd.Dispose()
            _con.Dispose()
        End Try
     End Function
    Public Function LoadDischargeSurgicalDetails(ByVal DsSlno As Long) As DataTable
        ' Returns the detailed surgery entries for one discharge summary, most recent SURGDATE
        ' first, including findings, description and post-operative diagnosis.
        Dim _AppSettings As New AppSettings
        Dim _con As New OleDb.OleDbConnection
        Dim _cmd As New OleDb.OleDbCommand
        Dim _dt As New DataTable
        Dim _dtTemp As New DataTable
        Dim sSQL As String = ""
        Try
            _con.ConnectionString = _AppSettings.GetConnectionString()
            _con.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            _cmd.Connection = _con
            sSQL = "select SURGDATE,SPECIALITY,SURGNAME,OPERFINDINGS,DESCRIPTION,POSTOPERDIAGN,OPERFINDINGSYESNO from " & sClinicalUser & "DISCHARGESURGICALDET "
            ' Sorting descending by SURGDATE puts the latest operation in the first row.
            sSQL = sSQL & "  where ds_slno=" & DsSlno & " order by SURGDATE desc"
            _cmd.CommandText = sSQL
            Using Reader As OleDbDataReader = _cmd.ExecuteReader
                _dtTemp.Load(Reader)
            End Using
            Return _dtTemp
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As in the other loaders, the failure is logged first and then rethrown wrapped, with
            ' the cause kept as the inner exception.
            Throw New Exception("Failed to Load Discharge Surgical Details", ex)
        Finally
            _cmd.Dispose()
            _con.Dispose()
        End Try
    End Function


End Class
