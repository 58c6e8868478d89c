' Reads inpatient advance data from an Oracle-dialect database through OleDb, for advance
' receipts, advance and refund history, the list of admitted patients and the minimum advance for
' an admission reason. Each method opens its own connection from AppSettings.GetConnectionString
' and binds positional "?" parameters. It loads the result into a DataTable, or a scalar for the
' day-close check. On any exception it logs through SaveTextToFile and returns Nothing, and it
' disposes the command and connection in Finally. The methods share no state and need no call
' order, so callers must treat Nothing as "query failed" rather than "no rows".
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core.IPAdmission

Partial Public Class IPAdmissionDAL
    ''' <summary>
    ''' Counts IPDAYCLOSE rows whose DAC_FROM_AV..DAC_TO_AV range contains Slno for the given
    ''' CN_CODE, and returns that count as a string. For example, "0" means no closed range covers
    ''' the number and "1" or more means at least one does; Nothing means the query threw.
    ''' </summary>
    Public Function GetIpDayClose(ByVal Slno As String, ByVal CntrCode As String) As String

        Dim objAppSettings As New AppSettings
        Dim strIpDayClsCount As String = ""
        Dim cmdRead As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sSql As String = ""
        strIpDayClsCount = ""
        Try

            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            cmdRead.Connection = conn

            ' BETWEEN is inclusive at both ends, so a value equal to DAC_FROM_AV or DAC_TO_AV
            ' counts as inside the range.
            sSql = "select count ( *) from IPDAYCLOSE where ? between IPDAYCLOSE.DAC_FROM_AV and IPDAYCLOSE.DAC_TO_AV AND CN_CODE =? "
            ' OleDb binds "?" markers by position and ignores parameter names, so these two must
            ' be added in the same order as the markers: Slno first, then CntrCode. A Nothing
            ' argument is sent as an empty string rather than DBNull.
            cmdRead.Parameters.AddWithValue("SLNO", If(Slno, String.Empty))
            cmdRead.Parameters.AddWithValue("CNCODE", If(CntrCode, String.Empty))

            cmdRead.CommandText = sSql
            ' ExecuteScalar returns the database's numeric count as Object, and the assignment
            ' converts it implicitly to a string such as "3".
            strIpDayClsCount = cmdRead.ExecuteScalar
            Return strIpDayClsCount


        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing here is distinct from "0", so a caller that parses the result as a number
            ' has to handle the failure case separately.
            Return Nothing
        Finally
            ' Runs on both the success and failure paths, so the connection opened above is
            ' released even when Return has already been reached.
            cmdRead.Dispose()
            conn.Dispose()

        End Try


    End Function

    ''' <summary>
    ''' Builds the rows for printing one advance receipt, identified by AR_SLNO, together with
    ''' patient, admission, doctor, bed, department and nurse-station details. Four UNION ALL
    ''' branches cover Cash, Cheque, Credit Card and Bank Transfer. Each branch yields a row only
    ''' when its own amount column is above zero, so a split payment gives one row per mode. For
    ''' example, 3000 cash plus 2000 card gives a Cash row with total 3000 and a Credit Card row
    ''' with total 2000, and both carry ARN_AMOUNT 5000. A cancelled advance gives no rows.
    ''' </summary>
    Public Function PrintAdvance(ByVal arSlno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdRead As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sSql As String = ""
        Dim dtMst As New DataTable

        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            cmdRead.Connection = conn

            ' In a UNION the result column names come from the first SELECT. The cheque number,
            ' card number and bank-transfer reference therefore all appear under arc_chequno, and
            ' the cheque date, card expiry and transfer date all appear under arc_cheqdate. The
            ' payment-mode label appears under cashtype. The Cash branch fills these columns with
            ' a blank, a null and an empty string. The age column uses the first non-zero unit: a
            ' year age of 0 with a month age of 4 gives "4 M", and all zeros fall through to the
            ' day age with " D". Any sex value other than 'M' prints as 'F'.
            sSql = " SELECT  'Cash'cashtype ,ipadmiss.PT_NO ,  IPADVANCE.ARN_AMOUNT , nvl(IPADVANCE.arn_cash,0)total,  " & _
                   "            ipadvance.AR_no,   to_char(IPADVANCE.ARD_DATE,'dd/mm/YYYY') ARD_DATE, " & _
                   "          ipadvance.AR_SLNO,  ipadvance.ARC_CANCEL , ipadvance.US_CODE ,' ' arc_chequno,null arc_cheqdate, ''ARC_CARDNAME,  " & _
                   "        ipadvance.ARC_DESCRIPTION , PATIENT.PTC_PTNAME , " & _
                   "          PATIENT.SA_CODE ,SALUTATION.SAC_ALIAS, " & _
                   "             users.USC_ALIAS,  " & _
                   "        initcap(SAC_ALIAS||' '|| ipadmiss.PTC_PTNAME) PTC_NAME, " & _
                   "       ipadmiss.IP_NO ,  " & _
                   "       to_char(ipadmiss.IPD_DATE,'dd/mm/YYYY hh:mi:ss AM') IPD_DATE, DECODE (NVL (ipadmiss.ptn_yearage, 0), " & _
                   "              0, DECODE (NVL (ipadmiss.ptn_monthage, 0),0, TO_CHAR (ipadmiss.ptn_dayage) || ' D', " & _
                   "              TO_CHAR (ipadmiss.ptn_monthage) || ' M' ), " & _
                   "              TO_CHAR (ipadmiss.ptn_yearage) || ' Y'  ) age, " & _
                   "        DECODE (ipadmiss.ptc_sex, 'M', 'M', 'F') ptc_sex, ipadmiss.sa_code, " & _
                   "        INITCAP (ipadmiss.ptc_loadd1) add1, INITCAP (ipadmiss.ptc_loadd2) add2, " & _
                   "        INITCAP (ipadmiss.ptc_loadd3) add3, INITCAP (ipadmiss.ptc_loadd4) add4,ipadmiss.do_code,ipadmiss.bd_code, initcap(currancy) currancy,DOCTOR.DOC_NAME,DOCTOR.DO_CODE,BED.BDC_NO,DEPARTMENT.DPC_DESC,nurstation.NSC_DESC " & _
                   "     FROM ipadvance,PATIENT,SALUTATION, users,ipadmiss,hospital,doctor,bed,department,speciality,nurstation " & _
                    "    WHERE ipadmiss.PT_NO = patient.pt_no and " & _
                   "      IPADVANCE.us_code = users.us_code and " & _
                   "      IPADVANCE.ARC_CANCEL is null and " & _
                   "      IPADVANCE.IP_NO = ipadmiss.IP_NO and hospital.HO_CODE(+) = ipadmiss.IPC_MHCODE and " & _
                   "      IPADVANCE.AR_SLNO = ? and " & _
                   "      salutation.sa_code = patient.sa_code  and  " & _
                   "      IPADMISS.DO_CODE=DOCTOR.DO_CODE and   " & _
                   " ipadmiss.bd_code=BED.BD_CODE(+) and " & _
                   " SPECIALITY.SP_CODE (+)=DOCTOR.SP_CODE   and " & _
                   " DEPARTMENT.DP_CODE(+) =SPECIALITY.DP_CODE and " & _
                   "             nvl(ipadvance.arn_cash,0) > 0      " & _
                   " AND  bed.NS_CODE = nurstation.NS_CODE(+) " & _
                   "   union all  " & _
                   "    " & _
                   "     SELECT  'Cheque' ,ipadmiss.PT_NO ,  ipadvance.ARN_AMOUNT , nvl(ipadvance.arn_cheque,0)total,   ipadvance.AR_no, to_char(IPADVANCE.ARD_DATE,'dd/mm/YYYY') ARD_DATE, " & _
                   "          ipadvance.AR_SLNO,  ipadvance.ARC_CANCEL , ipadvance.US_CODE , arc_chequno,to_char(arc_cheqdate,'dd/mm/YYYY') arc_cheqdate,ARC_CARDNAME, " & _
                   "          ipadvance.ARC_DESCRIPTION , PATIENT.PTC_PTNAME , " & _
                   "          PATIENT.SA_CODE ,SALUTATION.SAC_ALIAS, " & _
                   "             users.USC_ALIAS ,   " & _
                   "        initcap(SAC_ALIAS||' '|| ipadmiss.PTC_PTNAME) PTC_NAME, " & _
                   "       ipadmiss.IP_NO ,  " & _
                   "      to_char(ipadmiss.IPD_DATE,'dd/mm/YYYY hh:mi:ss AM') IPD_DATE, DECODE (NVL (ipadmiss.ptn_yearage, 0),0, DECODE (NVL (ipadmiss.ptn_monthage, 0),  0, TO_CHAR (ipadmiss.ptn_dayage) || ' D', " & _
                   "                    TO_CHAR (ipadmiss.ptn_monthage) || ' M' ),  TO_CHAR (ipadmiss.ptn_yearage) || ' Y'  ) age, " & _
                   "        DECODE (ipadmiss.ptc_sex, 'M', 'M', 'F') ptc_sex, ipadmiss.sa_code, " & _
                   "        INITCAP (ipadmiss.ptc_loadd1) add1, INITCAP (ipadmiss.ptc_loadd2) add2, " & _
                   "        INITCAP (ipadmiss.ptc_loadd3) add3, INITCAP (ipadmiss.ptc_loadd4) add4,ipadmiss.do_code,ipadmiss.bd_code , initcap(currancy) currancy,DOCTOR.DOC_NAME,DOCTOR.DO_CODE,BED.BDC_NO,DEPARTMENT.DPC_DESC,nurstation.NSC_DESC " & _
                   "     FROM ipadvance,PATIENT,SALUTATION, users,ipadmiss,hospital,doctor,bed,department,speciality,nurstation " & _
                    "    WHERE ipadmiss.PT_NO = patient.pt_no and " & _
                   "      IPADVANCE.us_code = users.us_code and " & _
                   "      IPADVANCE.ARC_CANCEL is null and " & _
                   "      IPADVANCE.IP_NO = ipadmiss.IP_NO and hospital.HO_CODE(+) = ipadmiss.IPC_MHCODE and " & _
                   "      IPADVANCE.AR_SLNO = ? and " & _
                   "      salutation.sa_code = patient.sa_code  and  " & _
                   "      DOCTOR.DO_CODE=IPADMISS.DO_CODE and " & _
                   "      IPADMISS.DO_CODE=DOCTOR.DO_CODE and   " & _
                   " ipadmiss.bd_code=BED.BD_CODE(+) and " & _
                   " SPECIALITY.SP_CODE (+)=DOCTOR.SP_CODE   and " & _
                   " DEPARTMENT.DP_CODE(+) =SPECIALITY.DP_CODE and " & _
                   "       nvl(ipadvance.arn_cheque,0) > 0           " & _
                   "   AND  bed.NS_CODE = nurstation.NS_CODE(+) " & _
                   "                                           " & _
                   "union all  " & _
                    " SELECT  'Credit Card' ,ipadmiss.PT_NO ,  ipadvance.ARN_AMOUNT ,  nvl(ipadvance.arn_card,0)total, " & _
                   "            ipadvance.AR_no,  to_char(IPADVANCE.ARD_DATE,'dd/mm/YYYY') ARD_DATE, " & _
                   "          ipadvance.AR_SLNO,  ipadvance.ARC_CANCEL , ipadvance.US_CODE ,  arc_cardno,to_char(ard_expdate,'dd/mm/YYYY') ard_expdate ,ARC_CARDNAME, " & _
                   "         ipadvance.ARC_DESCRIPTION , PATIENT.PTC_PTNAME , " & _
                   "          PATIENT.SA_CODE ,SALUTATION.SAC_ALIAS, " & _
                   "             users.USC_ALIAS ,  " & _
                   "        initcap(SAC_ALIAS||' '|| ipadmiss.PTC_PTNAME) PTC_NAME, " & _
                   "       ipadmiss.IP_NO ,  " & _
                   "       to_char(ipadmiss.IPD_DATE,'dd/mm/YYYY hh:mi:ss AM') IPD_DATE, DECODE (NVL (ipadmiss.ptn_yearage, 0), " & _
                   "    0, DECODE (NVL (ipadmiss.ptn_monthage, 0), 0, TO_CHAR (ipadmiss.ptn_dayage) || ' D',  " & _
                   "       TO_CHAR (ipadmiss.ptn_monthage) || ' M'   ),   TO_CHAR (ipadmiss.ptn_yearage) || ' Y'  ) age, " & _
                   "        DECODE (ipadmiss.ptc_sex, 'M', 'M', 'F') ptc_sex, ipadmiss.sa_code, " & _
                   "        INITCAP (ipadmiss.ptc_loadd1) add1, INITCAP (ipadmiss.ptc_loadd2) add2, " & _
                   "        INITCAP (ipadmiss.ptc_loadd3) add3, INITCAP (ipadmiss.ptc_loadd4) add4,ipadmiss.do_code,ipadmiss.bd_code , initcap(currancy) currancy,DOCTOR.DOC_NAME,DOCTOR.DO_CODE,BED.BDC_NO,DEPARTMENT.DPC_DESC,nurstation.NSC_DESC " & _
                   "     FROM ipadvance,PATIENT,SALUTATION, users,ipadmiss,hospital,doctor,bed,department,speciality,nurstation " & _
                    "    WHERE ipadmiss.PT_NO = patient.pt_no and " & _
                   "      IPADVANCE.us_code = users.us_code and " & _
                   "      IPADVANCE.ARC_CANCEL is null and " & _
                   "      IPADVANCE.IP_NO = ipadmiss.IP_NO and hospital.HO_CODE(+) = ipadmiss.IPC_MHCODE and " & _
                   "      IPADVANCE.AR_SLNO = ? and " & _
                   "      salutation.sa_code = patient.sa_code  and " & _
                   "      IPADMISS.DO_CODE=DOCTOR.DO_CODE and   " & _
                   " ipadmiss.bd_code=BED.BD_CODE(+) and " & _
                   " SPECIALITY.SP_CODE (+)=DOCTOR.SP_CODE   and " & _
                   " DEPARTMENT.DP_CODE(+) =SPECIALITY.DP_CODE and " & _
                   "        nvl(ipadvance.arn_card,0) > 0       " & _
                   "   AND  bed.NS_CODE = nurstation.NS_CODE(+) " & _
                   "    union all  " & _
                   "        SELECT distinct  'Bank Transfer' ,ipadmiss.PT_NO ,  ipadvance.ARN_AMOUNT ,  nvl(ipadvance.arn_neft,0)total, " & _
                   "            ipadvance.AR_no,  to_char(IPADVANCE.ARD_DATE,'dd/mm/YYYY') ARD_DATE, " & _
                   "          ipadvance.AR_SLNO,  ipadvance.ARC_CANCEL , ipadvance.US_CODE ,  ARC_NEFTREFNO,to_char(ard_neftdate,'dd/mm/YYYY') ard_neftdate,''ARC_CARDNAME, " & _
                   "         ipadvance.ARC_DESCRIPTION , PATIENT.PTC_PTNAME , " & _
                   "          PATIENT.SA_CODE ,SALUTATION.SAC_ALIAS, " & _
                   "             users.USC_ALIAS,   " & _
                   "        initcap(SAC_ALIAS||' '|| ipadmiss.PTC_PTNAME) PTC_NAME, " & _
                   "       ipadmiss.IP_NO ,  " & _
                   "       to_char(ipadmiss.IPD_DATE,'dd/mm/YYYY hh:mi:ss AM') IPD_DATE, DECODE (NVL (ipadmiss.ptn_yearage, 0), 0, DECODE (NVL (ipadmiss.ptn_monthage, 0), 0, TO_CHAR (ipadmiss.ptn_dayage) || ' D', " & _
                   "                             TO_CHAR (ipadmiss.ptn_monthage) || ' M' ), TO_CHAR (ipadmiss.ptn_yearage) || ' Y'  ) age, " & _
                   "        DECODE (ipadmiss.ptc_sex, 'M', 'M', 'F') ptc_sex, ipadmiss.sa_code, " & _
                   "        INITCAP (ipadmiss.ptc_loadd1) add1, INITCAP (ipadmiss.ptc_loadd2) add2, " & _
                   "        INITCAP (ipadmiss.ptc_loadd3) add3, INITCAP (ipadmiss.ptc_loadd4) add4,ipadmiss.do_code,ipadmiss.bd_code, initcap(currancy) currancy,DOCTOR.DOC_NAME,DOCTOR.DO_CODE,BED.BDC_NO,DEPARTMENT.DPC_DESC,nurstation.NSC_DESC " & _
                   "     FROM ipadvance,PATIENT,SALUTATION, users,ipadmiss,hospital,doctor,bed,department,speciality,nurstation " & _
                    "    WHERE ipadmiss.PT_NO = patient.pt_no and " & _
                   "      IPADVANCE.us_code = users.us_code and " & _
                   "      IPADVANCE.ARC_CANCEL is null and " & _
                   "      IPADVANCE.IP_NO = ipadmiss.IP_NO and hospital.HO_CODE(+) = ipadmiss.IPC_MHCODE and " & _
                   "      IPADVANCE.AR_SLNO = ? and " & _
                   "      salutation.sa_code = patient.sa_code  and " & _
                   "IPADMISS.DO_CODE=DOCTOR.DO_CODE and   " & _
                   " ipadmiss.bd_code=BED.BD_CODE(+) and " & _
                   " SPECIALITY.SP_CODE (+)=DOCTOR.SP_CODE   and " & _
                   " DEPARTMENT.DP_CODE(+) =SPECIALITY.DP_CODE and " & _
                   "        nvl(ipadvance.arn_neft,0) > 0  " & _
                   "   AND  bed.NS_CODE = nurstation.NS_CODE(+) "

            ' Each of the four SELECT branches has one AR_SLNO "?" marker, so the same serial
            ' number is bound four times, positionally, once per branch in order.
            cmdRead.Parameters.AddWithValue("ARSLNO1", If(arSlno, String.Empty))
            cmdRead.Parameters.AddWithValue("ARSLNO2", If(arSlno, String.Empty))
            cmdRead.Parameters.AddWithValue("ARSLNO3", If(arSlno, String.Empty))
            cmdRead.Parameters.AddWithValue("ARSLNO4", If(arSlno, String.Empty))

            cmdRead.CommandText = sSql
            ' DataTable.Load takes its columns from the reader, so the column names seen by
            ' callers are the first branch's aliases described above.
            Using reader As OleDbDataReader = cmdRead.ExecuteReader()
                dtMst.Load(reader)
            End Using
            Return dtMst
        Catch ex As Exception
            ' The log line reads the request URL from HttpContext.Current, so this logging path
            ' expects to run inside a web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdRead.Dispose()
            conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the advance activity for one admission, newest first. It lists each uncancelled
    ''' advance as an 'Advance' row and each uncancelled refund receipt raised against those
    ''' advances as a 'Refund' row. Both kinds share the columns ind, ArdDate, AdvNo, AdvAmnt and
    ''' refNo.
    ''' </summary>
    Public Function GetAdvanceHistory(ByVal IpNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdRead As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sSql As String = ""
        Dim dtMst As New DataTable

        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            cmdRead.Connection = conn

            ' The outer SELECT names only the five output columns, which drops SortDate after the
            ' inner union has used it for ordering.
            sSql += " select ind,ArdDate,AdvNo,AdvAmnt,refNo from( "
            sSql += "  SELECT 'Advance' ind ,  "
            ' ArdDate is formatted text, which would sort wrongly, for example "02/01" before
            ' "15/12". The raw date is therefore carried alongside as SortDate, and that column
            ' drives the ORDER BY.
            sSql += "             to_char(IPADVANCE.ARD_DATE,'dd/mm/YYYY hh:mi:ss AM') ArdDate, IPADVANCE.ARD_DATE SortDate,    "
            sSql += "         IPADVANCE.AR_NO AdvNo,    "
            sSql += "         IPADVANCE.ARN_AMOUNT AdvAmnt , ipadvance.arc_ref refNo "
            sSql += "    FROM IPADVANCE   "
            sSql += "   WHERE ( IPADVANCE.IP_NO = ? ) AND   "
            sSql += "         ( IPADVANCE.ARC_CANCEL is null )     "
            sSql += "union all  "
            sSql += "  SELECT 'Refund' ind ,  "
            sSql += "            to_char(ipreceipt.irD_DATE,'dd/mm/YYYY hh:mi:ss AM') ArdDate, ipreceipt.irD_DATE SortDate,    "
            sSql += "         ipreceipt.ir_NO AdvNo,    "
            ' The refund amount is the sum of the balance, cheque and card refund parts, for
            ' example 500 + 0 + 200 = 700. No NVL is applied, so a null in any of the three makes
            ' AdvAmnt null for that row.
            sSql += "         ipreceipt.irn_balance + ipreceipt.IRN_REFCHEQ  + ipreceipt.irn_refcard AdvAmnt, '' refNo   "
            sSql += "    FROM ipreceipt, IPADVANCE   "
            ' A refund is linked to an advance when its DMC_SLNO equals the advance's AR_SLNO and
            ' DMC_TYPE is 'A'. Both the receipt and the advance it points to must be uncancelled
            ' for the refund to appear.
            sSql += "   WHERE ipreceipt.dmc_slno = ipadvance.ar_slno and  "
            sSql += "            ipreceipt.irc_cancel is null and "
            sSql += "            ipreceipt.dmc_type = 'A' and  "
            sSql += "            ( IPADVANCE.IP_NO = ? ) AND   "
            sSql += "         ( IPADVANCE.ARC_CANCEL is null ) "
            ' Rows with the same timestamp are ordered by their advance or receipt number,
            ' ascending.
            sSql += " ) order by SortDate desc, AdvNo"
            ' There are two positional markers, one in each union branch, and both take the same
            ' IpNo.
            cmdRead.Parameters.AddWithValue("IPNO1", If(IpNo, String.Empty))
            cmdRead.Parameters.AddWithValue("IPNO2", If(IpNo, String.Empty))
            cmdRead.CommandText = sSql
            Using reader As OleDbDataReader = cmdRead.ExecuteReader()
                dtMst.Load(reader)
            End Using
            Return dtMst
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdRead.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists patients who have an IPADMISS row with a null IPC_STATUS and a null DMC_SLNO. For each
    ''' one it returns demographics, addresses, contact details and looked-up descriptions for
    ''' salutation, region, religion, marital status, occupation, relation, blood group,
    ''' organisation and last-visited doctor. An optional filter is appended verbatim. A patient
    ''' with more than one qualifying admission row appears once per row.
    ''' </summary>
    Public Function GetPatientListFD(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtMst As New DataTable
        Dim conn As New OleDbConnection
        Dim cmdRead As New OleDbCommand
        Dim sSql As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            cmdRead.Connection = conn

            ' Column aliases such as PT_MH_CODE, SalutationCode and PtAge are the names callers
            ' read from the returned table.
            sSql = " SELECT E.HO_CODE PT_MH_CODE,A.SA_CODE SalutationCode, B.SAC_ALIAS Salutation,"
            ' PtAge joins only the non-zero parts. For example, 34 years, 0 months and 5 days
            ' gives "34Y 5D ", with a trailing space. The address columns add ", " only after a
            ' non-null part, so PRADD1 'A', PRADD3 null and PRADD4 'C' give "A, C". PtLocalAddress
            ' is built from PRADD1, PRADD3 and PRADD4 only. PTC_ACTIVE is always the constant 'Y',
            ' and unknown sex codes map to 'Other'.
            sSql += "A.MIDDLENAME PtMiddleName, A.LASTNAME PtLastName , A.PT_NO PT_NO, A.PTD_DATE PTD_DATE, B.SAC_ALIAS PTC_TITLE, " & _
               " A.PTC_PTNAME PTC_PTNAME, A.PTC_TYPE, " & _
                " decode(A.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX, TO_CHAR( A.PTD_DOB,'dd-mm-yyyy') PTD_DOB, nvl(A.PTN_DAYAGE,0) PTN_DAYAGE, " & _
               "  " & _
                  "  decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ') as PtAge," & _
               "nvl(A.PTN_MONTHAGE,0) PTN_MONTHAGE, nvl(A.PTN_YEARAGE,0) PTN_YEARAGE, A.PTC_SERVNO PTC_SERVNO, A.PTC_LOADD1 PTC_LOADD1, " & _
               " A.PTC_LOADD2 PTC_LOADD2, A.PTC_LOADD3 PTC_LOADD3, A.PTC_LOADD4 PTC_LOADD4, A.PTC_LOPIN PTC_LOPIN,  " & _
               " A.PTC_PRADD1 PTC_PRADD1, " & _
               " A.PTC_PRADD2  PTC_PRADD2, " & _
               " A.PTC_PRADD3 PTC_PRADD3, " & _
               " A.PTC_PRADD4 PTC_PRADD4, " & _
               " A.PTC_PRPIN PRPIN, " & _
               " A.PTC_PRADD1 || decode(A.PTC_PRADD1,null,'',', ') || A.PTC_PRADD3 ||decode(A.PTC_PRADD3,null,'',', ')|| A.PTC_PRADD4 PtLocalAddress, " & _
               " A.PTC_LOADD1 || decode(A.PTC_LOADD1,null,'',', ') || A.PTC_LOADD2 ||decode(A.PTC_LOADD2,null,'',', ')|| A.PTC_LOADD3 ||decode(A.PTC_LOADD3,null,'',', ')|| A.PTC_LOADD4 PtAddress, " & _
               " A.PTC_FAX FAX, A.NC_CODE NATIONALCODE,A.OR_CODE ORGANISATIONCODE,A.PTC_MHCODE, " & _
               " A.PTC_PRPHONE PRPHONE, A.RL_CODE RELIGIONCODE,A.RG_CODE REGIONCODE, " & _
               " A.PTC_BLOODGROUP BLOODGROUPCODE,L.BGC_ALIAS BLOODGROUP,A. PTC_FOREIGNER FOREIGNER ,A.CT_CODE CT_CODE," & _
               " A.PTC_LOPHONE PTC_LOPHONE, A.PTC_MOBILE PTC_MOBILE, A.PTC_EMAIL PTC_EMAIL, C.RGC_DESC REGION, " & _
               " D.RLC_DESC RELIGION, A.PTD_RENW PTD_RENW, A.PTD_OLDRNW PTD_OLDRNW, F.USC_NAME UserName, " & _
               " A.PTD_EDDATE PTD_EDDATE, A.PTC_INSURANCE PTC_INSURANCE, A.PTC_INSURANCECOMPANY PTC_INSURANCECOMPANY, " & _
               " A.PTC_FOREIGNER PTC_FOREIGNER, A.PTC_NATIONALITY PTC_NATIONALITY, A.PTC_LANGUAGE PTC_LANGUAGE, " & _
               " A.PTC_ALERT PTC_ALERT, A.PTC_ALERTREM PTC_ALERTREM, A.PTC_CIVILCARDNO PTC_CIVILCARDNO, " & _
               " 'Y' PTC_ACTIVE, G. MSC_DESC MARRITALSTATUS,A.MS_CODE MaritalCode,A.PTC_PATIENTIMAGENAME PatientPhoto, " &
               "H.IS_DESC SourceOfInformation,A.IS_CODE SOURCEINFOCODE, I.OCC_DESC Occupation,A.OC_CODE OccupationCode, A.ptc_relation NextOfKin, A.RE_CODE RELATIONCODE," & _
               " K.REC_DESC KinRelation, " & _
               "   DECODE (J.DOC_NAME, NULL, '', 'Dr. ' || J.DOC_NAME) LastVisitedDoctor,   " & _
               " NVL(A.Ptc_alert,'N') PtAlert, NVL(A.ptc_alertrem, '') PtAlertRemarks,O.ORC_DESC ORGANISATION, A.PTC_EMPID EmployeeID,A.PTC_GUARDIAN as Guardian "

            ' The table aliases A to L, O and P are the names a caller's filter text has to use,
            ' for example P.IP_NO or A.PT_NO.
            sSql += "FROM PATIENT A, SALUTATION B,REGION C,RELIGION D,HOSPITAL E,USERS F,MSTATUS G ,introductionsource H, occupation I, doctor J, relation K ,BLOODGROUP L,ORGANISATION O,ipadmiss p "
            sSql += "Where   "
            ' Every lookup join is an outer join (+), so a patient with a missing or unmatched
            ' code is still returned with null descriptions.
            sSql += "A.SA_CODE=B.SA_CODE(+)  "
            sSql += "and A.RG_CODE=C.RG_CODE(+)  "
            sSql += "and A.RL_CODE=D.RL_CODE(+)   "
            sSql += "and A.US_CODE=F.US_CODE(+)  "
            sSql += "and A.MS_CODE=G.MS_CODE(+)   "
            sSql += "and A.IS_CODE=H.IS_CODE(+)   "
            sSql += "and A.OC_CODE=I.OC_CODE(+)  "
            sSql += " and A.RE_CODE = K.RE_CODE(+)  "
            sSql += " and A.PTC_LADOCODE = J.DO_CODE(+) "
            sSql += " and A.BG_CODE = L.BG_CODE(+) "
            sSql += " and A.OR_CODE = O.OR_CODE(+) "
            sSql += " and E.HO_CODE(+) = A.PTC_MHCODE "
            ' The join to IPADMISS is an inner join. Patients with no admission row, or only rows
            ' that have a status or a DMC_SLNO set, are excluded.
            sSql += "  AND P.PT_NO=A.PT_NO "
            sSql += "     AND (P.IPC_STATUS IS NULL) "
            sSql += "     AND P.DMC_SLNO IS NULL "

            ' The filter must be a bare condition without a leading AND, because "AND " is
            ' prefixed here. A Nothing argument fails at Trim inside the Try block, so the method
            ' returns Nothing.
            If sFilterConditions.Trim().Length > 0 Then
                sSql += "AND " & sFilterConditions.Trim()
            End If
            cmdRead.CommandText = sSql
            Using ds As OleDbDataReader = cmdRead.ExecuteReader
                dtMst.Load(ds)
            End Using
            ' The explicit Close only runs on success, and Dispose in Finally also closes the
            ' connection on the error path.
            conn.Close()
            Return dtMst

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdRead.Dispose()
            conn.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns the admission's reason code (admnreason) and that reason's required minimum advance
    ''' (MinAmnt), with a null RSN_ADVANCE reported as 0. The join to ADMNREASON is an inner join,
    ''' so an admission with no reason code, or a code missing from ADMNREASON, yields an empty
    ''' table rather than a zero amount.
    ''' </summary>
    Public Function GetAdvanceAmountLimit(ByVal IpNo As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim cmdRead As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sSql As String = ""
        Dim dtMst As New DataTable

        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            cmdRead.Connection = conn
            sSql = "Select IPADMISS.RS_CODE admnreason,NVL(RSN_ADVANCE,0) MinAmnt from IPADMISS,ADMNREASON WHERE IP_NO=? and ADMNREASON.RS_CODE=ipadmiss.RS_CODE"
            ' This is the single positional marker for IP_NO. A Nothing IpNo is sent as an empty
            ' string, which would normally match no admission and return an empty table.
            cmdRead.Parameters.AddWithValue("IPNO", If(IpNo, String.Empty))
            cmdRead.CommandText = sSql
            Using reader As OleDbDataReader = cmdRead.ExecuteReader()
                dtMst.Load(reader)
            End Using
            Return dtMst

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdRead.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
