' Builds and runs one Oracle query over an OLE DB connection that lists insurance approval rows
' for surgeries. It combines theatre bookings (reqtype 'S') and surgery requests (reqtype 'R')
' with UNION ALL inside an inline view. The SQL text and the positional parameter list grow side
' by side: each '?' added to the text has an AddWithValue call in the same relative order, so the
' two must stay in step. Session values give the hospital code and decide between the
' single-hospital and multi-hospital shape of the query. Optional arguments add filters. The rows
' come back as a DataTable sorted by surgery date, or as Nothing after the error has been logged
' through AppSettings.
Imports System.Data.OleDb
Imports System.Web
Imports FentaVo.Sysatro.CAS.CoreLayer


Partial Public Class InsuranceDAL
    ''' <summary>
    ''' Each optional string filter is skipped when empty. Insurance, Doctor, ptno and TPA are
    ''' mostly tested after Trim; BookingNo, ReqType and status are compared as given. The date
    ''' defaults are the midnight literal with no date part, which VB gives the first day of year
    ''' one, so a range applies only when both bounds are supplied. A known status adds its own
    ''' clause. An empty or unknown status adds none, and "Uniq" also turns off the date range.
    ''' </summary>
    Function GetSurgeryRequests(ByVal status As String, Optional ByVal BookingNo As String = "", _
                                Optional ByVal TPA As String = "", _
                                Optional ByVal Insurance As String = "", _
                                Optional ByVal Doctor As String = "", Optional ByVal DFromDate As Date = #12:00:00 AM#, _
                                Optional ByVal DToDate As Date = #12:00:00 AM#, Optional ByVal ReqType As String = "", _
                                Optional ByVal ptno As String = "") As DataTable
        ' The command is filled gradually: parameters are added while the SQL string is still
        ' being built, and CommandText is set only after the whole statement, including the outer
        ' ORDER BY, is complete.
        Dim oCmd As New OleDbCommand
        Dim oDataTable As DataTable
        ' The connection is opened inside the Try and disposed in Finally together with the
        ' command, so it is released on success, on a caught error and on the early Return.
        Dim oConnection As New OleDbConnection
        ' AppSettings supplies the connection string and the file logging used in the Catch. It is
        ' created before the Try so the Catch block can always reach it.
        Dim oAppSettings As New AppSettings
        Dim sSqlQuery As String = ""
        ' The table stays empty until the reader fills it at the end. The Catch returns Nothing,
        ' not this table, so callers must tell a failed call (Nothing) from an empty result (a
        ' table with no rows).
        oDataTable = New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            ' The connection opens before any SQL is built. A failure here, or later a missing
            ' session value, goes straight to the Catch.
            oConnection.Open()
            oCmd.Connection = oConnection
            ' Inferred as Object from session state. A missing value does not equal "Y" in the
            ' test below, so the single-hospital branch is used.
            Dim CHospital = HttpContext.Current.Session("CentralHospital")
            ' A missing Multi setting becomes "N", which also selects the single-hospital branch.
            Dim strMulti As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(strMulti) Then
                strMulti = "N"
            End If
            ' The outer SELECT reads the inline view by alias, so every inner SELECT must expose
            ' these exact column names. BKD_DATE and TBD_DATE are turned into dd/mm/yyyy text
            ' here. Other date columns such as approvaldate and Dob reach the caller unformatted.
            sSqlQuery = "SELECT  reqtype,   TB_SLNO,approvaldate,   INC_DESC,   TPA_NAME,   POC_NAME,   ip_no,   DOC_NAME,   PatientNo,   NSC_DESC,   PTC_PTNAME, "
            sSqlQuery = sSqlQuery & "  SRC_DESC,   TO_CHAR (BKD_DATE, 'dd/mm/yyyy') BKD_DATE, TO_CHAR (TBD_DATE, 'dd/mm/yyyy') TBD_DATE,  PatientName,   PatientType,PType,   Sex,   Dob,   DayAge,   MonthAge,   PatientPhoto,   YearAge, "
            ' The parenthesis opens the inline view that is closed as v after the branches. Every
            ' inner SELECT appended below must list the same number of columns in the same order,
            ' or the UNION ALL fails in Oracle.
            sSqlQuery = sSqlQuery & "  PatientMob,   SalDesc,   DOC_ALIAS, INS_STATUS,  IQC_QUERYASKTO,   sfilepath,   IC_CODE,   apprfilepath,   DO_CODE FROM ( "
            ' Multi mode needs both the CentralHospital session flag and the Multi setting to be
            ' exactly "Y". It splits each half into insurer-only policies (POLICYMASTER.TP_CODE
            ' null, or no matching policy) and administrator policies (TP_CODE not null). It also
            ' limits policies to those whose mh_code is the session HoCode.
            If CHospital = "Y" And strMulti = "Y" Then
                ' Case trace: TPA empty and Insurance empty gives the insurer-only pair, a union
                ' all, then the administrator pair. TPA empty and Insurance set gives only the
                ' insurer-only pair. Any TPA gives only the administrator pair. These tests
                ' compare untrimmed strings, while the filters inside trim, so a blank Insurance
                ' such as "  " picks the insurer-only pair but adds no insurer filter.
                If (TPA = "") Then

                    ' Each booking reaches its nursing station through IPADMISS, BED and
                    ' NURSTATION, and its insurance through the admission's INS_SLNO, limited to
                    ' the booking's hospital code. SALUTATION and POLICYMASTER are (+) outer
                    ' joins, so a missing salutation or policy keeps the row with nulls. Because
                    ' TP_CODE is null is tested on the outer-joined side, an unmatched policy also
                    ' passes.
                    sSqlQuery = sSqlQuery & "   SELECT 'S' reqtype,THEATBOOK.TB_SLNO,THEATBOOK.INS_APPDATE approvaldate,INSURANCEMASTER.INC_DESC,'' TPA_NAME,POLICYMASTER.POC_NAME, " & _
                     "         THEATBOOK.ip_no,DOCTOR.DOC_NAME, " & _
                    "         THEATBOOK.pt_no PatientNo, " & _
                     "         NSC_DESC, " &
                     "         patient.PTC_PTNAME, " & _
                     "         SURMAST.SRC_DESC, " & _
                    "         THEATBOOK.BKD_DATE BKD_DATE, " & _
                    "         THEATBOOK.TBD_DATE TBD_DATE, " & _
                    "   patient.PTC_PTNAME PatientName," & _
                    "   patient.PTC_TYPE PatientType," & _
                    "   patient.PTC_PTTYPE PType," & _
                    "   patient.PTC_SEX Sex," & _
                    "   patient.PTD_DOB Dob," & _
                    "   patient.PTN_DAYAGE DayAge," & _
                    "   patient.PTN_MONTHAGE MonthAge,patient.PTC_PATIENTIMAGENAME PatientPhoto," & _
                    "   patient.PTN_YEARAGE YearAge," & _
                    "   patient.PTC_MOBILE PatientMob," & _
                    "   SALUTATION.SAC_DESC SalDesc, " & _
                    "         DOC_ALIAS, " & _
                    "         NVL (INS_STATUS, 'P') INS_STATUS, " & _
                    "      (select IQC_QUERYASKTO from(SELECT rownum, INS_QUERY.IQC_QUERYASKTO,INS_QUERY.IQC_SLNO" & _
                     "      FROM ins_query, theatbook " & _
                     "      WHERE INS_QUERY.IQC_SLNO=theatbook.tb_slno  and INS_QUERY.IQC_TYPE='S'" & _
                    "     order by ins_query.IQN_SEQUENCE desc) where rownum=1 and IQC_SLNO=theatbook.tb_slno" & _
                     "       ) IQC_QUERYASKTO," & _
                    "         (Select PTC_FILENAME from patdocumentdetl where  patdocumentdetl.IP_NO=THEATBOOK.IP_NO and ID_CODE IN" & _
                     "  (SELECT INC_CLAIMIDCODE FROM insuranceparam WHERE MH_CODE=?)) sfilepath,IC_CODE,TBC_APPRFILEPATH apprfilepath,DOCTOR.DO_CODE " &
                    "    FROM THEATBOOK, " &
                    "         SURMAST, " &
                    "         IPADMISS, " &
                    "         BED, " &
                    "         NURSTATION,patient,SALUTATION, " &
                    "         DOCTOR, " &
                    "         PATINSURANCE,INSURANCEMASTER,POLICYMASTER " &
                    "   WHERE     THEATBOOK.SR_CODE = SURMAST.SR_CODE " &
                    "         AND THEATBOOK.IP_NO = IPADMISS.IP_NO " &
                    "         AND THEATBOOK.PT_NO = patient.PT_NO " &
                    "         AND patient.SA_CODE=SALUTATION.SA_CODE(+) " &
                    "         AND IPADMISS.BD_CODE = BED.BD_CODE " &
                    "         AND BED.NS_CODE = NURSTATION.NS_CODE " &
                    "         AND THEATBOOK.DO_CODE = DOCTOR.DO_CODE " &
                    "         AND PATINSURANCE.INS_SLNO=IPADMISS.INS_SLNO " &
                     "         AND PATINSURANCE.PT_NO = THEATBOOK.PT_NO " & _
                     "         AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE " & _
                    "         AND POLICYMASTER.PO_CODE(+)=PATINSURANCE.PO_CODE " & _
                    " AND POLICYMASTER.mh_code(+)=?" &
                    "         AND     POLICYMASTER.IN_CODE(+) = PATINSURANCE.IN_CODE " & _
                    "         AND     POLICYMASTER.TP_CODE is null " & _
                        "         AND PATINSURANCE.PTC_MHCODE=THEATBOOK.TBC_MHCODE "
                    ' The OLE DB provider matches markers by position, not by name. This pair
                    ' fills, in order, the MH_CODE marker of the sfilepath subquery and then the
                    ' POLICYMASTER.mh_code marker, both with the trimmed session HoCode. A missing
                    ' HoCode makes ToString throw, which the Catch turns into a Nothing result.
                    oCmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())
                    oCmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())


                    ' Optional filters are appended in a fixed order (insurer, doctor, patient)
                    ' and each adds its value right after its marker text. Moving one clause
                    ' without moving its AddWithValue call would bind values to the wrong markers.
                    If Insurance.Trim.Length <> 0 Then
                        sSqlQuery = sSqlQuery & "         AND PATINSURANCE.IN_CODE = ? "
                        oCmd.Parameters.AddWithValue("Insurance", Insurance)
                    End If
                    If Doctor.Trim.Length <> 0 Then
                        sSqlQuery = sSqlQuery & "         AND DOCTOR.DO_CODE = ? "
                        oCmd.Parameters.AddWithValue("Doctor", Doctor)
                    End If
                    If ptno.Trim.Length <> 0 Then
                        sSqlQuery = sSqlQuery & "        AND patient.PT_NO= ? "
                        oCmd.Parameters.AddWithValue("ptno", ptno)
                    End If

                    ' NVL treats a null INS_STATUS as 'P'. Each decided-status clause also drops
                    ' cancelled bookings by requiring TB_CANCEL, with null read as 'N', to be 'N'.
                    ' Example: status "Approved" keeps only bookings whose INS_STATUS is 'A' and
                    ' which are not cancelled.
                    If status <> "" Then
                        If status.Trim = "Sent" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('S')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' "

                        ElseIf status.Trim = "Approved" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('A')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' "
                        ElseIf status.Trim = "Rejected" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('R')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N'  "
                        ElseIf status.Trim = "Pending" Then
                            ' Pending, PSent, PApproved and PRejected share this clause. It
                            ' compares TB_SLNO with an empty literal and does not filter on
                            ' INS_STATUS at all.
                            sSqlQuery = sSqlQuery & "AND  TB_SLNO  =''"
                        ElseIf status.Trim = "PSent" Then
                            sSqlQuery = sSqlQuery & "AND  TB_SLNO  =''"
                        ElseIf status.Trim = "PApproved" Then
                            sSqlQuery = sSqlQuery & "AND  TB_SLNO  =''"
                        ElseIf status.Trim = "PRejected" Then
                            sSqlQuery = sSqlQuery & "AND  TB_SLNO  =''"
                        ElseIf status.Trim = "PPending" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('P','I','E')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' "

                        ElseIf status.Trim = "PAll" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('P','I','E')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' "
                        ElseIf status.Trim = "All" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('A','R','S','Q','D','W')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N'"

                        End If
                    End If
                    ' Appended for every status, so only admissions that carry an insurance serial
                    ' number are listed.
                    sSqlQuery = sSqlQuery & "         AND IPADMISS.INS_SLNO IS NOT NULL "
                    ' The BookingNo marker comes after the status text and before any date text.
                    ' Its AddWithValue call sits at the same point, which keeps positions aligned.
                    ' The value is compared untrimmed.
                    If BookingNo <> "" Then
                        sSqlQuery = sSqlQuery & "         AND THEATBOOK.TB_SLNO =? "
                        oCmd.Parameters.AddWithValue("BookingNo", BookingNo)
                    End If

                    ' The range is built only when both dates are set and the status is not
                    ' "Uniq". The dates are formatted with the invariant culture so the day/month
                    ' order always matches the 'dd/MM/yyyy' mask given to to_date, whatever the
                    ' server culture.
                    If status <> "Uniq" Then
                        If Not DFromDate = #12:00:00 AM# And Not DToDate = #12:00:00 AM# Then
                            ' The dates go into the SQL as text literals, not as markers, so no
                            ' parameter is added here. The lower bound starts at 00:00:00 and the
                            ' upper bound ends at 23:59:59, so a range whose two dates are equal
                            ' covers that whole day of TBD_DATE.
                            sSqlQuery = sSqlQuery & " and THEATBOOK.TBD_DATE between to_date('" & DFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                            sSqlQuery = sSqlQuery & " and  to_date('" & DToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                        End If
                    End If
                    ' UNION ALL keeps every row from both halves without removing duplicates. The
                    ' following request SELECT must match the booking SELECT column for column.
                    sSqlQuery = sSqlQuery & " union all "
                    ' Request rows come from patsurreqmast. SR_SLNO is exposed as TB_SLNO, RQ_DATE
                    ' as BKD_DATE and RQ_SURDATE as TBD_DATE, so both kinds share one sort column.
                    ' IC_CODE and apprfilepath are literals because those values exist only on
                    ' bookings. The IQC_QUERYASKTO subquery reads query rows of type 'R', where
                    ' the booking side reads type 'S'.
                    sSqlQuery = sSqlQuery & "SELECT 'R' reqtype, " &
                    "  patsurreqmast .SR_SLNO TB_SLNO, " &
                "  patsurreqmast.Ins_AppDate approvaldate," &
                "  INSURANCEMASTER.INC_DESC INC_DESC, " &
                "  '' TPA_NAME, " &
                "  POLICYMASTER.POC_NAME, " &
                "  patsurreqmast.ip_no, " &
                "  DOCTOR.DOC_NAME, " &
                "  patsurreqmast.pt_no PatientNo, " &
                "  NSC_DESC, " &
                "  patient.PTC_PTNAME, " &
                "  SURMAST.SRC_DESC, " &
                "  patsurreqmast.RQ_DATE BKD_DATE, " &
                "  patsurreqmast.RQ_SURDATE TBD_DATE, " &
                "  patient.PTC_PTNAME PatientName, " &
                "  patient.PTC_TYPE PatientType, " &
                "  patient.PTC_PTTYPE PType, " &
                "  patient.PTC_SEX Sex, " &
                "  patient.PTD_DOB Dob, " &
                "  patient.PTN_DAYAGE DayAge, " &
                "  patient.PTN_MONTHAGE MonthAge, " &
                "  patient.PTC_PATIENTIMAGENAME PatientPhoto, " &
                "  patient.PTN_YEARAGE YearAge, " &
                "  patient.PTC_MOBILE PatientMob, " &
                "  SALUTATION.SAC_DESC SalDesc, " &
                "  DOC_ALIAS, " &
                "  NVL (patsurreqmast.INS_STATUS, 'P') INS_STATUS, " &
                " (select IQC_QUERYASKTO from(SELECT rownum, INS_QUERY.IQC_QUERYASKTO,ins_query.IQC_SLNO" &
                " FROM ins_query, patsurreqmast " &
                "  WHERE INS_QUERY.IQC_SLNO=patsurreqmast.sr_slno  and INS_QUERY.IQC_TYPE='R'" &
                "  order by INS_QUERY.IQN_SEQUENCE desc) where rownum=1 and  IQC_SLNO=patsurreqmast.sr_slno" &
                "  ) IQC_QUERYASKTO," &
                "  (SELECT PTC_FILENAME " &
                "  FROM patdocumentdetl " &
                "  WHERE patdocumentdetl.IP_NO=patsurreqmast.IP_NO " &
                "  AND ID_CODE               IN " &
                "    (SELECT INC_CLAIMIDCODE FROM insuranceparam WHERE MH_CODE=? " &
                "    ) " &
                "  ) sfilepath, " &
                "  ''IC_CODE, " &
                "  '' apprfilepath, " &
                "  DOCTOR.DO_CODE " &
                    "FROM patsurreqmast, " &
                    "  SURMAST, " &
                    "  IPADMISS, " &
                    "  BED, " &
                    "  NURSTATION, " &
                    "  patient, " &
                    "  SALUTATION, " &
                    "  DOCTOR, " &
                    "  PATINSURANCE, " &
                    "  INSURANCEMASTER, " &
                    "  POLICYMASTER " &
                    "WHERE patsurreqmast.SR_CODE              = SURMAST.SR_CODE " &
                    "AND patsurreqmast.IP_NO                  = IPADMISS.IP_NO " &
                    "AND patsurreqmast.PT_NO                  = patient.PT_NO " &
                    "AND patient.SA_CODE                      =SALUTATION.SA_CODE(+) " &
                    "AND IPADMISS.BD_CODE                     = BED.BD_CODE " &
                    "AND BED.NS_CODE                          = NURSTATION.NS_CODE " &
                    "AND patsurreqmast.RQ_docode              = DOCTOR.DO_CODE " &
                    "AND PATINSURANCE.INS_SLNO                =IPADMISS.INS_SLNO " &
                    "AND PATINSURANCE.PT_NO                   = patsurreqmast.PT_NO " &
                    "AND PATINSURANCE.IN_CODE                 = INSURANCEMASTER.IN_CODE(+) " &
                    "AND POLICYMASTER.PO_CODE(+)              =PATINSURANCE.PO_CODE " &
                    "AND POLICYMASTER.IN_CODE(+)              = PATINSURANCE.IN_CODE " &
                    "AND PATINSURANCE.PTC_MHCODE              =patsurreqmast.MH_CODE " &
                    " AND POLICYMASTER.mh_code(+)=?" &
                    " AND POLICYMASTER.IN_CODE(+) = PATINSURANCE.IN_CODE " &
                    " AND POLICYMASTER.TP_CODE is null "
                    ' Same positional pair as in the booking half: the sfilepath marker first,
                    ' then the policy mh_code marker. This half adds them after its own SELECT
                    ' text so they follow the booking half's markers.
                    oCmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HOCODE").ToString().Trim())
                    oCmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())

                    ' The request half repeats the same filter order as the booking half, and each
                    ' value is added once more because each marker in the combined text needs its
                    ' own parameter.
                    If Insurance.Trim.Length <> 0 Then
                        sSqlQuery = sSqlQuery & "         AND PATINSURANCE.IN_CODE = ? "
                        oCmd.Parameters.AddWithValue("Insurance", Insurance)
                    End If
                    If Doctor.Trim.Length <> 0 Then
                        sSqlQuery = sSqlQuery & "         AND DOCTOR.DO_CODE = ? "
                        oCmd.Parameters.AddWithValue("Doctor", Doctor)
                    End If
                    If ptno.Trim.Length <> 0 Then
                        sSqlQuery = sSqlQuery & "        AND patient.PT_NO= ? "
                        oCmd.Parameters.AddWithValue("ptno", ptno)
                    End If

                    ' On the request side, the cancelled-booking test is replaced by RQ_STATUS,
                    ' with null read as 'R', which must equal 'R'. The INS_STATUS codes per status
                    ' value are the same as on the booking side.
                    If status <> "" Then
                        If status.Trim = "Sent" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P') in('S')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R' "

                        ElseIf status.Trim = "Approved" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P') in('A')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R' "
                        ElseIf status.Trim = "Rejected" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P') in('R')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R'  "
                        ElseIf status.Trim = "Pending" Then
                            ' These four statuses compare SR_SLNO with an empty literal instead of
                            ' filtering on INS_STATUS, mirroring the booking side.
                            sSqlQuery = sSqlQuery & "AND  SR_SLNO  =''"
                        ElseIf status.Trim = "PSent" Then
                            sSqlQuery = sSqlQuery & "AND  SR_SLNO  =''"
                        ElseIf status.Trim = "PApproved" Then
                            sSqlQuery = sSqlQuery & "AND  SR_SLNO  =''"
                        ElseIf status.Trim = "PRejected" Then
                            sSqlQuery = sSqlQuery & "AND  SR_SLNO  =''"
                        ElseIf status.Trim = "PPending" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P') in('P','I','E')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R' "

                        ElseIf status.Trim = "PAll" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P') in('P','I','E')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R' "
                        ElseIf status.Trim = "All" Then
                            ' On the request side "All" lists A, R, S, Q and D; unlike the booking
                            ' side it has no 'W'.
                            sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P')in('A','R','S','Q','D')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R'"

                        End If
                    End If
                    sSqlQuery = sSqlQuery & "         AND IPADMISS.INS_SLNO IS NOT NULL "
                    If BookingNo <> "" Then
                        sSqlQuery = sSqlQuery & "         AND patsurreqmast.SR_SLNO =? "
                        oCmd.Parameters.AddWithValue("BookingNo", BookingNo)
                    End If

                    If status <> "Uniq" Then
                        If Not DFromDate = #12:00:00 AM# And Not DToDate = #12:00:00 AM# Then
                            ' The request range is tested on RQ_DATE, which the view exposes as
                            ' BKD_DATE. Booking rows are tested on TBD_DATE, so one date range can
                            ' pick rows by different columns in the two halves.
                            sSqlQuery = sSqlQuery & " and patsurreqmast.RQ_DATE between to_date('" & DFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                            sSqlQuery = sSqlQuery & " and  to_date('" & DToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                        End If
                    End If
                    sSqlQuery = sSqlQuery & "AND IPADMISS.INS_SLNO                   IS NOT NULL "
                End If
                ' The joining union all is added only when both the insurer-only pair above and
                ' the administrator pair below will be present, that is when TPA and Insurance are
                ' both empty. With only one group present, no stray union is emitted.
                If TPA = "" And Insurance = "" Then
                    sSqlQuery = sSqlQuery & " union all "
                End If
                ' The administrator block runs when no insurer is given or a TPA is given. It
                ' carries the TPA filter, and the Insurance filter when both are given.
                If Insurance = "" Or TPA <> "" Then
                    ' Administrator bookings: TPAMASTER is an inner join on PATINSURANCE.TP_CODE.
                    ' POLICYMASTER has conditions without (+) (mh_code and TP_CODE), so Oracle
                    ' treats it as an inner join here. A row appears only when a policy for the
                    ' session HoCode carries the same TPA as the patient's insurance.
                    ' INSURANCEMASTER stays outer-joined.
                    sSqlQuery = sSqlQuery & "   SELECT 'S' reqtype,THEATBOOK.TB_SLNO,THEATBOOK.INS_APPDATE approvaldate,INSURANCEMASTER.INC_DESC,'' TPA_NAME,POLICYMASTER.POC_NAME, " & _
                     "         THEATBOOK.ip_no,DOCTOR.DOC_NAME, " & _
                    "         THEATBOOK.pt_no PatientNo, " & _
                     "         NSC_DESC, " &
                     "         patient.PTC_PTNAME, " & _
                     "         SURMAST.SRC_DESC, " & _
                    "         THEATBOOK.BKD_DATE BKD_DATE, " & _
                    "         THEATBOOK.TBD_DATE TBD_DATE, " & _
                    "   patient.PTC_PTNAME PatientName," & _
                    "   patient.PTC_TYPE PatientType," & _
                    "   patient.PTC_PTTYPE PType," & _
                    "   patient.PTC_SEX Sex," & _
                    "   patient.PTD_DOB Dob," & _
                    "   patient.PTN_DAYAGE DayAge," & _
                    "   patient.PTN_MONTHAGE MonthAge,patient.PTC_PATIENTIMAGENAME PatientPhoto," & _
                    "   patient.PTN_YEARAGE YearAge," & _
                    "   patient.PTC_MOBILE PatientMob," & _
                    "   SALUTATION.SAC_DESC SalDesc, " & _
                    "         DOC_ALIAS, " & _
                    "         NVL (INS_STATUS, 'P') INS_STATUS, " & _
                    "      (select IQC_QUERYASKTO from(SELECT rownum, INS_QUERY.IQC_QUERYASKTO,INS_QUERY.IQC_SLNO" & _
                     "      FROM ins_query, theatbook " & _
                     "      WHERE INS_QUERY.IQC_SLNO=theatbook.tb_slno  and INS_QUERY.IQC_TYPE='S'" & _
                    "     order by ins_query.IQN_SEQUENCE desc) where rownum=1 and IQC_SLNO=theatbook.tb_slno" & _
                     "       ) IQC_QUERYASKTO," & _
                    "         (Select PTC_FILENAME from patdocumentdetl where  patdocumentdetl.IP_NO=THEATBOOK.IP_NO and ID_CODE IN" & _
                     "  (SELECT INC_CLAIMIDCODE FROM insuranceparam WHERE MH_CODE=?)) sfilepath,IC_CODE,TBC_APPRFILEPATH apprfilepath,DOCTOR.DO_CODE " &
                    "    FROM THEATBOOK, " &
                    "         SURMAST, " &
                    "         IPADMISS, " &
                    "         BED, " &
                    "         NURSTATION,patient,SALUTATION, " &
                    "         DOCTOR, " &
                    "         PATINSURANCE,INSURANCEMASTER,TPAMASTER,POLICYMASTER " &
                    "   WHERE     THEATBOOK.SR_CODE = SURMAST.SR_CODE " &
                    "         AND THEATBOOK.IP_NO = IPADMISS.IP_NO " &
                    "         AND THEATBOOK.PT_NO = patient.PT_NO " &
                    "         AND patient.SA_CODE=SALUTATION.SA_CODE(+) " &
                    "         AND IPADMISS.BD_CODE = BED.BD_CODE " &
                    "         AND BED.NS_CODE = NURSTATION.NS_CODE " &
                    "         AND THEATBOOK.DO_CODE = DOCTOR.DO_CODE " &
                    "         AND PATINSURANCE.INS_SLNO=IPADMISS.INS_SLNO " &
                     "         AND PATINSURANCE.PT_NO = THEATBOOK.PT_NO " & _
                     "         AND PATINSURANCE.TP_CODE = TPAMASTER.TP_CODE " & _
                     "         AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE(+) " & _
                    "         AND POLICYMASTER.PO_CODE(+)=PATINSURANCE.PO_CODE " & _
                    " AND POLICYMASTER.mh_code=?" &
                    "         AND     POLICYMASTER.TP_CODE = TPAMASTER.TP_CODE " & _
                    "         AND     POLICYMASTER.TP_CODE is not null " & _
                        "         AND PATINSURANCE.PTC_MHCODE=THEATBOOK.TBC_MHCODE "
                    ' Positional pair again: the sfilepath subquery marker, then
                    ' POLICYMASTER.mh_code.
                    oCmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())
                    oCmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())


                    ' The TPA marker comes before the Insurance marker in both the text and the
                    ' parameter list. Insurance is tested untrimmed here, unlike in the
                    ' insurer-only block. Example: TPA "T" with Insurance "X" adds both clauses,
                    ' in that order, to each administrator SELECT.
                    If TPA.Trim.Length <> 0 Then
                        sSqlQuery = sSqlQuery & "         AND PATINSURANCE.TP_CODE = ? "
                        oCmd.Parameters.AddWithValue("TPA", TPA)
                    End If
                    If Insurance <> "" Then
                        sSqlQuery = sSqlQuery & "         AND PATINSURANCE.IN_CODE = ? "
                        oCmd.Parameters.AddWithValue("Insurance", Insurance)
                    End If
                    If Doctor.Trim.Length <> 0 Then
                        sSqlQuery = sSqlQuery & "         AND DOCTOR.DO_CODE = ? "
                        oCmd.Parameters.AddWithValue("Doctor", Doctor)
                    End If
                    If ptno.Trim.Length <> 0 Then
                        sSqlQuery = sSqlQuery & "        AND patient.PT_NO= ? "
                        oCmd.Parameters.AddWithValue("ptno", ptno)
                    End If

                    If status <> "" Then
                        If status.Trim = "Sent" Then
                            ' Same booking status clauses as the insurer-only block, so both
                            ' groups filter a given status in the same way.
                            sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('S')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' "

                        ElseIf status.Trim = "Approved" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('A')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' "
                        ElseIf status.Trim = "Rejected" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('R')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N'  "
                        ElseIf status.Trim = "Pending" Then
                            sSqlQuery = sSqlQuery & "AND  TB_SLNO  =''"
                        ElseIf status.Trim = "PSent" Then
                            sSqlQuery = sSqlQuery & "AND  TB_SLNO  =''"
                        ElseIf status.Trim = "PApproved" Then
                            sSqlQuery = sSqlQuery & "AND  TB_SLNO  =''"
                        ElseIf status.Trim = "PRejected" Then
                            sSqlQuery = sSqlQuery & "AND  TB_SLNO  =''"
                        ElseIf status.Trim = "PPending" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('P','I','E')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' "

                        ElseIf status.Trim = "PAll" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('P','I','E')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' "
                        ElseIf status.Trim = "All" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('A','R','S','Q','D','W')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N'"

                        End If
                    End If
                    ' As in the other booking SELECTs, only insured admissions are kept, and
                    ' BookingNo is bound right after.
                    sSqlQuery = sSqlQuery & "         AND IPADMISS.INS_SLNO IS NOT NULL "
                    If BookingNo <> "" Then
                        sSqlQuery = sSqlQuery & "         AND THEATBOOK.TB_SLNO =? "
                        oCmd.Parameters.AddWithValue("BookingNo", BookingNo)
                    End If

                    If status <> "Uniq" Then
                        If Not DFromDate = #12:00:00 AM# And Not DToDate = #12:00:00 AM# Then
                            ' Booking rows in the administrator group use the same whole-day
                            ' TBD_DATE range, written as literals without parameters.
                            sSqlQuery = sSqlQuery & " and THEATBOOK.TBD_DATE between to_date('" & DFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                            sSqlQuery = sSqlQuery & " and  to_date('" & DToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                        End If
                    End If

                    ' This union all always follows, because the administrator group always has
                    ' both a booking and a request SELECT.
                    sSqlQuery = sSqlQuery & " union all "
                    ' Administrator requests take TPA_NAME from TPAMASTER. POLICYMASTER must match
                    ' the patient's TPA through PATINSURANCE.TP_CODE and the session HoCode, again
                    ' as an inner join in effect. The column order matches the booking SELECT so
                    ' the UNION ALL lines up.
                    sSqlQuery = sSqlQuery & "SELECT 'R' reqtype, " &
                   "  patsurreqmast .SR_SLNO TB_SLNO, " &
                   "  patsurreqmast.Ins_AppDate approvaldate," &
                   "  INSURANCEMASTER.INC_DESC INC_DESC, " &
                   "  TPAMASTER.TPA_NAME TPA_NAME, " &
                   "  POLICYMASTER.POC_NAME, " &
                   "  patsurreqmast.ip_no, " &
                   "  DOCTOR.DOC_NAME, " &
                   "  patsurreqmast.pt_no PatientNo, " &
                   "  NSC_DESC, " &
                   "  patient.PTC_PTNAME, " &
                  "  SURMAST.SRC_DESC, " &
                   "  patsurreqmast.RQ_DATE BKD_DATE, " &
                   "  patsurreqmast.RQ_SURDATE TBD_DATE, " &
                   "  patient.PTC_PTNAME PatientName, " &
                   "  patient.PTC_TYPE PatientType, " &
                   "  patient.PTC_PTTYPE PType, " &
                   "  patient.PTC_SEX Sex, " &
                   "  patient.PTD_DOB Dob, " &
                    "  patient.PTN_DAYAGE DayAge, " &
                    "  patient.PTN_MONTHAGE MonthAge, " &
                   "  patient.PTC_PATIENTIMAGENAME PatientPhoto, " &
                   "  patient.PTN_YEARAGE YearAge, " &
                    "  patient.PTC_MOBILE PatientMob, " &
                   "  SALUTATION.SAC_DESC SalDesc, " &
                   "  DOC_ALIAS, " &
                   "  NVL (patsurreqmast.INS_STATUS, 'P') INS_STATUS, " &
                   " (select IQC_QUERYASKTO from(SELECT rownum, INS_QUERY.IQC_QUERYASKTO,ins_query.IQC_SLNO" &
                   " FROM ins_query, patsurreqmast " &
                   "  WHERE INS_QUERY.IQC_SLNO=patsurreqmast.sr_slno  and INS_QUERY.IQC_TYPE='R'" &
                   "  order by INS_QUERY.IQN_SEQUENCE desc) where rownum=1 and  IQC_SLNO=patsurreqmast.sr_slno" &
                   "  ) IQC_QUERYASKTO," &
                   "  (SELECT PTC_FILENAME " &
                   "  FROM patdocumentdetl " &
                   "  WHERE patdocumentdetl.IP_NO=patsurreqmast.IP_NO " &
                   "  AND ID_CODE               IN " &
                   "    (SELECT INC_CLAIMIDCODE FROM insuranceparam WHERE MH_CODE=? " &
                   "    ) " &
                   "  ) sfilepath, " &
                   "  ''IC_CODE, " &
                   "  '' apprfilepath, " &
                   "  DOCTOR.DO_CODE " &
                   "FROM patsurreqmast, " &
                   "  SURMAST, " &
                   "  IPADMISS, " &
                   "  BED, " &
                   "  NURSTATION, " &
                   "  patient, " &
                   "  SALUTATION, " &
                   "  DOCTOR, " &
                   "  PATINSURANCE, " &
                   "  INSURANCEMASTER, " &
                   "  TPAMASTER, " &
                   "  POLICYMASTER " &
                   "WHERE patsurreqmast.SR_CODE              = SURMAST.SR_CODE " &
                   "AND patsurreqmast.IP_NO                  = IPADMISS.IP_NO " &
                   "AND patsurreqmast.PT_NO                  = patient.PT_NO " &
                   "AND patient.SA_CODE                      =SALUTATION.SA_CODE(+) " &
                   "AND IPADMISS.BD_CODE                     = BED.BD_CODE " &
                   "AND BED.NS_CODE                          = NURSTATION.NS_CODE " &
                   "AND patsurreqmast.RQ_docode              = DOCTOR.DO_CODE " &
                   "AND PATINSURANCE.INS_SLNO                =IPADMISS.INS_SLNO " &
                   "AND PATINSURANCE.PT_NO                   = patsurreqmast.PT_NO " &
                   "AND PATINSURANCE.TP_CODE                 = TPAMASTER.TP_CODE " &
                   "AND PATINSURANCE.IN_CODE                 = INSURANCEMASTER.IN_CODE(+) " &
                   "AND POLICYMASTER.PO_CODE(+)              =PATINSURANCE.PO_CODE " &
                   "AND POLICYMASTER.TP_CODE                 = PATINSURANCE.TP_CODE " &
                   "AND PATINSURANCE.PTC_MHCODE              =patsurreqmast.MH_CODE " &
                   " AND POLICYMASTER.mh_code=?" &
                   " AND POLICYMASTER.TP_CODE = TPAMASTER.TP_CODE " &
                   " AND POLICYMASTER.TP_CODE is not null "
                    ' Binds the two HoCode markers of this request SELECT, in the same order as
                    ' the other positional pairs.
                    oCmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HOCODE").ToString().Trim())
                    oCmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())

                    ' Filter order and trimming match the administrator booking SELECT above, so
                    ' both halves apply the same TPA and insurer limits.
                    If TPA.Trim.Length <> 0 Then
                        sSqlQuery = sSqlQuery & "         AND PATINSURANCE.TP_CODE = ? "
                        oCmd.Parameters.AddWithValue("TPA", TPA)
                    End If
                    If Insurance <> "" Then
                        sSqlQuery = sSqlQuery & "         AND PATINSURANCE.IN_CODE = ? "
                        oCmd.Parameters.AddWithValue("Insurance", Insurance)
                    End If
                    If Doctor.Trim.Length <> 0 Then
                        sSqlQuery = sSqlQuery & "         AND DOCTOR.DO_CODE = ? "
                        oCmd.Parameters.AddWithValue("Doctor", Doctor)
                    End If
                    If ptno.Trim.Length <> 0 Then
                        sSqlQuery = sSqlQuery & "        AND patient.PT_NO= ? "
                        oCmd.Parameters.AddWithValue("ptno", ptno)
                    End If

                    If status <> "" Then
                        If status.Trim = "Sent" Then
                            ' Request-side status clauses for the administrator group, again
                            ' checking RQ_STATUS instead of TB_CANCEL.
                            sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P') in('S')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R' "

                        ElseIf status.Trim = "Approved" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P') in('A')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R' "
                        ElseIf status.Trim = "Rejected" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P') in('R')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R'  "
                        ElseIf status.Trim = "Pending" Then
                            sSqlQuery = sSqlQuery & "AND  SR_SLNO  =''"
                        ElseIf status.Trim = "PSent" Then
                            sSqlQuery = sSqlQuery & "AND  SR_SLNO  =''"
                        ElseIf status.Trim = "PApproved" Then
                            sSqlQuery = sSqlQuery & "AND  SR_SLNO  =''"
                        ElseIf status.Trim = "PRejected" Then
                            sSqlQuery = sSqlQuery & "AND  SR_SLNO  =''"
                        ElseIf status.Trim = "PPending" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P') in('P','I','E')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R' "

                        ElseIf status.Trim = "PAll" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P') in('P','I','E')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R' "
                        ElseIf status.Trim = "All" Then
                            sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P')in('A','R','S','Q','D')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R'"

                        End If
                    End If
                    sSqlQuery = sSqlQuery & "         AND IPADMISS.INS_SLNO IS NOT NULL "
                    If BookingNo <> "" Then
                        sSqlQuery = sSqlQuery & "         AND patsurreqmast.SR_SLNO =? "
                        oCmd.Parameters.AddWithValue("BookingNo", BookingNo)
                    End If

                    ' The request range uses RQ_DATE here too, with both bounds written as
                    ' whole-day literals.
                    If status <> "Uniq" Then
                        If Not DFromDate = #12:00:00 AM# And Not DToDate = #12:00:00 AM# Then
                            sSqlQuery = sSqlQuery & " and patsurreqmast.RQ_DATE between to_date('" & DFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                            sSqlQuery = sSqlQuery & " and  to_date('" & DToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                        End If
                    End If
                    sSqlQuery = sSqlQuery & "AND IPADMISS.INS_SLNO                   IS NOT NULL "
                End If
            Else

                ' Single-hospital bookings: INSURANCEMASTER, TPAMASTER and POLICYMASTER are all
                ' outer-joined, so a booking appears with or without a TPA or policy, and there is
                ' no policy hospital filter. The IQC_QUERYASKTO subquery orders query rows of type
                ' 'S' for the booking by IQN_SEQUENCE, highest first, and keeps the first, giving
                ' the latest entry. sfilepath is a scalar subquery: more than one matching
                ' document row raises an Oracle error, which ends in the Catch.
                sSqlQuery = sSqlQuery & "   SELECT 'S' reqtype,THEATBOOK.TB_SLNO,THEATBOOK.INS_APPDATE approvaldate,INSURANCEMASTER.INC_DESC,TPAMASTER.TPA_NAME,POLICYMASTER.POC_NAME, " & _
                    "         THEATBOOK.ip_no,DOCTOR.DOC_NAME, " & _
                    "         THEATBOOK.pt_no PatientNo, " & _
                    "         NSC_DESC, " &
                    "         patient.PTC_PTNAME, " & _
                    "         SURMAST.SRC_DESC, " & _
                    "         THEATBOOK.BKD_DATE BKD_DATE, " & _
                    "         THEATBOOK.TBD_DATE TBD_DATE, " & _
                    "   patient.PTC_PTNAME PatientName," & _
                    "   patient.PTC_TYPE PatientType," & _
                    "   patient.PTC_PTTYPE PType," & _
                    "   patient.PTC_SEX Sex," & _
                    "   patient.PTD_DOB Dob," & _
                    "   patient.PTN_DAYAGE DayAge," & _
                    "   patient.PTN_MONTHAGE MonthAge,patient.PTC_PATIENTIMAGENAME PatientPhoto," & _
                    "   patient.PTN_YEARAGE YearAge," & _
                    "   patient.PTC_MOBILE PatientMob," & _
                    "   SALUTATION.SAC_DESC SalDesc, " & _
                    "         DOC_ALIAS, " & _
                    "         NVL (INS_STATUS, 'P') INS_STATUS, " & _
                    "      (select IQC_QUERYASKTO from(SELECT rownum, INS_QUERY.IQC_QUERYASKTO,INS_QUERY.IQC_SLNO" & _
                     "      FROM ins_query, theatbook " & _
                     "      WHERE INS_QUERY.IQC_SLNO=theatbook.tb_slno  and INS_QUERY.IQC_TYPE='S'" & _
                    "     order by ins_query.IQN_SEQUENCE desc) where rownum=1 and IQC_SLNO=theatbook.tb_slno" & _
                     "       ) IQC_QUERYASKTO," & _
                    "         (Select PTC_FILENAME from patdocumentdetl where  patdocumentdetl.IP_NO=THEATBOOK.IP_NO and ID_CODE IN" & _
                     "  (SELECT INC_CLAIMIDCODE FROM insuranceparam WHERE MH_CODE=?)) sfilepath,IC_CODE,TBC_APPRFILEPATH apprfilepath,DOCTOR.DO_CODE " &
                    "    FROM THEATBOOK, " &
                    "         SURMAST, " &
                    "         IPADMISS, " &
                    "         BED, " &
                    "         NURSTATION,patient,SALUTATION, " &
                    "         DOCTOR, " &
                    "         PATINSURANCE,INSURANCEMASTER,TPAMASTER,POLICYMASTER " &
                    "   WHERE     THEATBOOK.SR_CODE = SURMAST.SR_CODE " &
                    "         AND THEATBOOK.IP_NO = IPADMISS.IP_NO " &
                    "         AND THEATBOOK.PT_NO = patient.PT_NO " &
                    "         AND patient.SA_CODE=SALUTATION.SA_CODE(+) " &
                    "         AND IPADMISS.BD_CODE = BED.BD_CODE " &
                    "         AND BED.NS_CODE = NURSTATION.NS_CODE " &
                    "         AND THEATBOOK.DO_CODE = DOCTOR.DO_CODE " &
                    "         AND PATINSURANCE.INS_SLNO=IPADMISS.INS_SLNO " &
                     "         AND PATINSURANCE.PT_NO = THEATBOOK.PT_NO " & _
                     "         AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE(+) " & _
                     "         AND PATINSURANCE.TP_CODE = TPAMASTER.TP_CODE(+)  " & _
                    "         AND POLICYMASTER.PO_CODE(+)=PATINSURANCE.PO_CODE " & _
                    "         AND POLICYMASTER.IN_CODE(+) = PATINSURANCE.IN_CODE " & _
                        "         AND PATINSURANCE.PTC_MHCODE=THEATBOOK.TBC_MHCODE "
                ' This SELECT has only one marker, the sfilepath subquery's MH_CODE, so only one
                ' HoCode value is added, unlike the two-per-SELECT pairs in the multi-hospital
                ' branch.
                oCmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())


                ' Both TPA and Insurance are optional here. A whitespace-only value counts as
                ' absent because of the Trim, so the clause and its parameter are skipped
                ' together.
                If TPA.Trim.Length <> 0 Then
                    sSqlQuery = sSqlQuery & "         AND PATINSURANCE.TP_CODE = ? "
                    oCmd.Parameters.AddWithValue("TPA", TPA)
                End If
                If Insurance.Trim.Length <> 0 Then
                    sSqlQuery = sSqlQuery & "         AND PATINSURANCE.IN_CODE = ? "
                    oCmd.Parameters.AddWithValue("Insurance", Insurance)
                End If
                If Doctor.Trim.Length <> 0 Then
                    sSqlQuery = sSqlQuery & "         AND DOCTOR.DO_CODE = ? "
                    oCmd.Parameters.AddWithValue("Doctor", Doctor)
                End If
                If ptno.Trim.Length <> 0 Then
                    sSqlQuery = sSqlQuery & "        AND patient.PT_NO= ? "
                    oCmd.Parameters.AddWithValue("ptno", ptno)
                End If

                If status <> "" Then
                    If status.Trim = "Sent" Then
                        sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('S')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' "

                    ElseIf status.Trim = "Approved" Then
                        sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('A')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' "
                    ElseIf status.Trim = "Rejected" Then
                        sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('R')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N'  "
                    ElseIf status.Trim = "Pending" Then
                        sSqlQuery = sSqlQuery & "AND  TB_SLNO  =''"
                    ElseIf status.Trim = "PSent" Then
                        sSqlQuery = sSqlQuery & "AND  TB_SLNO  =''"
                    ElseIf status.Trim = "PApproved" Then
                        sSqlQuery = sSqlQuery & "AND  TB_SLNO  =''"
                    ElseIf status.Trim = "PRejected" Then
                        sSqlQuery = sSqlQuery & "AND  TB_SLNO  =''"
                    ElseIf status.Trim = "PPending" Then
                        sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('P','I','E')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' "

                    ElseIf status.Trim = "PAll" Then
                        sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('P','I','E')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' "
                    ElseIf status.Trim = "All" Then
                        sSqlQuery = sSqlQuery & "  AND NVL (THEATBOOK.INS_STATUS, 'P') in('A','R','S','Q','D','W')  AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N'"

                    End If
                End If
                ' Insured admissions only, followed by the optional booking number marker, in the
                ' same position as in the other booking SELECTs.
                sSqlQuery = sSqlQuery & "         AND IPADMISS.INS_SLNO IS NOT NULL "
                If BookingNo <> "" Then
                    sSqlQuery = sSqlQuery & "         AND THEATBOOK.TB_SLNO =? "
                    oCmd.Parameters.AddWithValue("BookingNo", BookingNo)
                End If

                ' Whole-day TBD_DATE range for bookings when both dates are set and the status is
                ' not "Uniq".
                If status <> "Uniq" Then
                    If Not DFromDate = #12:00:00 AM# And Not DToDate = #12:00:00 AM# Then
                        sSqlQuery = sSqlQuery & " and THEATBOOK.TBD_DATE between to_date('" & DFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                        sSqlQuery = sSqlQuery & " and  to_date('" & DToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                    End If
                End If
                ' Always joins the booking and request halves in the single-hospital branch.
                sSqlQuery = sSqlQuery & " union all "
                ' Single-hospital requests mirror the booking SELECT's outer joins. TPA_NAME comes
                ' from the outer-joined TPAMASTER, so it is null when the insurance has no TPA.
                sSqlQuery = sSqlQuery & "SELECT 'R' reqtype, " &
                "  patsurreqmast .SR_SLNO TB_SLNO, " &
                    "  patsurreqmast.Ins_AppDate approvaldate," &
                    "  INSURANCEMASTER.INC_DESC INC_DESC, " &
                    "  TPAMASTER.TPA_NAME, " &
                    "  POLICYMASTER.POC_NAME, " &
                    "  patsurreqmast.ip_no, " &
                    "  DOCTOR.DOC_NAME, " &
                    "  patsurreqmast.pt_no PatientNo, " &
                    "  NSC_DESC, " &
                    "  patient.PTC_PTNAME, " &
                   "  SURMAST.SRC_DESC, " &
                    "  patsurreqmast.RQ_DATE BKD_DATE, " &
                    "  patsurreqmast.RQ_SURDATE TBD_DATE, " &
                    "  patient.PTC_PTNAME PatientName, " &
                    "  patient.PTC_TYPE PatientType, " &
                    "  patient.PTC_PTTYPE PType, " &
                    "  patient.PTC_SEX Sex, " &
                    "  patient.PTD_DOB Dob, " &
                     "  patient.PTN_DAYAGE DayAge, " &
                     "  patient.PTN_MONTHAGE MonthAge, " &
                    "  patient.PTC_PATIENTIMAGENAME PatientPhoto, " &
                    "  patient.PTN_YEARAGE YearAge, " &
                     "  patient.PTC_MOBILE PatientMob, " &
                    "  SALUTATION.SAC_DESC SalDesc, " &
                    "  DOC_ALIAS, " &
                    "  NVL (patsurreqmast.INS_STATUS, 'P') INS_STATUS, " &
                    " (select IQC_QUERYASKTO from(SELECT rownum, INS_QUERY.IQC_QUERYASKTO,ins_query.IQC_SLNO" &
                    " FROM ins_query, patsurreqmast " &
                    "  WHERE INS_QUERY.IQC_SLNO=patsurreqmast.sr_slno  and INS_QUERY.IQC_TYPE='R'" &
                    "  order by INS_QUERY.IQN_SEQUENCE desc) where rownum=1 and  IQC_SLNO=patsurreqmast.sr_slno" &
                    "  ) IQC_QUERYASKTO," &
                    "  (SELECT PTC_FILENAME " &
                    "  FROM patdocumentdetl " &
                    "  WHERE patdocumentdetl.IP_NO=patsurreqmast.IP_NO " &
                    "  AND ID_CODE               IN " &
                    "    (SELECT INC_CLAIMIDCODE FROM insuranceparam WHERE MH_CODE=? " &
                    "    ) " &
                    "  ) sfilepath, " &
                    "  ''IC_CODE, " &
                    "  '' apprfilepath, " &
                    "  DOCTOR.DO_CODE " &
                    "FROM patsurreqmast, " &
                    "  SURMAST, " &
                    "  IPADMISS, " &
                    "  BED, " &
                    "  NURSTATION, " &
                    "  patient, " &
                    "  SALUTATION, " &
                    "  DOCTOR, " &
                    "  PATINSURANCE, " &
                    "  INSURANCEMASTER, " &
                    "  TPAMASTER, " &
                    "  POLICYMASTER " &
                    "WHERE patsurreqmast.SR_CODE              = SURMAST.SR_CODE " &
                    "AND patsurreqmast.IP_NO                  = IPADMISS.IP_NO " &
                    "AND patsurreqmast.PT_NO                  = patient.PT_NO " &
                    "AND patient.SA_CODE                      =SALUTATION.SA_CODE(+) " &
                    "AND IPADMISS.BD_CODE                     = BED.BD_CODE " &
                    "AND BED.NS_CODE                          = NURSTATION.NS_CODE " &
                    "AND patsurreqmast.RQ_docode              = DOCTOR.DO_CODE " &
                    "AND PATINSURANCE.INS_SLNO                =IPADMISS.INS_SLNO " &
                    "AND PATINSURANCE.PT_NO                   = patsurreqmast.PT_NO " &
                    "AND PATINSURANCE.IN_CODE                 = INSURANCEMASTER.IN_CODE(+) " &
                    "AND PATINSURANCE.TP_CODE                 = TPAMASTER.TP_CODE(+) " &
                    "AND POLICYMASTER.PO_CODE(+)              =PATINSURANCE.PO_CODE " &
                    "AND POLICYMASTER.IN_CODE(+)              = PATINSURANCE.IN_CODE " &
                    "AND PATINSURANCE.PTC_MHCODE              =patsurreqmast.MH_CODE "
                ' One marker in this SELECT, the sfilepath subquery's MH_CODE. It is bound here,
                ' after the booking half's parameters and before this half's filters.
                oCmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HOCODE").ToString().Trim())

                ' The request half repeats the booking half's filters so a chosen TPA, insurer,
                ' doctor or patient limits both reqtypes alike.
                If TPA.Trim.Length <> 0 Then
                    sSqlQuery = sSqlQuery & "         AND PATINSURANCE.TP_CODE = ? "
                    oCmd.Parameters.AddWithValue("TPA", TPA)
                End If
                If Insurance.Trim.Length <> 0 Then
                    sSqlQuery = sSqlQuery & "         AND PATINSURANCE.IN_CODE = ? "
                    oCmd.Parameters.AddWithValue("Insurance", Insurance)
                End If
                If Doctor.Trim.Length <> 0 Then
                    sSqlQuery = sSqlQuery & "         AND DOCTOR.DO_CODE = ? "
                    oCmd.Parameters.AddWithValue("Doctor", Doctor)
                End If
                If ptno.Trim.Length <> 0 Then
                    sSqlQuery = sSqlQuery & "        AND patient.PT_NO= ? "
                    oCmd.Parameters.AddWithValue("ptno", ptno)
                End If

                ' Request-side status mapping, using RQ_STATUS with a default of 'R' where
                ' bookings use TB_CANCEL.
                If status <> "" Then
                    If status.Trim = "Sent" Then
                        sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P') in('S')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R' "

                    ElseIf status.Trim = "Approved" Then
                        sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P') in('A')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R' "
                    ElseIf status.Trim = "Rejected" Then
                        sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P') in('R')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R'  "
                    ElseIf status.Trim = "Pending" Then
                        sSqlQuery = sSqlQuery & "AND  SR_SLNO  =''"
                    ElseIf status.Trim = "PSent" Then
                        sSqlQuery = sSqlQuery & "AND  SR_SLNO  =''"
                    ElseIf status.Trim = "PApproved" Then
                        sSqlQuery = sSqlQuery & "AND  SR_SLNO  =''"
                    ElseIf status.Trim = "PRejected" Then
                        sSqlQuery = sSqlQuery & "AND  SR_SLNO  =''"
                    ElseIf status.Trim = "PPending" Then
                        sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P') in('P','I','E')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R' "

                    ElseIf status.Trim = "PAll" Then
                        sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P') in('P','I','E')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R' "
                    ElseIf status.Trim = "All" Then
                        sSqlQuery = sSqlQuery & "  AND NVL (patsurreqmast.INS_STATUS, 'P')in('A','R','S','Q','D')  AND NVL (patsurreqmast.RQ_STATUS, 'R') = 'R'"

                    End If
                End If
                sSqlQuery = sSqlQuery & "         AND IPADMISS.INS_SLNO IS NOT NULL "
                If BookingNo <> "" Then
                    sSqlQuery = sSqlQuery & "         AND patsurreqmast.SR_SLNO =? "
                    oCmd.Parameters.AddWithValue("BookingNo", BookingNo)
                End If

                ' The range is tested on RQ_DATE for requests, while the booking half above tests
                ' TBD_DATE.
                If status <> "Uniq" Then
                    If Not DFromDate = #12:00:00 AM# And Not DToDate = #12:00:00 AM# Then
                        sSqlQuery = sSqlQuery & " and patsurreqmast.RQ_DATE between to_date('" & DFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                        sSqlQuery = sSqlQuery & " and  to_date('" & DToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                    End If
                End If
                sSqlQuery = sSqlQuery & "AND IPADMISS.INS_SLNO                   IS NOT NULL "
            End If
            ' Closes the inline view. Every branch path above ends its last SELECT here without a
            ' trailing union all.
            sSqlQuery = sSqlQuery & " ) v "
            ' reqtype is 'S' for bookings and 'R' for requests, so ReqType keeps one kind. Its
            ' marker is the last in the text, and its AddWithValue call is the last one made, so
            ' the positions match.
            If ReqType <> "" Then
                sSqlQuery = sSqlQuery & " where reqtype=?  "
                oCmd.Parameters.AddWithValue("ReqType", ReqType)
            End If
            ' Because the name is qualified with v, it refers to the view's raw TBD_DATE (a date,
            ' RQ_SURDATE for requests) rather than the dd/mm/yyyy text alias, so the newest
            ' surgery dates come first in date order.
            sSqlQuery = sSqlQuery & "  ORDER BY v.TBD_DATE DESC "
            ' Set only now, after the text and the parameter list are both complete and in
            ' matching order.
            oCmd.CommandText = sSqlQuery

            ' The reader is closed by Using before Finally disposes the command and the
            ' connection.
            Using oDataReader As OleDbDataReader = oCmd.ExecuteReader()
                ' Load reads every row into the table, so the table stays usable after the reader
                ' and the connection are gone.
                oDataTable.Load(oDataReader)
                Return oDataTable
            End Using
        Catch ex As Exception
            ' Logs the declaring class, the method name, the exception message and the raw URL of
            ' the current request, and passes the exception along to the log call.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing on any error, including a failed open, a missing session value
            ' or an Oracle error, not an empty table.
            Return Nothing
        Finally
            ' Finally runs after either Return, so the command and the connection are disposed on
            ' every path.
            oCmd.Dispose()
            oConnection.Dispose()
        End Try
    End Function
End Class
