' Reads one patient's inpatient admissions from the hospital Oracle database through OleDb and
' returns one row per admission number in a DataTable. GetPatientPreHistory builds a single SQL
' statement in two layers. The inner part is a UNION ALL of two nearly identical joined selects.
' The outer part groups by IP_NO, taking MAX of the descriptive columns and SUM of Concession. The
' first branch supplies receipt-level discounts and the second the discharge bill discount, so the
' outer SUM merges both into one figure. Positional parameters are added in step with the
' placeholders, the rows are loaded into a DataTable, and any failure is logged through
' AppSettings and reported as Nothing.
Imports System.Data.OracleClient
Imports System.Security.Cryptography

Partial Public Class PAssessmentDAL

    ''' <summary>
    ''' Pt_No is required and is trimmed before use. An empty MH_CODE (the default) leaves
    ''' admissions unfiltered by IPC_MHCODE, while a non-blank one narrows both union branches.
    ''' Passing Nothing for either makes Trim throw inside the Try, so the method logs and returns
    ''' Nothing. A patient with no admissions yields an empty table, not Nothing.
    ''' </summary>
    Public Function GetPatientPreHistory(ByVal Pt_No As String, Optional ByVal MH_CODE As String = "") As DataTable
        Dim dt As New DataTable
        Dim objAppSett As New AppSettings()
        ' One command serves the whole query, and its Parameters collection is filled while the
        ' SQL text is still being built, so parameter order follows placeholder order.
        Dim com As New OleDb.OleDbCommand
        Dim sql As String = ""

        Dim Conn As New OleDb.OleDbConnection

        Try
            ' The connection string comes from AppSettings. The provider behind it must accept
            ' Oracle syntax such as the (+) outer joins, DECODE, NVL and SYSDATE used below.
            Conn.ConnectionString = objAppSett.GetConnectionString
            Conn.Open()
            com.Connection = Conn

            ' In the outer query, the two inner branches give rows that differ only in Concession.
            ' MAX therefore returns the shared value of every other column, ignoring nulls, while
            ' SUM adds the two concession amounts for the same IP_NO. Each outer column keeps the
            ' inner alias, which becomes the DataTable column name.
            sql = "SELECT IP_NO IP_NO, "
            sql &= "  MAX(DMC_SLNO) DMC_SLNO, "
            sql &= "  MAX(IPD_DATE) IPD_DATE, "
            sql &= "  MAX(pt_no) pt_no, "
            sql &= "  MAX(EmployeeID) EmployeeID, "
            sql &= "  MAX(PTC_MOBILE) PTC_MOBILE, "
            sql &= "  MAX(PTC_LOPHONE) PTC_LOPHONE, "
            sql &= "  MAX(PTC_LOADD1) PTC_LOADD1, "
            sql &= "  MAX(Occupation) Occupation, "
            sql &= "  MAX(OccupationCode) OccupationCode, "
            sql &= "  MAX(policyno) policyno, "
            sql &= "  MAX(enddate) enddate, "
            sql &= "  MAX(insurance) insurance, "
            sql &= "  MAX(PatientName) PatientName, "
            sql &= "  MAX(PatientPhoto) PatientPhoto, "
            sql &= "  MAX(IPD_DISC) IPD_DISC, "
            sql &= "  MAX(AdmitDate) AdmitDate, "
            sql &= "  MAX(IPC_STATUS) IPC_STATUS, "
            sql &= "  MAX(difdays) difdays, "
            sql &= "  MAX(do_Code) do_Code, "
            sql &= "  MAX(DischargeDate) DischargeDate, "
            sql &= "  MAX(BedNo) BedNo, "
            sql &= "  MAX(RoomType) RoomType, "
            sql &= "  MAX(RoomCategory) RoomCategory, "
            ' SUM rather than MAX: receipt discounts totalling 150 from the first branch and a
            ' bill discount of 50 from the second give a Concession of 200.
            sql &= "  SUM(Concession) Concession, "
            sql &= "  MAX(DoctorName) DoctorName, "
            sql &= "  MAX(Reason) Reason, "
            sql &= "  MAX(rs_code) rs_code, "
            sql &= "  MAX(sa_code) sa_code, "
            sql &= "  MAX(IsDischargeReq) IsDischargeReq, "
            sql &= "  MAX(IsPrecautionAlert) IsPrecautionAlert, "
            sql &= "  MAX(PTN_DAYAGE) PTN_DAYAGE, "
            sql &= "  MAX(PTN_MONTHAGE) PTN_MONTHAGE, "
            sql &= "  MAX(PTN_YEARAGE) PTN_YEARAGE, "
            sql &= "  MAX(PTC_SEX) PTC_SEX, "
            sql &= "  MAX(ns) ns, "
            sql &= "  MAX(CUSTOMERNAME) CUSTOMERNAME, "
            sql &= "  MAX(creditlimit) creditlimit, "
            sql &= "  MAX(creditgiven) creditgiven, "
            sql &= "  MAX(balencelimitedamt) balencelimitedamt, "
            sql &= "  MAX(advanceamount) advanceamount, "
            sql &= "  MAX(netamount) netamount, "
            sql &= "  MAX(patientpayable) patientpayable, "
            sql &= "  MAX(pfromdate) pfromdate, "
            sql &= "  MAX(disstatus) disstatus, "
            sql &= "  MAX(paymode) paymode, "
            sql &= "  MAX(PTC_DESC) PTC_DESC, "
            sql &= "  MAX(RGC_DESC) RGC_DESC, "
            sql &= "  MAX(SPC_DESC) SPC_DESC, "
            sql &= "  MAX(PtAddress) PtAddress, "
            sql &= "  MAX(PtLocalAddress) PtLocalAddress "
            sql &= "FROM "
            ' The first branch joins admission details to the patient, bed, doctor, insurance and
            ' billing tables, with Concession taken from the receipts.
            sql &= "  (SELECT IPADMISS.IP_NO, "
            sql &= "    IPADMISS.DMC_SLNO, "
            sql &= "    TO_CHAR (IPADMISS.IPD_DATE, 'dd-mm-yyyy') IPD_DATE, "
            sql &= "    IPADMISS.PT_NO pt_no, "
            sql &= "    patient.PTC_EMPID EmployeeID, "
            sql &= "    Patient.PTC_MOBILE, "
            sql &= "    patient.PTC_LOPHONE, "
            sql &= "    patient.PTC_LOADD1, "
            sql &= "    occupation.OCC_DESC Occupation, "
            sql &= "    patient.OC_CODE OccupationCode, "
            sql &= "    patinsurance.INS_POLICYNO policyno, "
            sql &= "    TO_CHAR (patinsurance.IND_PTO, 'dd-mm-yyyy') enddate, "
            sql &= "    insurancemaster.INC_DESC insurance, "
            ' Periods are stripped from SAC_ALIAS and a single '. ' is appended before INITCAP
            ' title-cases the whole string, so both 'MR.' and 'MR' become 'Mr. ' ahead of the
            ' name. With no salutation row the null alias concatenates as empty and the name
            ' starts with '. '.
            sql &= "    INITCAP ( REPLACE (SALUTATION.SAC_ALIAS, '.', '') "
            sql &= "    || '. ' "
            sql &= "    || IPADMISS.PTC_PTNAME) PatientName, "
            sql &= "    patient.PTC_PATIENTIMAGENAME PatientPhoto, "
            sql &= "    IPADMISS.IPD_DISC, "
            ' AdmitDate is the raw date value, while IPD_DATE above is its dd-mm-yyyy text, so
            ' callers receive both forms.
            sql &= "    IPADMISS.IPD_DATE AdmitDate, "
            sql &= "    IPADMISS.IPC_STATUS, "
            ' Length of stay in whole days, with both dates round-tripped through dd-mm-yyyy text
            ' to drop the time part. While IPC_STATUS is null the end is today's date, otherwise
            ' the discharge date. An admission at 23:00 viewed at 01:00 two calendar days later
            ' gives 2, not a fraction. A set status with a null IPD_DISC gives null.
            sql &= "    DECODE ( IPADMISS.IPC_STATUS, NULL, TO_NUMBER ( TRUNC (SYSDATE) - TO_DATE (TO_CHAR (IPADMISS.IPD_DATE, 'dd-mm-yyyy'), 'dd-mm-yyyy')), TO_NUMBER ( TO_DATE (TO_CHAR (IPADMISS.IPD_DISC, 'dd-mm-yyyy'), 'dd-mm-yyyy') - TO_DATE (TO_CHAR (IPADMISS.IPD_DATE, 'dd-mm-yyyy'), 'dd-mm-yyyy'))) difdays, "
            sql &= "    ipadmiss.do_Code, "
            ' A null IPD_DISC appears as the literal text 'NO DATE', so this column is text,
            ' unlike IPD_DISC itself, which stays a date.
            sql &= "    DECODE (IPADMISS.IPD_DISC, NULL, 'NO DATE', TO_CHAR (IPADMISS.IPD_DISC, 'dd-mm-yyyy')) AS DischargeDate, "
            sql &= "    TRIM (bed.bdc_no) BedNo, "
            sql &= "    ROOMTYPE.RTC_DESC RoomType, "
            sql &= "    ROOMCATEGORY.RCC_DESC RoomCategory, "
            ' Sums receipt discounts for this bill serial, counting only receipts that are not
            ' cancelled (IRC_CANCEL null) and not closed (IRC_CLOSE null or 'N'). NVL makes the
            ' result 0 when none qualify.
            sql &= "    (SELECT NVL(SUM(IRN_DISCOUNT),0) "
            sql &= "    FROM IPRECEIPT "
            sql &= "    WHERE IPRECEIPT.DMC_SLNO=IPADMISS.DMC_SLNO "
            sql &= "    AND  IPRECEIPT.IRC_CANCEL IS NULL "
            sql &= "    AND  NVL(IPRECEIPT.IRC_CLOSE,'N') ='N' "
            sql &= "    ) Concession, "
            sql &= "    INITCAP (doctor.doc_name) DoctorName, "
            sql &= "    INITCAP (admnreason.rsc_desc) Reason, "
            sql &= "    admnreason.rs_code, "
            sql &= "    ipadmiss.sa_code, "
            ' Missing discharge-request and precaution flags read as 'N' rather than null.
            sql &= "    NVL (IPC_DICREQSTATUS, 'N') IsDischargeReq, "
            sql &= "    NVL (ptc_precautionalert, 'N') IsPrecautionAlert, "
            sql &= "    ipadmiss.PTN_DAYAGE, "
            sql &= "    ipadmiss.PTN_MONTHAGE, "
            sql &= "    ipadmiss.PTN_YEARAGE, "
            ' 'M' maps to MALE; any other value, including null, maps to FEMALE.
            sql &= "    DECODE (Patient.PTC_SEX, 'M', 'MALE', 'FEMALE') PTC_SEX, "
            sql &= "    nurstation.NSC_DESC                                       AS ns, "
            sql &= "    CUSTOMER.CUC_NAME                                         AS CUSTOMERNAME, "
            sql &= "    DISBILLMAST.DMN_CREDIT                                    AS creditlimit, "
            sql &= "    IPCREDITLIMIT.CREDIT_GIVEN                                AS creditgiven, "
            ' Remaining credit, for example a limit of 10000 with 2500 given leaves 7500. It is
            ' null when the admission has no IPCREDITLIMIT row, because of the outer join.
            sql &= "    (IPCREDITLIMIT.CREDIT_LIMIT - IPCREDITLIMIT.CREDIT_GIVEN) AS balencelimitedamt, "
            ' Totals advances for this IP_NO, excluding those whose arc_cancel is 'C' (a null
            ' counts as 'N'). The subquery returns no row when nothing qualifies, so advanceamount
            ' is null rather than 0.
            sql &= "    (SELECT SUM (IPADVANCE.ARN_AMOUNT) "
            sql &= "    FROM IPADVANCE "
            sql &= "    WHERE(IPADMISS.IP_NO = IPADVANCE.IP_NO and nvl(IPADVANCE.arc_cancel,'N')<>'C' ) "
            sql &= "    GROUP BY IPADVANCE.IP_NO "
            sql &= "    )                         AS advanceamount, "
            sql &= "    DISBILLMAST.DMN_NETAMT    AS netamount, "
            sql &= "    DISBILLMAST.DMN_PTPAYABLE AS patientpayable, "
            ' Builds the insurance period as 'from TO to'. Oracle treats '' as null and DECODE
            ' matches null to null, so when both dates are missing the concatenation is null and
            ' the result is null. With only one date present the text still carries the ' TO '
            ' separator.
            sql &= "    DECODE ( TO_CHAR (patinsurance.IND_PFDATE, 'dd-mm-yyyy') "
            sql &= "    || TO_CHAR (patinsurance.IND_PTO, 'dd-MM-yyyy'), '', '', TO_CHAR (patinsurance.IND_PFDATE, 'dd-mm-yyyy') "
            sql &= "    || ' TO ' "
            sql &= "    || TO_CHAR (patinsurance.IND_PTO, 'dd-MM-yyyy'))                                                                                                                                                                                               AS pfromdate, "
            ' Translates the status code to text; any unlisted code, and a null status, falls
            ' through to 'Present IP patient'.
            sql &= "    DECODE (IPADMISS.IPC_STATUS, 'R', 'Recovered', 'E', 'Expired', 'Q', 'Discharge On Request', 'U', 'Unchanged', 'D', 'Diagnosis Only', 'A', 'Absconded', 'T', 'Autopsy', 'H', 'Transfer to Other Hospital', 'O', 'Others', 'Present IP patient') AS disstatus, "
            ' No default is given, so an unlisted DMC_CACR or a missing bill row yields a null
            ' paymode.
            sql &= "    DECODE (DISBILLMAST.DMC_CACR, 'C', 'Cash', 'R', 'Credit', 'M', 'Complimentary', 'O', 'OP Credit')                                                                                                                                              AS paymode, "
            sql &= "    PATTYPE.PTC_DESC, "
            sql &= "    REGION.RGC_DESC, "
            sql &= "    SPECIALITY.SPC_DESC, "
            ' Address parts are joined with ', ' written after each non-null part, and null parts
            ' concatenate as empty. ADD1 'A', ADD2 null, ADD3 'C', ADD4 'D' gives 'A, C, D'.
            ' PtLocalAddress below repeats the pattern on the local address fields.
            sql &= "    patient.PTC_PRADD1 "
            sql &= "    || DECODE (patient.PTC_PRADD1, NULL, '', ', ') "
            sql &= "    || patient.PTC_PRADD2 "
            sql &= "    || DECODE (patient.PTC_PRADD2, NULL, '', ', ') "
            sql &= "    || patient.PTC_PRADD3 "
            sql &= "    || DECODE (patient.PTC_PRADD3, NULL, '', ', ') "
            sql &= "    || patient.PTC_PRADD4 PtAddress, "
            sql &= "    patient.PTC_LOADD1 "
            sql &= "    || DECODE (patient.PTC_LOADD1, NULL, '', ', ') "
            sql &= "    || patient.PTC_LOADD2 "
            sql &= "    || DECODE (patient.PTC_LOADD2, NULL, '', ', ') "
            sql &= "    || patient.PTC_LOADD3 "
            sql &= "    || DECODE (patient.PTC_LOADD3, NULL, '', ', ') "
            sql &= "    || patient.PTC_LOADD4 PtLocalAddress "
            ' These are old-style Oracle joins in which only patient must match. Each (+) marks
            ' the optional side, so a missing doctor, bed, insurance, credit or bill row leaves
            ' its columns null instead of dropping the admission.
            sql &= "  FROM IPADMISS, "
            sql &= "    patient, "
            sql &= "    doctor, "
            sql &= "    admnreason, "
            sql &= "    bed, "
            sql &= "    nurstation, "
            sql &= "    Salutation, "
            sql &= "    occupation, "
            sql &= "    PATINSURANCE, "
            sql &= "    customer, "
            sql &= "    insurancemaster, "
            sql &= "    ROOMTYPE, "
            sql &= "    ROOMCATEGORY, "
            sql &= "    speciality, "
            sql &= "    IPCREDITLIMIT, "
            sql &= "    disbillmast, "
            sql &= "    PATTYPE, "
            sql &= "    region "
            sql &= "  WHERE patient.pt_no       = ipadmiss.pt_no "
            sql &= "  AND ipadmiss.do_code      = doctor.do_code(+) "
            sql &= "  AND ipadmiss.rs_code      = admnreason.rs_code(+) "
            sql &= "  AND ipadmiss.bd_code      = bed.bd_code(+) "
            ' Some optional joins are chained: nurstation is reached through bed, insurancemaster
            ' through patinsurance and roomcategory through roomtype. When the first row is
            ' missing, the second is missing too.
            sql &= "  AND bed.ns_code           = nurstation.ns_Code(+) "
            sql &= "  AND patient.SA_CODE       = Salutation.sa_code(+) "
            sql &= "  AND patient.OC_CODE       = occupation.OC_CODE(+) "
            sql &= "  AND ipadmiss.INS_SLNO     = PATINSURANCE.INS_SLNO(+) "
            sql &= "  AND patinsurance.IN_CODE  = insurancemaster.IN_CODE(+) "
            sql &= "  AND BED.RT_CODE           = ROOMTYPE.RT_CODE(+) "
            sql &= "  AND ROOMTYPE.RC_CODE      = ROOMCATEGORY.RC_CODE(+) "
            ' The operands are reversed here, so the (+) sits on the left, but speciality is still
            ' the optional side.
            sql &= "  AND speciality.sp_code(+) = doctor.sp_code "
            sql &= "  AND IPADMISS.CU_CODE      = CUSTOMER.CU_CODE(+) "
            sql &= "  AND IPADMISS.IP_NO        = IPCREDITLIMIT.IP_NO(+) "
            sql &= "  AND IPADMISS.DMC_SLNO     = DISBILLMAST.DMC_SLNO(+) "
            sql &= "  AND patient.pt_code       = pattype.pt_code(+) "
            sql &= "  AND patient.rg_code       = REGION.RG_CODE(+) "
            ' OleDb parameters are positional: the '?' markers are bound in the order the
            ' parameters are added, and the @ names are not matched. Each AddWithValue therefore
            ' directly follows its placeholder.
            sql &= "      and IPADMISS.PT_NO=? "
            com.Parameters.AddWithValue("@PT_NO1", Pt_No.Trim())
            ' The MH_CODE filter is added to both branches. Leaving it out of one would let
            ' admissions with other codes back in through that branch.
            If (MH_CODE.Trim().Length > 0) Then
                sql &= "   and ipadmiss.IPC_MHCODE=?"
                com.Parameters.AddWithValue("@MH_CODE1", MH_CODE.Trim())
            End If
            ' The second branch has the same columns, joins and filters as the first, except that
            ' Concession comes from the discharge bill.
            sql &= "  UNION ALL "
            sql &= "  SELECT IPADMISS.IP_NO, "
            sql &= "    IPADMISS.DMC_SLNO, "
            sql &= "    TO_CHAR (IPADMISS.IPD_DATE, 'dd-mm-yyyy') IPD_DATE, "
            sql &= "    IPADMISS.PT_NO pt_no, "
            sql &= "    patient.PTC_EMPID EmployeeID, "
            sql &= "    Patient.PTC_MOBILE, "
            sql &= "    patient.PTC_LOPHONE, "
            sql &= "    patient.PTC_LOADD1, "
            sql &= "    occupation.OCC_DESC Occupation, "
            sql &= "    patient.OC_CODE OccupationCode, "
            sql &= "    patinsurance.INS_POLICYNO policyno, "
            sql &= "    TO_CHAR (patinsurance.IND_PTO, 'dd-mm-yyyy') enddate, "
            sql &= "    insurancemaster.INC_DESC insurance, "
            sql &= "    INITCAP ( REPLACE (SALUTATION.SAC_ALIAS, '.', '') "
            sql &= "    || '. ' "
            sql &= "    || IPADMISS.PTC_PTNAME) PatientName, "
            sql &= "    patient.PTC_PATIENTIMAGENAME PatientPhoto, "
            sql &= "    IPADMISS.IPD_DISC, "
            sql &= "    IPADMISS.IPD_DATE AdmitDate, "
            sql &= "    IPADMISS.IPC_STATUS, "
            sql &= "    DECODE ( IPADMISS.IPC_STATUS, NULL, TO_NUMBER ( TRUNC (SYSDATE) - TO_DATE (TO_CHAR (IPADMISS.IPD_DATE, 'dd-mm-yyyy'), 'dd-mm-yyyy')), TO_NUMBER ( TO_DATE (TO_CHAR (IPADMISS.IPD_DISC, 'dd-mm-yyyy'), 'dd-mm-yyyy') - TO_DATE (TO_CHAR (IPADMISS.IPD_DATE, 'dd-mm-yyyy'), 'dd-mm-yyyy'))) difdays, "
            sql &= "    ipadmiss.do_Code, "
            sql &= "    DECODE (IPADMISS.IPD_DISC, NULL, 'NO DATE', TO_CHAR (IPADMISS.IPD_DISC, 'dd-mm-yyyy')) AS DischargeDate, "
            sql &= "    TRIM (bed.bdc_no) BedNo, "
            sql &= "    ROOMTYPE.RTC_DESC RoomType, "
            sql &= "    ROOMCATEGORY.RCC_DESC RoomCategory, "
            ' Takes the bill-level discount, or 0 when the bill row or its discount is missing.
            ' The outer SUM adds it to the receipt discounts from the first branch.
            sql &= "    NVL((DISBILLMAST.DMN_DISCOUNT),0) Concession, "
            sql &= "    INITCAP (doctor.doc_name) DoctorName, "
            sql &= "    INITCAP (admnreason.rsc_desc) Reason, "
            sql &= "    admnreason.rs_code, "
            sql &= "    ipadmiss.sa_code, "
            sql &= "    NVL (IPC_DICREQSTATUS, 'N') IsDischargeReq, "
            sql &= "    NVL (ptc_precautionalert, 'N') IsPrecautionAlert, "
            sql &= "    ipadmiss.PTN_DAYAGE, "
            sql &= "    ipadmiss.PTN_MONTHAGE, "
            sql &= "    ipadmiss.PTN_YEARAGE, "
            sql &= "    DECODE (Patient.PTC_SEX, 'M', 'MALE', 'FEMALE') PTC_SEX, "
            sql &= "    nurstation.NSC_DESC                                       AS ns, "
            sql &= "    CUSTOMER.CUC_NAME                                         AS CUSTOMERNAME, "
            sql &= "    DISBILLMAST.DMN_CREDIT                                    AS creditlimit, "
            sql &= "    IPCREDITLIMIT.CREDIT_GIVEN                                AS creditgiven, "
            sql &= "    (IPCREDITLIMIT.CREDIT_LIMIT - IPCREDITLIMIT.CREDIT_GIVEN) AS balencelimitedamt, "
            sql &= "    (SELECT SUM (IPADVANCE.ARN_AMOUNT) "
            sql &= "    FROM IPADVANCE "
            sql &= "    WHERE(IPADMISS.IP_NO = IPADVANCE.IP_NO and nvl(IPADVANCE.arc_cancel,'N')<>'C' ) "
            sql &= "    GROUP BY IPADVANCE.IP_NO "
            sql &= "    )                         AS advanceamount, "
            sql &= "    DISBILLMAST.DMN_NETAMT    AS netamount, "
            sql &= "    DISBILLMAST.DMN_PTPAYABLE AS patientpayable, "
            sql &= "    DECODE ( TO_CHAR (patinsurance.IND_PFDATE, 'dd-mm-yyyy') "
            sql &= "    || TO_CHAR (patinsurance.IND_PTO, 'dd-MM-yyyy'), '', '', TO_CHAR (patinsurance.IND_PFDATE, 'dd-mm-yyyy') "
            sql &= "    || ' TO ' "
            sql &= "    || TO_CHAR (patinsurance.IND_PTO, 'dd-MM-yyyy'))                                                                                                                                                                                               AS pfromdate, "
            sql &= "    DECODE (IPADMISS.IPC_STATUS, 'R', 'Recovered', 'E', 'Expired', 'Q', 'Discharge On Request', 'U', 'Unchanged', 'D', 'Diagnosis Only', 'A', 'Absconded', 'T', 'Autopsy', 'H', 'Transfer to Other Hospital', 'O', 'Others', 'Present IP patient') AS disstatus, "
            sql &= "    DECODE (DISBILLMAST.DMC_CACR, 'C', 'Cash', 'R', 'Credit', 'M', 'Complimentary', 'O', 'OP Credit')                                                                                                                                              AS paymode, "
            sql &= "    PATTYPE.PTC_DESC, "
            sql &= "    REGION.RGC_DESC, "
            sql &= "    SPECIALITY.SPC_DESC, "
            sql &= "    patient.PTC_PRADD1 "
            sql &= "    || DECODE (patient.PTC_PRADD1, NULL, '', ', ') "
            sql &= "    || patient.PTC_PRADD2 "
            sql &= "    || DECODE (patient.PTC_PRADD2, NULL, '', ', ') "
            sql &= "    || patient.PTC_PRADD3 "
            sql &= "    || DECODE (patient.PTC_PRADD3, NULL, '', ', ') "
            sql &= "    || patient.PTC_PRADD4 PtAddress, "
            sql &= "    patient.PTC_LOADD1 "
            sql &= "    || DECODE (patient.PTC_LOADD1, NULL, '', ', ') "
            sql &= "    || patient.PTC_LOADD2 "
            sql &= "    || DECODE (patient.PTC_LOADD2, NULL, '', ', ') "
            sql &= "    || patient.PTC_LOADD3 "
            sql &= "    || DECODE (patient.PTC_LOADD3, NULL, '', ', ') "
            sql &= "    || patient.PTC_LOADD4 PtLocalAddress "
            sql &= "  FROM IPADMISS, "
            sql &= "    patient, "
            sql &= "    doctor, "
            sql &= "    admnreason, "
            sql &= "    bed, "
            sql &= "    nurstation, "
            sql &= "    Salutation, "
            sql &= "    occupation, "
            sql &= "    PATINSURANCE, "
            sql &= "    customer, "
            sql &= "    insurancemaster, "
            sql &= "    ROOMTYPE, "
            sql &= "    ROOMCATEGORY, "
            sql &= "    speciality, "
            sql &= "    IPCREDITLIMIT, "
            sql &= "    disbillmast, "
            sql &= "    PATTYPE, "
            sql &= "    region "
            sql &= "  WHERE patient.pt_no       = ipadmiss.pt_no "
            sql &= "  AND ipadmiss.do_code      = doctor.do_code(+) "
            sql &= "  AND ipadmiss.rs_code      = admnreason.rs_code(+) "
            sql &= "  AND ipadmiss.bd_code      = bed.bd_code(+) "
            sql &= "  AND bed.ns_code           = nurstation.ns_Code(+) "
            sql &= "  AND patient.SA_CODE       = Salutation.sa_code(+) "
            sql &= "  AND patient.OC_CODE       = occupation.OC_CODE(+) "
            sql &= "  AND ipadmiss.INS_SLNO     = PATINSURANCE.INS_SLNO(+) "
            sql &= "  AND patinsurance.IN_CODE  = insurancemaster.IN_CODE(+) "
            sql &= "  AND BED.RT_CODE           = ROOMTYPE.RT_CODE(+) "
            sql &= "  AND ROOMTYPE.RC_CODE      = ROOMCATEGORY.RC_CODE(+) "
            sql &= "  AND speciality.sp_code(+) = doctor.sp_code "
            sql &= "  AND IPADMISS.CU_CODE      = CUSTOMER.CU_CODE(+) "
            sql &= "  AND IPADMISS.IP_NO        = IPCREDITLIMIT.IP_NO(+) "
            sql &= "  AND IPADMISS.DMC_SLNO     = DISBILLMAST.DMC_SLNO(+) "
            sql &= "  AND patient.pt_code       = pattype.pt_code(+) "
            sql &= "  AND patient.rg_code       = REGION.RG_CODE(+) "
            sql &= "      and IPADMISS.PT_NO=? "
            ' Pt_No is bound a second time because the second branch has its own placeholder.
            ' Values must match the marker order across the whole statement: PT_NO, optional
            ' MH_CODE, PT_NO, optional MH_CODE.
            com.Parameters.AddWithValue("@PT_NO2", Pt_No.Trim())
            If (MH_CODE.Trim().Length > 0) Then
                sql &= "   and ipadmiss.IPC_MHCODE=?"
                com.Parameters.AddWithValue("@MH_CODE2", MH_CODE.Trim())
            End If
            sql &= "  ) "
            ' Grouping collapses the two branch rows of each admission into one, and the
            ' admissions are returned in ascending IP_NO order.
            sql &= "GROUP BY ip_no "
            sql &= "ORDER BY ip_no"

            com.CommandText = sql

            ' Load reads every row and takes its column names from the SQL aliases. Using closes
            ' the reader before the connection is disposed in Finally.
            Using dataReader As OleDb.OleDbDataReader = com.ExecuteReader()
                dt.Load(dataReader)
            End Using

            ' A Return inside Try still runs Finally, so the command and connection are released
            ' on success as well.
            Return dt
        Catch ex As Exception
            ' Logs the type and method name, the message and the request's RawUrl. This needs
            ' HttpContext.Current, so outside a web request the logging line itself throws, and
            ' that exception leaves the method instead of Nothing.
            objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, _
                "", "")
            ' Nothing, not an empty table, signals failure, so callers must check for it before
            ' using the result.
            Return Nothing
        Finally
            ' Runs on every path; disposing the connection also closes it, including when Open
            ' failed.
            com.Dispose()
            Conn.Dispose()

        End Try
    End Function


End Class
