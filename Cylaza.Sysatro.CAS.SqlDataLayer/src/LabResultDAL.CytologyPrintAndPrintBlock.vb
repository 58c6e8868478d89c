' Reads lab-result data for cytology report printing and for print blocking from an Oracle
' database over OLE DB, and returns each result as a DataTable. Each method opens its own
' connection from AppSettings and builds SQL text with positional ? placeholders. It binds values
' in the order the marks appear and loads the reader into a new table. The cytology methods fetch
' a report's findings with group and sub-test descriptions, or resolve one test's product group.
' The block method lists unprinted, entered results for the session's lab outlet, together with
' any active print block. Any exception, including a failed argument check, is logged with the
' request URL and yields Nothing, so callers must test for Nothing and must run inside an ASP.NET
' request.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.LabResult
Imports System.Data.OleDb
Imports System.Web

Partial Public Class LabResultDAL


#Region "Get"

#Region "Cytology"
    ''' <summary>
    ''' Returns the cytology findings for the given bill, sub-test and count lists, joined to the
    ''' technician who did the work and to the test result's checked and printed flags and lab
    ''' technician code.
    ''' </summary>
    Public Function GetCytologyResultPrintingDetails(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As DataTable
        Dim oUser As New DataTable
        Dim Appinfo As New AppSettings
        Dim StrSql As String = ""
        Dim SqlParam As String = ""

        Dim OleDbCmd As New OleDbCommand
        Dim OleDbConn As New OleDbConnection

        Try
            ' Len of Nothing is 0, so a Nothing argument is rejected too. The throw is caught
            ' below, logged, and the method returns Nothing.
            If Len(BillBookNo) <= 0 Or Len(BillNo) <= 0 Or Len(Test) <= 0 Then
                Throw New Exception("Unable to filter saved information")
            End If

            OleDbConn.ConnectionString = Appinfo.GetConnectionString
            OleDbConn.Open()
            sClinicalUser = Appinfo.GetClinicalUser

            OleDbCmd.Connection = OleDbConn

            StrSql = "SELECT R.TSC_CHECKED, R.TSC_PRINTED, CYTOLOGY.CYC_SLNO ,   "
            StrSql += "CYTOLOGY.OU_CODE ,   "
            StrSql += "CYTOLOGY.CYD_DATE  ,  "
            StrSql += "CYTOLOGY.PD_CODE ,  "
            StrSql += "CYTOLOGY.BMC_SLNO ,   "
            ' nvl turns a null clinical note, specimen or recommendation into a single space, so
            ' these three columns never arrive as DBNull.
            StrSql += "nvl(CYTOLOGY.CYC_CLINICAL,' ') CYC_CLINICAL,  "
            StrSql += "nvl(CYTOLOGY.CYC_SPECIMEN,' ') CYC_SPECIMEN,  "
            StrSql += "CYTOLOGY.CYC_SPC_ADEQUACY_SAT,  "
            StrSql += "CYTOLOGY.CYC_SPC_ADEQUACY_UNSAT,  "
            StrSql += "CYTOLOGY.CYC_EPITH_CELL_ABNORMAL,  "
            StrSql += "CYTOLOGY.CYC_ASC  ,  "
            StrSql += "CYTOLOGY.CYC_ASC_US ,  "
            StrSql += "CYTOLOGY.CYC_ASC_H  ,  "
            StrSql += "CYTOLOGY.CYC_LSIL ,  "
            StrSql += "CYTOLOGY.CYC_LSIL_CINI,  "
            StrSql += "CYTOLOGY.CYC_HSIL  ,   "
            StrSql += "CYTOLOGY.CYC_HSIL_ENCOMPASS,  "
            StrSql += "CYTOLOGY.CYC_HSIL_INVASION,  "
            StrSql += "CYTOLOGY.CYC_CARCINOMA ,   "
            StrSql += "CYTOLOGY.CYC_NOS,  "
            StrSql += "CYTOLOGY.CYC_NOS_ENDOCERVICAL  ,  "
            StrSql += "CYTOLOGY.CYC_NOS_ENDOMETRIAL  ,  "
            StrSql += "CYTOLOGY.CYC_NOS_GLANDULAR  ,  "
            StrSql += "CYTOLOGY.CYC_NEOPLAST,  "
            StrSql += "CYTOLOGY.CYC_NEOPLAST_CERVICAL  ,  "
            StrSql += "CYTOLOGY.CYC_NEOPLAST_GLANDULAR ,  "
            StrSql += "CYTOLOGY.CYC_AIS,   "
            StrSql += "CYTOLOGY.CYC_ADENO_CARCI ,  "
            StrSql += "CYTOLOGY.CYC_ADENO_CARCI_CERVICAL ,  "
            StrSql += "CYTOLOGY.CYC_ADENO_CARCI_METRIAL ,  "
            StrSql += "CYTOLOGY.CYC_ADENO_CARCI_OTHER  ,  "
            StrSql += "CYTOLOGY.CYC_NEOPLASM,  "
            StrSql += "CYTOLOGY.CYC_CAT_DIAGNOSIS,  "
            StrSql += "nvl(CYTOLOGY.CYC_RECOMMEND,' ') CYC_RECOMMEND,  "
            StrSql += "CYTOLOGY.CYC_DONE,  "
            StrSql += "CYTOLOGY.US_CODE ,  "
            StrSql += "CYTOLOGY.CYC_CAT_DIAGNOSIS_ECA,  "
            StrSql += "CYTOLOGY.CYC_CAT_DIAGNOSIS_OTHER,  "
            StrSql += "CYTOLOGY.CYC_SPC_ADEQUACY_CSMEAR,  "
            StrSql += "CYTOLOGY.CYC_SPC_ADEQUACY_LBSMEAR,  "
            StrSql += "CYTOLOGY.CYC_REACTIVE  ,   "
            StrSql += "CYTOLOGY.CYC_INFLAMATION   ,  "
            StrSql += "CYTOLOGY.CYC_RADIATION      ,  "
            StrSql += "CYTOLOGY.CYC_IUCD      ,  "
            StrSql += "CYTOLOGY.CYC_ATROPHY      ,  "
            StrSql += "CYTOLOGY.CYC_HYSTERECTOMY ,  "
            StrSql += "CYTOLOGY.CYC_ORG_TRICHOMONAS     ,   "
            StrSql += "CYTOLOGY.CYC_ORG_CANDIDA     ,  "
            StrSql += "CYTOLOGY.CYC_ORG_ACTINOMYCES     ,  "
            StrSql += "CYTOLOGY.CYC_ORG_FLORA     ,  "
            StrSql += "CYTOLOGY.CYC_ORG_HERPES      ,  "
            StrSql += "CYTOLOGY.CYC_INTRAEPITH  ,  "
            StrSql += "CYTOLOGY.bmc_cnt ,  "
            StrSql += "LABTECHNICIAN.LTC_DESC  , "

            ' Each scalar subquery must match at most one row, or Oracle raises and the method
            ' returns Nothing. No match gives a null description.
            StrSql += "(SELECT nvl(PROGROUP.PGC_DESC,'')  PGC_DESC   "
            StrSql += "FROM progroup   "
            StrSql += "WHERE PROGROUP.PG_CODE = R.PG_CODE)   "
            StrSql += "PGC_DESC,   "

            StrSql += "(SELECT nvl(PRODESCRIPTION.PDC_DESC,'')  PDC_DESC  "
            StrSql += "FROM prodescription   "
            StrSql += "WHERE PRODESCRIPTION.PD_CODE = R.TSC_PDCODESUB   "
            StrSql += "AND PRODESCRIPTION.PG_CODE = R.PG_CODE)   "
            StrSql += "PDC_DESC, R.LT_CODE    "

            ' These are inner joins. A cytology row appears only if CYC_DONE names a LABTECHNICIAN
            ' row and a testresult row matches its bill, count and sub-test code.
            StrSql += "from CYTOLOGY, LABTECHNICIAN, testresult R where  "
            StrSql += "LABTECHNICIAN.LT_CODE=CYTOLOGY.CYC_DONE and  "
            StrSql += "R.BMC_SLNO = CYTOLOGY.BMC_SLNO and "
            StrSql += "R.BMC_CNT =  CYTOLOGY.BMC_CNT and  "
            StrSql += "R.TSC_PDCODESUB =  CYTOLOGY.PD_CODE and "
            ' BillBookNo binds as one value inside the IN form. Parameters bind by position, so
            ' BMC_SLNO must be added before the two lists that follow.
            StrSql += "( CYTOLOGY.bmc_slno in ( ?)) and  "
            OleDbCmd.Parameters.AddWithValue("BMC_SLNO", BillBookNo)
            ' AddInListParameters receives the command and returns the placeholder text placed
            ' inside IN (...). It is called while the text is built, so any parameters it adds
            ' follow BMC_SLNO and precede the BMC_CNT ones, matching the order of the ? marks.
            StrSql += "( CYTOLOGY.pd_code in ( " & AddInListParameters(OleDbCmd, "PD_CODE", Test) & "))  and "
            StrSql += "( CYTOLOGY.bmc_cnt in (" & AddInListParameters(OleDbCmd, "BMC_CNT", BillNo) & ")) "


            OleDbCmd.CommandText = StrSql

            ' Load consumes the whole reader, and Using closes the reader before the connection is
            ' closed.
            Using objrdr As OleDbDataReader = OleDbCmd.ExecuteReader
                oUser.Load(objrdr)
            End Using
            OleDbConn.Close()
            Return oUser
        Catch ex As Exception
            ' This log line reads HttpContext.Current.Request. Without a current request it raises
            ' inside the Catch, and that exception reaches the caller after Finally runs.
            Appinfo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally disposes both objects even when an error skipped the Close above.
            OleDbCmd.Dispose()
            OleDbConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the product group code and its description for one test result, identified by bill,
    ''' count, main test code and sub-test code.
    ''' </summary>
    Public Function GetPROGROUPcodeName(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String, ByVal mainPro As String) As DataTable
        Dim oUser As New DataTable
        Dim Appinfo As New AppSettings
        Dim StrSql As String = ""
        Dim SqlParam As String = ""

        Dim OleDbCmd As New OleDbCommand
        Dim OleDbConn As New OleDbConnection

        Try
            ' All four arguments are required. An empty or Nothing value is logged and yields
            ' Nothing, without querying.
            If Len(BillBookNo) <= 0 Or Len(BillNo) <= 0 Or Len(Test) <= 0 Or Len(mainPro) <= 0 Then
                Throw New Exception("Unable to filter information")
            End If

            OleDbConn.ConnectionString = Appinfo.GetConnectionString
            OleDbConn.Open()
            sClinicalUser = Appinfo.GetClinicalUser

            OleDbCmd.Connection = OleDbConn

            StrSql = "SELECT TESTRESULT.PG_CODE, "
            ' The description subquery must find at most one PROGROUP row, or the whole query
            ' fails and Nothing is returned.
            StrSql += "(SELECT PGC_DESC FROM PROGROUP WHERE PROGROUP.PG_CODE=testresult.PG_CODE)  PGC_DESC "
            StrSql += "FROM testresult "
            StrSql += "WHERE BMC_SLNO = ? "
            StrSql += "AND BMC_CNT = ? "
            StrSql += "AND PD_CODE = ? "
            StrSql += "AND TSC_PDCODESUB = ?  "
            ' Argument names differ from the columns. In ? order, BillBookNo binds to BMC_SLNO,
            ' BillNo to BMC_CNT, mainPro to PD_CODE and Test to TSC_PDCODESUB.
            OleDbCmd.Parameters.AddWithValue("BMC_SLNO", BillBookNo)
            OleDbCmd.Parameters.AddWithValue("BMC_CNT", BillNo)
            OleDbCmd.Parameters.AddWithValue("PD_CODE", mainPro)
            OleDbCmd.Parameters.AddWithValue("TSC_PDCODESUB", Test)

            OleDbCmd.CommandText = StrSql

            Using objrdr As OleDbDataReader = OleDbCmd.ExecuteReader
                oUser.Load(objrdr)
            End Using
            OleDbConn.Close()
            Return oUser
        Catch ex As Exception
            Appinfo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCmd.Dispose()
            OleDbConn.Dispose()
        End Try
    End Function
#End Region
#Region "Block Unblock"
    ''' <summary>
    ''' Lists entered but unprinted test results in the session's lab outlet, oldest bill first.
    ''' Each row carries the reason, user, date and unblock reason of any active print block, so a
    ''' screen can block or unblock printing.
    ''' </summary>
    Public Function GetPrintBlockUnblock(ByVal Filter As String, ByVal Clinic As String, ByVal BillNo As String, ByVal Pt_Type As String, ByVal pt_no As String, Optional ByVal serviceno As String = "") As DataTable
        Dim oUser As New DataTable
        Dim Appinfo As New AppSettings
        Dim StrSql As String = ""
        Dim SqlParam As String = ""

        Dim OleDbCmd As New OleDbCommand
        Dim OleDbConn As New OleDbConnection

        ' No arguments are checked up front. A Nothing Filter, BillNo, pt_no or serviceno raises
        ' at Trim and yields Nothing. Pt_Type is only trimmed when BillNo is given.
        Try
            OleDbConn.ConnectionString = Appinfo.GetConnectionString
            OleDbConn.Open()
            sClinicalUser = Appinfo.GetClinicalUser

            OleDbCmd.Connection = OleDbConn

            StrSql = "  SELECT smc_slno, "
            StrSql += "         b.bm_no, "
            StrSql += "         b.bmd_date, "
            StrSql += "         a.pt_no, "
            ' With alias MR and name ABC DEF, initcap gives "Mr . Abc Def". A missing alias leaves
            ' ". Abc Def" after TRIM.
            StrSql += "         TRIM (initcap(SALUTATION.SAC_ALIAS ||' . '|| b.ptc_name)) ptc_name, "
            StrSql += "         a.ip_no, "
            StrSql += "         c.pdc_desc, "
            StrSql += "         a.bmc_slno, "
            StrSql += "         a.bmc_cnt, "
            StrSql += "         a.pd_code, "
            StrSql += "         a.tsc_pdcodesub, "
            StrSql += "         a.TSC_PRINTED, "
            StrSql += "         b.sa_code, "
            ' These five subqueries each read the RESULTPRINTBLOCK row with status 'Y' for this
            ' bill, count and sub-test. No active block gives nulls. More than one active block
            ' makes Oracle raise, and the method returns Nothing.
            StrSql += "         (SELECT RBC_REASON "
            StrSql += "            FROM RESULTPRINTBLOCK "
            StrSql += "           WHERE     RESULTPRINTBLOCK.BMC_SLNO = A.BMC_SLNO "
            StrSql += "                 AND RESULTPRINTBLOCK.BMC_CNT = A.BMC_CNT "
            StrSql += "                 AND RESULTPRINTBLOCK.tsc_pdcodesub = a.tsc_pdcodesub "
            StrSql += "                 AND RESULTPRINTBLOCK.RBC_STATUS = 'Y') "
            StrSql += "            RBC_REASON, "
            StrSql += "         (SELECT RBC_BLOCKUSCODE "
            StrSql += "            FROM RESULTPRINTBLOCK "
            StrSql += "           WHERE     RESULTPRINTBLOCK.BMC_SLNO = A.BMC_SLNO "
            StrSql += "                 AND RESULTPRINTBLOCK.BMC_CNT = A.BMC_CNT "
            StrSql += "                 AND RESULTPRINTBLOCK.tsc_pdcodesub = a.tsc_pdcodesub "
            StrSql += "                 AND RESULTPRINTBLOCK.RBC_STATUS = 'Y') "
            StrSql += "            RBC_BLOCKUSCODE, "
            ' BlockUser is also null when the blocking user code has no users row, because the
            ' subquery joins the two tables.
            StrSql += "         (SELECT USC_NAME "
            StrSql += "            FROM RESULTPRINTBLOCK, users "
            StrSql += "           WHERE     RESULTPRINTBLOCK.BMC_SLNO = A.BMC_SLNO "
            StrSql += "                 AND us_code = RESULTPRINTBLOCK.RBC_BLOCKUSCODE "
            StrSql += "                 AND RESULTPRINTBLOCK.BMC_CNT = A.BMC_CNT "
            StrSql += "                 AND RESULTPRINTBLOCK.tsc_pdcodesub = a.tsc_pdcodesub "
            StrSql += "                 AND RESULTPRINTBLOCK.RBC_STATUS = 'Y') "
            StrSql += "            BlockUser, "
            StrSql += "         (SELECT RBD_BLOCKDATE "
            StrSql += "            FROM RESULTPRINTBLOCK "
            StrSql += "           WHERE     RESULTPRINTBLOCK.BMC_SLNO = A.BMC_SLNO "
            StrSql += "                 AND RESULTPRINTBLOCK.BMC_CNT = A.BMC_CNT "
            StrSql += "                 AND RESULTPRINTBLOCK.tsc_pdcodesub = a.tsc_pdcodesub "
            StrSql += "                 AND RESULTPRINTBLOCK.RBC_STATUS = 'Y') "
            StrSql += "            RBD_BLOCKDATE, "

            StrSql += "         (SELECT RBC_UNBLOCKREASON "
            StrSql += "            FROM RESULTPRINTBLOCK "
            StrSql += "           WHERE     RESULTPRINTBLOCK.BMC_SLNO = A.BMC_SLNO "
            StrSql += "                 AND RESULTPRINTBLOCK.BMC_CNT = A.BMC_CNT "
            StrSql += "                 AND RESULTPRINTBLOCK.tsc_pdcodesub = a.tsc_pdcodesub "
            StrSql += "                 AND RESULTPRINTBLOCK.RBC_STATUS = 'Y') "
            StrSql += "            RBC_UNBLOCKREASON, "


            StrSql += "         (SELECT pdc_desc "
            StrSql += "            FROM prodescription "
            StrSql += "           WHERE pd_code = a.pd_code) "
            StrSql += "            MainTest "
            StrSql += "    FROM testresult a, billmast b, prodescription c , SALUTATION "
            ' The (+) outer join keeps bills whose SA_CODE has no SALUTATION row, so they still
            ' appear.
            StrSql += "   WHERE     a.bmc_slno = b.bmc_slno and  b.SA_CODE = SALUTATION.SA_CODE(+) "

            StrSql += "        AND a.tsc_pdcodesub = c.pd_code"
            ' <> 'Y' also excludes rows whose TSC_PRINTED is null, since a comparison with null is
            ' never true.
            StrSql += "        AND a.TSC_PRINTED <> 'Y'"
            StrSql += "        AND a.TSC_ENTERED in ('Y','J')"

            StrSql += "        AND a.LABOUTLET =  ?"
            ' CStr(Nothing) & "" binds an empty string when LbCode is missing, so this line does
            ' not raise. The Session object itself must exist.
            OleDbCmd.Parameters.AddWithValue("LABOUTLET", CStr(HttpContext.Current.Session("LbCode")) & "")

            ' Filter is appended verbatim after trimming and adds no parameters. It must be a
            ' complete condition beginning with AND, and any ? inside it would take the next
            ' binding in order.
            If Filter.Trim.Length > 0 Then StrSql += Filter.Trim
            ' A bill number narrows the list to one bill serial. Among checked, undelivered
            ' results of this outlet with that BM_NO, only the most recent bill by date is kept.
            If BillNo.Trim.Length > 0 Then
                StrSql += "        AND b.bmc_slno in ("
                StrSql += "                   SELECT  BMC_SLNO "
                StrSql += "     FROM (  SELECT BILLMAST.BMC_CACR, BILLMAST.BMC_SLNO, BILLMAST.PTC_NAME"
                StrSql += "               FROM BILLMAST, TESTRESULT"
                StrSql += "              WHERE     BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO"
                StrSql += "                    AND BILLMAST.BM_NO = ?"
                OleDbCmd.Parameters.AddWithValue("BM_NO", BillNo.Trim)
                StrSql += "                    AND TESTRESULT.LABOUTLET = ?"
                OleDbCmd.Parameters.AddWithValue("LABOUTLET2", CStr(HttpContext.Current.Session("LbCode")) & "")
                StrSql += "                    AND TESTRESULT.TSC_CHECKED = 'Y'"
                StrSql += "                    AND NVL (TESTRESULT.TSC_DELIVERED, 'N') = 'N'"
                ' Pt_Type only narrows the bill-number lookup. It is ignored when BillNo is empty.
                If Pt_Type.Trim.Length > 0 Then
                    StrSql += "                    AND BILLMAST.BMC_CACR=? "
                    OleDbCmd.Parameters.AddWithValue("BMC_CACR", Pt_Type.Trim)
                End If
                ' ROWNUM is applied outside the ordered inline view, so it keeps the newest row
                ' after sorting. Inside the view, it would limit rows before the sort.
                StrSql += "           ORDER BY BILLMAST.BMD_DATE DESC)"
                StrSql += "    WHERE ROWNUM <= 1 "
                StrSql += ")"
            End If
            If pt_no.Trim.Length > 0 Then
                StrSql += " AND  a.pt_no = ? "
                OleDbCmd.Parameters.AddWithValue("PT_NO", pt_no.Trim)
            End If
            If serviceno.Trim.Length > 0 Then
                ' This is a case-insensitive prefix match. An input of "ab12" binds "AB12%" and
                ' matches a service number of AB123. The patient subquery must return at most one
                ' row.
                StrSql += " and (SELECT UPPER(PATIENT.PTC_SERVNO) FROM PATIENT WHERE PATIENT.PT_NO    = a.pt_no) like ?  "
                OleDbCmd.Parameters.AddWithValue("PTC_SERVNO", serviceno.Trim.ToUpper & "%")
            End If
            ' Rows come back in ascending bill date, oldest first.
            StrSql += " order by  b.bmd_date"


            OleDbCmd.CommandText = StrSql

            Using objrdr As OleDbDataReader = OleDbCmd.ExecuteReader
                oUser.Load(objrdr)
            End Using
            OleDbConn.Close()
            Return oUser
        Catch ex As Exception
            Appinfo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCmd.Dispose()
            OleDbConn.Dispose()
        End Try
    End Function
#End Region

#End Region

End Class
