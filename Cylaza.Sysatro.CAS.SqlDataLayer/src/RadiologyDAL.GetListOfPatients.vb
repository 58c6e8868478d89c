' Builds one Oracle query for a day's radiology worklist, runs it over OleDb and returns the rows
' as a DataTable. Mode "A" takes its rows from radiology bookings marked as arrived on the given
' day. Mode "B" takes them from bill lines dated that day whose procedure falls under a category,
' and needs no booking. In both modes an outpatient half is combined with an inpatient half that
' adds bed and nursing station, and Type narrows both halves by processing status. AppSettings
' supplies the connection string and logs any exception, and in that case the caller gets Nothing
' instead of a table.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.IO
Imports Cylaza.Sysatro.CAS.CoreLayer

Partial Public Class RadiologyDAL

#Region " Public Methods "

    ''' <summary>
    ''' Mode picks the query family and Type picks the status filter. MhCode, CatCode and
    ''' CounterCode are bound only in Mode "B", so Mode "A" ignores them. A run that finds nothing
    ''' returns an empty DataTable, whereas a failure returns Nothing, so callers must tell the two
    ''' apart.
    ''' </summary>
    Public Function GetListOfPatients(ByVal AppDate As Date, ByVal MhCode As String, ByVal Type As String, ByVal Mode As String, Optional ByVal CatCode As String = "", Optional ByVal CounterCode As String = "") As DataTable

        ' Gives the connection string and the error logger used in the Catch block; it is dropped
        ' in Finally.
        Dim objAppSettings As New AppSettings

        Dim SqlConn As New OleDbConnection
        Dim SqlCmd As New OleDbCommand
        Dim dtblDemo As New DataTable
        ' Stays empty unless Mode is "A" or "B". An empty command text makes ExecuteReader throw,
        ' so any other Mode ends in the Catch block and returns Nothing.
        Dim SqlStr As String = ""
        Dim Dr As OleDbDataReader

        Try
            SqlConn.ConnectionString = objAppSettings.GetConnectionString()
            SqlConn.Open()
            SqlCmd.Connection = SqlConn

            ' Within each mode the two SELECTs joined by UNION ALL must list the same number of
            ' columns, in compatible types, position by position. A column added or moved in one
            ' half has to be mirrored in the other. The result's column names come from the first
            ' half.
            Select Case Mode
                Case "A"
                    SqlStr = "SELECT "
                    SqlStr = SqlStr & "  BILLMAST.PT_NO, "
                    SqlStr = SqlStr & "  BILLMAST.BM_NO,BILLMAST.BMC_SLNO,BILLDETL.BMC_CNT, "
                    SqlStr = SqlStr & "  BILLMAST.PTC_SEX, "
                    SqlStr = SqlStr & "  PATIENT.PTC_PATIENTIMAGENAME, "
                    ' Maps the sex code to a label. Codes other than M, F and T, including null,
                    ' give 'Other'.
                    SqlStr = SqlStr & "  DECODE (BILLMAST.PTC_SEX, 'M','Male','F','Female','T','Transgender','O','Other','Other') GENDER, "
                    SqlStr = SqlStr & "  BILLMAST.SA_CODE, "
                    SqlStr = SqlStr & "  INITCAP (SALUTATION.SAC_ALIAS) SAC_ALIAS, "
                    ' Builds the display name. A missing salutation falls back to 'MR.', its dots
                    ' are stripped, '. ' and the name are appended, and INITCAP recases the whole
                    ' string. For alias 'MRS.' and name 'ABC DEF' the result is 'Mrs. Abc Def';
                    ' with no alias it is 'Mr. Abc Def'.
                    SqlStr = SqlStr & "  INITCAP (REPLACE (NVL (SALUTATION.SAC_ALIAS, 'MR.'), '.', '') "
                    SqlStr = SqlStr & "  || '. ' "
                    SqlStr = SqlStr & "  || BILLMAST.PTC_NAME) PTC_NAME, "
                    SqlStr = SqlStr & "  BILLDETL.PD_CODE, "
                    SqlStr = SqlStr & "  PRODESCRIPTION.PDC_DESC, "
                    SqlStr = SqlStr & "  BILLMAST.BMD_DATE, "
                    ' Null status flags read as 'N', the same default the Type filters assume, so
                    ' unset lines count as pending.
                    SqlStr = SqlStr & "  NVL(BILLDETL.BDC_PROCESSED, 'N') BDC_PROCESSED, "
                    SqlStr = SqlStr & "  NVL(BILLDETL.BDC_RESULTCOMPLETED, 'N') BDC_RESULTCOMPLETED , "
                    SqlStr = SqlStr & "  RADIOLOGYBOOKING.PTC_MOBILE, "
                    SqlStr = SqlStr & "  RADIOLOGYBOOKING.EQ_CODE, "
                    SqlStr = SqlStr & "  EQUIPMENTS.EQ_NAME, "
                    SqlStr = SqlStr & "  RADIOLOGYBOOKING.DO_CODE, "
                    SqlStr = SqlStr & "  DOCTOR.DOC_NAME, "
                    ' Mode "A" has no nurse or radiologist codes, so it sends empty literals. This
                    ' keeps the column names in step with Mode "B", where these columns carry
                    ' data.
                    SqlStr = SqlStr & "  '' Nur_Name, "
                    SqlStr = SqlStr & "  '' Raddocode,"
                    SqlStr = SqlStr & "  '' Radnurcode,"
                    ' DURINHR turns the day difference that Oracle date subtraction returns into
                    ' hours. A bill made 0.25 days before SYSDATE gives 6.
                    SqlStr = SqlStr & "  RADIOLOGYBOOKING.BOOK_FRMTIME,NVL(BOOK_CANCEL,'N') BOOK_CANCEL,BK_SLNO,( SYSDATE - BILLMAST.BMD_DATE ) * 24 DURINHR,"
                    SqlStr = SqlStr & "  PATPROCDREQDET.REMARKS,NVL(BILLMAST.BMC_IPOP,'O') BMC_IPOP,BILLDETL.BDD_RCOMPLETEDDATE,"
                    ' COMPLETEDUR is the same hour count measured to the result completion date,
                    ' and is null while that date is null. The outpatient half has no bed or
                    ' nursing station, so BDC_NO and NSC_DESC are empty literals here.
                    SqlStr = SqlStr & " (BILLDETL.BDD_RCOMPLETEDDATE - BILLMAST.BMD_DATE) * 24 COMPLETEDUR,'' BDC_NO,'' NSC_DESC ,NVL(RADIOLOGYBOOKING.RDN_TOKEN,'')RDN_TOKEN,  "
                    SqlStr = SqlStr & " Nvl(Rbc_Priority,'N') Rbc_Priority,"
                    ' App_Time is the booked time only for bookings entered before today; a
                    ' booking entered today yields null.
                    SqlStr = SqlStr & "Case When Trunc(Radiologybooking.Ent_Date) < Trunc(Sysdate) Then Radiologybooking.Book_Frmtime Else Null End As App_Time "
                    SqlStr = SqlStr & "FROM "
                    SqlStr = SqlStr & "  BILLMAST, "
                    SqlStr = SqlStr & "  SALUTATION, "
                    SqlStr = SqlStr & "  BILLDETL, "
                    SqlStr = SqlStr & "  PRODESCRIPTION, "
                    SqlStr = SqlStr & "  EQUIPMENTS, "
                    SqlStr = SqlStr & "  RADIOLOGYBOOKING, "
                    SqlStr = SqlStr & "  DOCTOR,PATPROCDREQDET, "
                    SqlStr = SqlStr & "         PATIENT "
                    SqlStr = SqlStr & "WHERE "
                    ' Inner joins require a bill line, a procedure description, a booking with the
                    ' same bill, procedure and count, and an equipment row. Salutation, request
                    ' detail and doctor are outer joins marked (+), so their columns are null when
                    ' those rows are missing.
                    SqlStr = SqlStr & "  BILLMAST.BMC_SLNO                       = BILLDETL.BMC_SLNO "
                    SqlStr = SqlStr & "AND BILLMAST.BMC_SLNO                     = RADIOLOGYBOOKING.BMC_SLNO "
                    SqlStr = SqlStr & "AND BILLMAST.SA_CODE                      = SALUTATION.SA_CODE(+) "
                    SqlStr = SqlStr & "AND BILLDETL.PD_CODE                      = PRODESCRIPTION.PD_CODE "
                    SqlStr = SqlStr & "AND BILLDETL.PD_CODE                      = RADIOLOGYBOOKING.PD_CODE "
                    SqlStr = SqlStr & "AND BILLDETL.BMC_CNT                      = RADIOLOGYBOOKING.BMC_CNT "
                    SqlStr = SqlStr & "AND BILLDETL.BMC_SLNO                     = PATPROCDREQDET.BMC_SLNO(+) "
                    SqlStr = SqlStr & "AND BILLDETL.PD_CODE                      = PATPROCDREQDET.PD_CODE (+) "
                    SqlStr = SqlStr & "AND BILLDETL.PR_SLNO                      = PATPROCDREQDET.PR_SLNO (+) "
                    SqlStr = SqlStr & "AND RADIOLOGYBOOKING.EQ_CODE              = EQUIPMENTS.EQ_CODE "
                    SqlStr = SqlStr & "AND RADIOLOGYBOOKING.DO_CODE              = DOCTOR.DO_CODE(+) "
                    ' Only bookings with PTC_MARK 'Y' are listed; a null flag counts as 'N' and
                    ' drops the row.
                    SqlStr = SqlStr & "AND NVL (RADIOLOGYBOOKING.PTC_MARK, 'N')  = 'Y' "
                    ' Arrival time must fall between midnight and 23:59:59 of AppDate. The text
                    ' from GetDateString is parsed by TO_DATE with the mask 'dd/MM/yyyy', so the
                    ' format passed here and the mask must stay in agreement.
                    SqlStr = SqlStr & "AND RADIOLOGYBOOKING.ARRIVED_TIME between TO_DATE ('" & New ClassDbFunctions().GetDateString(AppDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
                    SqlStr = SqlStr & " AND TO_DATE ('" & New ClassDbFunctions().GetDateString(AppDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                    ' Keeps outpatient bills, with a null BMC_IPOP counted as 'O'. The inpatient
                    ' half takes only 'I', so a bill with any other code appears in neither half.
                    SqlStr = SqlStr & " AND NVL(BILLMAST.BMC_IPOP,'O')='O' "
                    SqlStr = SqlStr & "         AND BILLMAST.PT_NO = PATIENT.PT_NO "

                    ' "W" keeps lines where at least one of the two flags is 'N' or null; "C"
                    ' keeps only lines where both are 'Y'; any other Type adds no filter. For
                    ' example, a line processed 'Y' with no result flag lands under "W". The same
                    ' block is repeated in all four halves, so a change must be made in each.
                    Select Case Type
                        Case "W"
                            SqlStr = SqlStr & "AND "
                            SqlStr = SqlStr & "  ( "
                            SqlStr = SqlStr & "    NVL(BILLDETL.BDC_PROCESSED, 'N')  = 'N' "
                            SqlStr = SqlStr & "  OR NVL(BILLDETL.BDC_RESULTCOMPLETED, 'N') = 'N' "
                            SqlStr = SqlStr & "  ) "
                        Case "C"
                            SqlStr = SqlStr & "AND "
                            SqlStr = SqlStr & "  ( "
                            SqlStr = SqlStr & "    NVL(BILLDETL.BDC_PROCESSED, 'N')  = 'Y' "
                            SqlStr = SqlStr & "  AND NVL(BILLDETL.BDC_RESULTCOMPLETED, 'N') = 'Y' "
                            SqlStr = SqlStr & "  ) "
                    End Select
                    ' UNION ALL keeps duplicate rows and does no sorting; order comes only from
                    ' the ORDER BY at the end.
                    SqlStr = SqlStr & " UNION ALL "
                    SqlStr = SqlStr & "SELECT "
                    SqlStr = SqlStr & "  BILLMAST.PT_NO, "
                    SqlStr = SqlStr & "  BILLMAST.BM_NO,BILLMAST.BMC_SLNO,BILLDETL.BMC_CNT, "
                    SqlStr = SqlStr & "  BILLMAST.PTC_SEX, "
                    SqlStr = SqlStr & "         PATIENT.PTC_PATIENTIMAGENAME, "
                    SqlStr = SqlStr & "  DECODE (BILLMAST.PTC_SEX, 'M','Male','F','Female','T','Transgender','O','Other','Other') GENDER, "
                    SqlStr = SqlStr & "  BILLMAST.SA_CODE, "
                    SqlStr = SqlStr & "  INITCAP (SALUTATION.SAC_ALIAS) SAC_ALIAS, "
                    SqlStr = SqlStr & "  INITCAP (REPLACE (NVL (SALUTATION.SAC_ALIAS, 'MR.'), '.', '') "
                    SqlStr = SqlStr & "  || '. ' "
                    SqlStr = SqlStr & "  || BILLMAST.PTC_NAME) PTC_NAME, "
                    SqlStr = SqlStr & "  BILLDETL.PD_CODE, "
                    SqlStr = SqlStr & "  PRODESCRIPTION.PDC_DESC, "
                    SqlStr = SqlStr & "  BILLMAST.BMD_DATE, "
                    SqlStr = SqlStr & "  NVL(BILLDETL.BDC_PROCESSED, 'N') BDC_PROCESSED, "
                    SqlStr = SqlStr & "  NVL(BILLDETL.BDC_RESULTCOMPLETED, 'N') BDC_RESULTCOMPLETED , "
                    SqlStr = SqlStr & "  RADIOLOGYBOOKING.PTC_MOBILE, "
                    SqlStr = SqlStr & "  RADIOLOGYBOOKING.EQ_CODE, "
                    SqlStr = SqlStr & "  EQUIPMENTS.EQ_NAME, "
                    SqlStr = SqlStr & "  RADIOLOGYBOOKING.DO_CODE, "
                    SqlStr = SqlStr & "  DOCTOR.DOC_NAME, "
                    SqlStr = SqlStr & "  '' Nur_Name, "
                    SqlStr = SqlStr & "  '' Raddocode,"
                    SqlStr = SqlStr & "  '' Radnurcode,"
                    SqlStr = SqlStr & "  RADIOLOGYBOOKING.BOOK_FRMTIME,NVL(BOOK_CANCEL,'N') BOOK_CANCEL,BK_SLNO,( SYSDATE - BILLMAST.BMD_DATE ) * 24 DURINHR,"
                    SqlStr = SqlStr & "  PATPROCDREQDET.REMARKS,NVL(BILLMAST.BMC_IPOP,'O') BMC_IPOP,BILLDETL.BDD_RCOMPLETEDDATE,"
                    ' Here BDC_NO and NSC_DESC come from BED and NURSTATION through the admission
                    ' joins below.
                    SqlStr = SqlStr & " (BILLDETL.BDD_RCOMPLETEDDATE - BILLMAST.BMD_DATE) * 24 COMPLETEDUR,BED.BDC_NO,NURSTATION.NSC_DESC,nvl(RADIOLOGYBOOKING.RDN_TOKEN,'')RDN_TOKEN,  "
                    SqlStr = SqlStr & " Nvl(Rbc_Priority,'N') Rbc_Priority,"
                    SqlStr = SqlStr & "Case When Trunc(Radiologybooking.Ent_Date) < Trunc(Sysdate) Then Radiologybooking.Book_Frmtime Else Null End As App_Time "
                    SqlStr = SqlStr & "FROM "
                    SqlStr = SqlStr & "  BILLMAST, "
                    SqlStr = SqlStr & "  SALUTATION, "
                    SqlStr = SqlStr & "  BILLDETL, "
                    SqlStr = SqlStr & "  PRODESCRIPTION, "
                    SqlStr = SqlStr & "  EQUIPMENTS, "
                    SqlStr = SqlStr & "  RADIOLOGYBOOKING, "
                    SqlStr = SqlStr & "  DOCTOR,PATPROCDREQDET, "
                    SqlStr = SqlStr & "  IPADMISS,BED,NURSTATION, "
                    SqlStr = SqlStr & "   PATIENT "
                    SqlStr = SqlStr & "WHERE "
                    SqlStr = SqlStr & "  BILLMAST.BMC_SLNO                       = BILLDETL.BMC_SLNO "
                    SqlStr = SqlStr & "AND BILLMAST.BMC_SLNO                     = RADIOLOGYBOOKING.BMC_SLNO "
                    SqlStr = SqlStr & "AND BILLMAST.SA_CODE                      = SALUTATION.SA_CODE(+) "
                    SqlStr = SqlStr & "AND BILLDETL.PD_CODE                      = PRODESCRIPTION.PD_CODE "
                    SqlStr = SqlStr & "AND BILLDETL.PD_CODE                      = RADIOLOGYBOOKING.PD_CODE "
                    SqlStr = SqlStr & "AND BILLDETL.BMC_CNT                      = RADIOLOGYBOOKING.BMC_CNT "
                    SqlStr = SqlStr & "AND BILLDETL.BMC_SLNO                     = PATPROCDREQDET.BMC_SLNO(+) "
                    SqlStr = SqlStr & "AND BILLDETL.PD_CODE                      = PATPROCDREQDET.PD_CODE (+) "
                    SqlStr = SqlStr & "AND BILLDETL.PR_SLNO                      = PATPROCDREQDET.PR_SLNO (+) "
                    SqlStr = SqlStr & "AND RADIOLOGYBOOKING.EQ_CODE              = EQUIPMENTS.EQ_CODE "
                    SqlStr = SqlStr & "AND RADIOLOGYBOOKING.DO_CODE              = DOCTOR.DO_CODE(+) "
                    ' These are inner joins, so an inpatient bill without a matching admission,
                    ' bed or nursing station row is left out of the list.
                    SqlStr = SqlStr & "AND BILLMAST.IP_NO                        = IPADMISS.IP_NO "
                    SqlStr = SqlStr & "AND BILLMAST.PT_NO                        = IPADMISS.PT_NO "
                    SqlStr = SqlStr & "AND IPADMISS.BD_CODE                      = BED.BD_CODE "
                    SqlStr = SqlStr & "AND BED.NS_CODE                           = NURSTATION.NS_CODE "
                    SqlStr = SqlStr & "AND NVL (RADIOLOGYBOOKING.PTC_MARK, 'N')  = 'Y' "
                    SqlStr = SqlStr & "AND RADIOLOGYBOOKING.ARRIVED_TIME between TO_DATE ('" & New ClassDbFunctions().GetDateString(AppDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
                    SqlStr = SqlStr & " AND TO_DATE ('" & New ClassDbFunctions().GetDateString(AppDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                    SqlStr = SqlStr & "AND NVL(BILLMAST.BMC_IPOP,'O')='I' "
                    SqlStr = SqlStr & "         AND BILLMAST.PT_NO = PATIENT.PT_NO "

                    Select Case Type
                        Case "W"
                            SqlStr = SqlStr & "AND "
                            SqlStr = SqlStr & "  ( "
                            SqlStr = SqlStr & "    NVL(BILLDETL.BDC_PROCESSED, 'N')  = 'N' "
                            SqlStr = SqlStr & "  OR NVL(BILLDETL.BDC_RESULTCOMPLETED, 'N') = 'N' "
                            SqlStr = SqlStr & "  ) "
                        Case "C"
                            SqlStr = SqlStr & "AND "
                            SqlStr = SqlStr & "  ( "
                            SqlStr = SqlStr & "    NVL(BILLDETL.BDC_PROCESSED, 'N')  = 'Y' "
                            SqlStr = SqlStr & "  AND NVL(BILLDETL.BDC_RESULTCOMPLETED, 'N') = 'Y' "
                            SqlStr = SqlStr & "  ) "
                    End Select

                    ' Although ORDER BY follows the last SELECT, it sorts the whole union by the
                    ' BOOK_FRMTIME column name that both halves share.
                    SqlStr = SqlStr & "ORDER BY "
                    SqlStr = SqlStr & "  BOOK_FRMTIME"

                ' Unlike Mode "A", rows here are limited by procedure category, bill counter
                ' (OU_CODE) and MH_CODE. The bill's own date and cancel flag replace the booking's
                ' arrival time and cancel flag.
                Case "B"

                    SqlStr = "SELECT "
                    SqlStr = SqlStr & "  BILLMAST.PT_NO, "
                    SqlStr = SqlStr & "  BILLMAST.BM_NO,BILLMAST.BMC_SLNO,BILLDETL.BMC_CNT, "
                    SqlStr = SqlStr & "  BILLMAST.PTC_SEX, "
                    SqlStr = SqlStr & "         PATIENT.PTC_PATIENTIMAGENAME, "
                    SqlStr = SqlStr & "  DECODE (BILLMAST.PTC_SEX, 'M','Male','F','Female','T','Transgender','O','Other','Other') GENDER, "
                    SqlStr = SqlStr & "  BILLMAST.SA_CODE, "
                    SqlStr = SqlStr & "  INITCAP (SALUTATION.SAC_ALIAS) SAC_ALIAS, "
                    SqlStr = SqlStr & "  INITCAP (REPLACE (NVL (SALUTATION.SAC_ALIAS, 'MR.'), '.', '') "
                    SqlStr = SqlStr & "  || '. ' "
                    SqlStr = SqlStr & "  || BILLMAST.PTC_NAME) PTC_NAME, "
                    SqlStr = SqlStr & "  BILLDETL.PD_CODE, "
                    SqlStr = SqlStr & "  PRODESCRIPTION.PDC_DESC, "
                    ' The bill date is exposed as BOOK_FRMTIME, so the final ORDER BY and callers
                    ' reading that column work in both modes; here rows sort by bill time.
                    SqlStr = SqlStr & "  BILLMAST.BMD_DATE BOOK_FRMTIME, "
                    SqlStr = SqlStr & "  NVL(BILLDETL.BDC_PROCESSED, 'N') BDC_PROCESSED, "
                    SqlStr = SqlStr & "  NVL(BILLDETL.BDC_RESULTCOMPLETED, 'N') BDC_RESULTCOMPLETED , "
                    SqlStr = SqlStr & "  PATIENT.PTC_MOBILE, "
                    ' The radiology doctor's and nurse's names and codes come from the bill line,
                    ' falling back to the request detail when the bill line value is null.
                    SqlStr = SqlStr & "  Initcap(Nvl(Billdetl.Bdc_Raddoname,PATPROCDREQDET.Prc_Raddoname)) DOC_NAME, "
                    SqlStr = SqlStr & "  Initcap(Nvl(Billdetl.Bdc_Radnurname,PATPROCDREQDET.Prc_Radnurname)) Nur_NAME, "
                    SqlStr = SqlStr & "  Nvl(Billdetl.Bdc_Raddocode,PATPROCDREQDET.Prc_Raddocode) Raddocode,"
                    SqlStr = SqlStr & "  Nvl(Billdetl.Bdc_RadNurcode,PATPROCDREQDET.Prc_RadNurcode) Radnurcode,"
                    ' Without a booking there is no equipment, booking serial or token, so these
                    ' are returned as empty literals.
                    SqlStr = SqlStr & "  '' EQ_NAME,''EQ_CODE, "
                    SqlStr = SqlStr & "  '' EQ_CODE, "
                    ' BOOK_CANCEL here is the bill's own cancel flag. The WHERE clause keeps only
                    ' bills whose flag is 'N' or null, so this column is always 'N' in Mode "B".
                    SqlStr = SqlStr & "  ( SYSDATE - BILLMAST.BMD_DATE ) * 24 DURINHR,BILLMAST.BMC_SLNO,'' BK_SLNO,NVL(BILLMAST.BMC_CANCEL,'N') BOOK_CANCEL,"
                    SqlStr = SqlStr & "  PATPROCDREQDET.REMARKS,NVL(BILLMAST.BMC_IPOP,'O') BMC_IPOP,BILLDETL.BDD_RCOMPLETEDDATE,"
                    SqlStr = SqlStr & " (BILLDETL.BDD_RCOMPLETEDDATE - BILLMAST.BMD_DATE) * 24 COMPLETEDUR,'' BDC_NO,'' NSC_DESC, '' RDN_TOKEN,  "
                    SqlStr = SqlStr & " Nvl(Procedure_Priority,'N') Rbc_Priority, "
                    ' This is a scalar subquery. Max keeps it to one value when several bookings
                    ' match the bill line's procedure, count and serial, giving the latest booked
                    ' time. No match, or only bookings entered today, gives null.
                    SqlStr = SqlStr & "(Select Max(Book_Frmtime) "
                    SqlStr = SqlStr & "From Radiologybooking "
                    SqlStr = SqlStr & "Where Radiologybooking.Pd_Code = Billdetl.Pd_Code "
                    SqlStr = SqlStr & "And Radiologybooking.Bmc_Cnt = Billdetl.Bmc_Cnt "
                    SqlStr = SqlStr & "And Radiologybooking.Bmc_Slno = Billdetl.Bmc_Slno "
                    SqlStr = SqlStr & "And Trunc(Ent_Date) < Trunc(Sysdate) ) App_Time "
                    SqlStr = SqlStr & "FROM "
                    SqlStr = SqlStr & "  BILLMAST, "
                    SqlStr = SqlStr & "  SALUTATION, "
                    SqlStr = SqlStr & "  BILLDETL, "
                    SqlStr = SqlStr & "  PRODESCRIPTION, "
                    SqlStr = SqlStr & "  PATIENT,PATPROCDREQDET  "
                    SqlStr = SqlStr & "WHERE "
                    ' PATIENT is outer-joined here, unlike Mode "A", so a bill whose patient row
                    ' is missing still appears, with null mobile and image name.
                    SqlStr = SqlStr & "  BILLMAST.BMC_SLNO   = BILLDETL.BMC_SLNO "
                    SqlStr = SqlStr & "AND BILLMAST.SA_CODE  = SALUTATION.SA_CODE(+) "
                    SqlStr = SqlStr & "AND BILLDETL.PD_CODE  = PRODESCRIPTION.PD_CODE "
                    SqlStr = SqlStr & "AND BILLMAST.PT_NO    = PATIENT.PT_NO(+) "
                    SqlStr = SqlStr & "AND BILLDETL.BMC_SLNO                     = PATPROCDREQDET.BMC_SLNO(+) "
                    SqlStr = SqlStr & "AND BILLDETL.PD_CODE                      = PATPROCDREQDET.PD_CODE (+) "
                    SqlStr = SqlStr & "AND BILLDETL.PR_SLNO                      = PATPROCDREQDET.PR_SLNO (+) "
                    ' Keeps bill lines whose procedure belongs to a procedure group whose category
                    ' equals CatCode.
                    SqlStr = SqlStr & "AND BILLDETL.PD_CODE IN "
                    SqlStr = SqlStr & "  ( "
                    SqlStr = SqlStr & "    SELECT "
                    SqlStr = SqlStr & "      PD_CODE "
                    SqlStr = SqlStr & "    FROM "
                    SqlStr = SqlStr & "      PRODESCRIPTION "
                    SqlStr = SqlStr & "    WHERE "
                    SqlStr = SqlStr & "      PG_CODE IN "
                    SqlStr = SqlStr & "      ( "
                    SqlStr = SqlStr & "        SELECT "
                    SqlStr = SqlStr & "          PG_CODE "
                    SqlStr = SqlStr & "        FROM "
                    SqlStr = SqlStr & "          PROGROUP "
                    SqlStr = SqlStr & "        WHERE "
                    SqlStr = SqlStr & "          PC_CODE = ? "
                    ' OleDb binds '?' placeholders by position and ignores these names. Each
                    ' AddWithValue must therefore run in the same order as its '?' in the text:
                    ' CatCode, CounterCode and MhCode for the first half, then the same three
                    ' again. A null argument is bound as an empty string.
                    SqlCmd.Parameters.AddWithValue("@CatCode1", If(CatCode, ""))
                    SqlStr = SqlStr & "      ) "
                    SqlStr = SqlStr & "  ) "
                    ' The date is turned to text, given a start or end time, and parsed back with
                    ' CDate. The range thus runs from 00:00:00 to 23:59:59 of AppDate. This relies
                    ' on the date text carrying no time of its own, which holds when AppDate has
                    ' no time part.
                    SqlStr = SqlStr & "AND  BILLMAST.BMD_DATE BETWEEN TO_DATE ('" & New ClassDbFunctions().GetDateString(CDate(AppDate & " 00:00:00"), "dd/MM/yyyy HH:mm:ss") & "', "
                    SqlStr = SqlStr & "  'dd/MM/yyyy hh24:mi:ss') AND  TO_DATE ('" & New ClassDbFunctions().GetDateString(CDate(AppDate & " 23:59:59"), "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss') "
                    ' Cancelled bills are excluded; a null flag counts as not cancelled.
                    SqlStr = SqlStr & " AND NVL(BILLMAST.BMC_CANCEL,'N')='N' "
                    ' OU_CODE is matched to CounterCode, the second bound value.
                    SqlStr = SqlStr & " AND BILLMAST.OU_CODE= ? "
                    SqlCmd.Parameters.AddWithValue("@CounterCode1", If(CounterCode, ""))
                    Select Case Type
                        Case "W"
                            SqlStr = SqlStr & "AND "
                            SqlStr = SqlStr & "  ( "
                            SqlStr = SqlStr & "    NVL(BILLDETL.BDC_PROCESSED, 'N')  = 'N' "
                            SqlStr = SqlStr & "  OR NVL(BILLDETL.BDC_RESULTCOMPLETED, 'N') = 'N' "
                            SqlStr = SqlStr & "  ) "
                        Case "C"
                            SqlStr = SqlStr & "AND "
                            SqlStr = SqlStr & "  ( "
                            SqlStr = SqlStr & "    NVL(BILLDETL.BDC_PROCESSED, 'N')  = 'Y' "
                            SqlStr = SqlStr & "  AND NVL(BILLDETL.BDC_RESULTCOMPLETED, 'N') = 'Y' "
                            SqlStr = SqlStr & "  ) "
                    End Select
                    ' MH_CODE is matched to MhCode, the third bound value. It comes after the Type
                    ' block in the text, so its parameter must also be added after CounterCode.
                    SqlStr = SqlStr & "AND BILLMAST.MH_CODE = ? "
                    SqlCmd.Parameters.AddWithValue("@MhCode1", If(MhCode, ""))
                    ' Outpatient half; a null BMC_IPOP counts as 'O'.
                    SqlStr = SqlStr & " AND NVL(BILLMAST.BMC_IPOP,'O') = 'O' "
                    ' The inpatient half repeats the outpatient query, adding the admission, bed
                    ' and nursing station joins and requiring BMC_IPOP 'I'. Its three parameters
                    ' are added again because each '?' needs its own value.
                    SqlStr = SqlStr & " UNION ALL "
                    SqlStr = SqlStr & "SELECT "
                    SqlStr = SqlStr & "  BILLMAST.PT_NO, "
                    SqlStr = SqlStr & "  BILLMAST.BM_NO,BILLMAST.BMC_SLNO,BILLDETL.BMC_CNT, "
                    SqlStr = SqlStr & "  BILLMAST.PTC_SEX, "
                    SqlStr = SqlStr & "         PATIENT.PTC_PATIENTIMAGENAME, "
                    SqlStr = SqlStr & "  DECODE (BILLMAST.PTC_SEX, 'M','Male','F','Female','T','Transgender','O','Other','Other') GENDER, "
                    SqlStr = SqlStr & "  BILLMAST.SA_CODE, "
                    SqlStr = SqlStr & "  INITCAP (SALUTATION.SAC_ALIAS) SAC_ALIAS, "
                    SqlStr = SqlStr & "  INITCAP (REPLACE (NVL (SALUTATION.SAC_ALIAS, 'MR.'), '.', '') "
                    SqlStr = SqlStr & "  || '. ' "
                    SqlStr = SqlStr & "  || BILLMAST.PTC_NAME) PTC_NAME, "
                    SqlStr = SqlStr & "  BILLDETL.PD_CODE, "
                    SqlStr = SqlStr & "  PRODESCRIPTION.PDC_DESC, "
                    SqlStr = SqlStr & "  BILLMAST.BMD_DATE BOOK_FRMTIME, "
                    SqlStr = SqlStr & "  NVL(BILLDETL.BDC_PROCESSED, 'N') BDC_PROCESSED, "
                    SqlStr = SqlStr & "  NVL(BILLDETL.BDC_RESULTCOMPLETED, 'N') BDC_RESULTCOMPLETED , "
                    SqlStr = SqlStr & "  PATIENT.PTC_MOBILE, "
                    SqlStr = SqlStr & "  Initcap(Nvl(Billdetl.Bdc_Raddoname,PATPROCDREQDET.Prc_Raddoname)) DOC_NAME, "
                    SqlStr = SqlStr & "  Initcap(Nvl(Billdetl.Bdc_Radnurname,PATPROCDREQDET.Prc_Radnurname)) Nur_NAME, "
                    SqlStr = SqlStr & "  Nvl(Billdetl.Bdc_Raddocode,PATPROCDREQDET.Prc_Raddocode) Raddocode,"
                    SqlStr = SqlStr & "  Nvl(Billdetl.Bdc_RadNurcode,PATPROCDREQDET.Prc_RadNurcode) Radnurcode,"
                    SqlStr = SqlStr & "  '' EQ_NAME,''EQ_CODE, "
                    SqlStr = SqlStr & "  '' EQ_CODE, "
                    SqlStr = SqlStr & "  ( SYSDATE - BILLMAST.BMD_DATE ) * 24 DURINHR,BILLMAST.BMC_SLNO,'' BK_SLNO,NVL(BILLMAST.BMC_CANCEL,'N') BOOK_CANCEL,"
                    SqlStr = SqlStr & "  PATPROCDREQDET.REMARKS,NVL(BILLMAST.BMC_IPOP,'O') BMC_IPOP,BILLDETL.BDD_RCOMPLETEDDATE,"
                    SqlStr = SqlStr & " (BILLDETL.BDD_RCOMPLETEDDATE - BILLMAST.BMD_DATE) * 24 COMPLETEDUR,BED.BDC_NO,NURSTATION.NSC_DESC, '' RDN_TOKEN,  "
                    SqlStr = SqlStr & " Nvl(Procedure_Priority,'N') Rbc_Priority, "
                    SqlStr = SqlStr & "(Select Max(Book_Frmtime) "
                    SqlStr = SqlStr & "From Radiologybooking "
                    SqlStr = SqlStr & "Where Radiologybooking.Pd_Code = Billdetl.Pd_Code "
                    SqlStr = SqlStr & "And Radiologybooking.Bmc_Cnt = Billdetl.Bmc_Cnt "
                    SqlStr = SqlStr & "And Radiologybooking.Bmc_Slno = Billdetl.Bmc_Slno "
                    SqlStr = SqlStr & "And Trunc(Ent_Date) < Trunc(Sysdate) ) App_Time "
                    SqlStr = SqlStr & "FROM "
                    SqlStr = SqlStr & "  BILLMAST, "
                    SqlStr = SqlStr & "  SALUTATION, "
                    SqlStr = SqlStr & "  BILLDETL, "
                    SqlStr = SqlStr & "  PRODESCRIPTION, "
                    SqlStr = SqlStr & "  PATPROCDREQDET, "
                    SqlStr = SqlStr & "  IPADMISS,BED,NURSTATION,PATIENT  "
                    SqlStr = SqlStr & "WHERE "
                    SqlStr = SqlStr & "  BILLMAST.BMC_SLNO   = BILLDETL.BMC_SLNO "
                    SqlStr = SqlStr & "AND BILLMAST.SA_CODE  = SALUTATION.SA_CODE(+) "
                    SqlStr = SqlStr & "AND BILLDETL.PD_CODE  = PRODESCRIPTION.PD_CODE "
                    SqlStr = SqlStr & "AND BILLMAST.PT_NO    = PATIENT.PT_NO(+) "
                    SqlStr = SqlStr & "AND BILLDETL.BMC_SLNO                     = PATPROCDREQDET.BMC_SLNO(+) "
                    SqlStr = SqlStr & "AND BILLDETL.PD_CODE                      = PATPROCDREQDET.PD_CODE (+) "
                    SqlStr = SqlStr & "AND BILLDETL.PR_SLNO                      = PATPROCDREQDET.PR_SLNO (+) "
                    ' Inner joins again, so inpatient bills lacking admission, bed or nursing
                    ' station rows are dropped.
                    SqlStr = SqlStr & "AND BILLMAST.IP_NO                        = IPADMISS.IP_NO "
                    SqlStr = SqlStr & "AND BILLMAST.PT_NO                        = IPADMISS.PT_NO "
                    SqlStr = SqlStr & "AND IPADMISS.BD_CODE                      = BED.BD_CODE "
                    SqlStr = SqlStr & "AND BED.NS_CODE                           = NURSTATION.NS_CODE "
                    SqlStr = SqlStr & "AND BILLDETL.PD_CODE IN "
                    SqlStr = SqlStr & "  ( "
                    SqlStr = SqlStr & "    SELECT "
                    SqlStr = SqlStr & "      PD_CODE "
                    SqlStr = SqlStr & "    FROM "
                    SqlStr = SqlStr & "      PRODESCRIPTION "
                    SqlStr = SqlStr & "    WHERE "
                    SqlStr = SqlStr & "      PG_CODE IN "
                    SqlStr = SqlStr & "      ( "
                    SqlStr = SqlStr & "        SELECT "
                    SqlStr = SqlStr & "          PG_CODE "
                    SqlStr = SqlStr & "        FROM "
                    SqlStr = SqlStr & "          PROGROUP "
                    SqlStr = SqlStr & "        WHERE "
                    SqlStr = SqlStr & "          PC_CODE = ? "
                    ' Fourth bound value overall: the category for the inpatient half.
                    SqlCmd.Parameters.AddWithValue("@CatCode2", If(CatCode, ""))
                    SqlStr = SqlStr & "      ) "
                    SqlStr = SqlStr & "  ) "
                    SqlStr = SqlStr & "AND  BILLMAST.BMD_DATE BETWEEN TO_DATE ('" & New ClassDbFunctions().GetDateString(CDate(AppDate & " 00:00:00"), "dd/MM/yyyy HH:mm:ss") & "', "
                    SqlStr = SqlStr & "  'dd/MM/yyyy hh24:mi:ss') AND  TO_DATE ('" & New ClassDbFunctions().GetDateString(CDate(AppDate & " 23:59:59"), "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss') "
                    SqlStr = SqlStr & " AND NVL(BILLMAST.BMC_CANCEL,'N')='N' "
                    SqlStr = SqlStr & " AND BILLMAST.OU_CODE= ? "
                    ' Fifth bound value: the counter code for the inpatient half.
                    SqlCmd.Parameters.AddWithValue("@CounterCode2", If(CounterCode, ""))
                    Select Case Type
                        Case "W"
                            SqlStr = SqlStr & "AND "
                            SqlStr = SqlStr & "  ( "
                            SqlStr = SqlStr & "    NVL(BILLDETL.BDC_PROCESSED, 'N')  = 'N' "
                            SqlStr = SqlStr & "  OR NVL(BILLDETL.BDC_RESULTCOMPLETED, 'N') = 'N' "
                            SqlStr = SqlStr & "  ) "
                        Case "C"
                            SqlStr = SqlStr & "AND "
                            SqlStr = SqlStr & "  ( "
                            SqlStr = SqlStr & "    NVL(BILLDETL.BDC_PROCESSED, 'N')  = 'Y' "
                            SqlStr = SqlStr & "  AND NVL(BILLDETL.BDC_RESULTCOMPLETED, 'N') = 'Y' "
                            SqlStr = SqlStr & "  ) "
                    End Select
                    SqlStr = SqlStr & "AND BILLMAST.MH_CODE = ? "
                    ' Sixth and last bound value. It must stay last because its '?' is the last in
                    ' the text.
                    SqlCmd.Parameters.AddWithValue("@MhCode2", If(MhCode, ""))
                    SqlStr = SqlStr & " AND NVL(BILLMAST.BMC_IPOP,'O') = 'I' "
                    ' Sorts the whole union by bill time through the BOOK_FRMTIME alias.
                    SqlStr = SqlStr & "ORDER BY "
                    SqlStr = SqlStr & "  BOOK_FRMTIME"

            End Select

            ' Set only after the chosen mode has appended all its text, so the text and the
            ' parameter list are complete together.
            SqlCmd.CommandText = SqlStr


            ' Runs the query with the positional parameters already on the command.
            Dr = SqlCmd.ExecuteReader()
            Try
                ' Load reads every row and builds the columns from the reader's schema. The reader
                ' is disposed in Finally even if Load throws, so the connection can close.
                dtblDemo.Load(Dr)
            Finally
                If Dr IsNot Nothing Then
                    DirectCast(Dr, IDisposable).Dispose()
                End If
            End Try

            ' Closing here and again in Finally does no harm, since Close on a closed connection
            ' does nothing.
            SqlConn.Close()

            Return dtblDemo
        Catch ex As Exception
            ' The log line records the declaring type, the method name, the exception message and
            ' the current request URL, and the exception itself is passed along.
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing marks failure; a query that finds no rows returns an empty table from the
            ' Try block instead.
            Return Nothing
        Finally
            ' Runs on both success and failure, releasing the command and the connection.
            SqlConn.Close()
            SqlCmd.Dispose()
            SqlConn.Dispose()
            objAppSettings = Nothing
        End Try

    End Function

#End Region

End Class
