' Runs Oracle SQL over OLE DB to report the status of store and pharmacy requisitions and the
' stock held at the indent outlet, returning each result as a DataTable. Each method opens its own
' connection from AppSettings, composes the SQL text, loads the rows through a data reader and
' disposes the command and connection in Finally. On any exception the message and request URL go
' to SaveTextToFile and Nothing is returned, so callers must test for Nothing as well as for an
' empty table. Outlet filters read the session values UserCode and IndentOutletCode, so these
' methods need a current HttpContext with session state.
Option Explicit On

Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.CoreDataLayer

Partial Public Class IndentDAL

    ''' <summary>
    ''' Returns one row per requisition line, across all requisitions or for one document. Two
    ''' branches joined by UNION ALL cover store requests (SRC_REQTO 'S') and pharmacy requests
    ''' (SRC_REQTO 'P'). They differ in how supplied quantity and issue status are worked out. Both
    ''' branches must produce the same columns in the same order.
    ''' </summary>
    Function GetRequisitionStoreStatus(ByVal docno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cnConnection As New OleDbConnection
        Dim cmCommand As New OleDbCommand
        Dim dtResult As New DataTable
        Dim strSql As String = ""

        Try
            cnConnection.ConnectionString = objAppSettings.GetConnectionString()
            cnConnection.Open()

            sClinicalUser = objAppSettings.GetClinicalUser()
            cmCommand.Connection = cnConnection

            ' Chooses where the clinic names come from. When true, ToClinic and FromClinic are
            ' looked up in MULTIHOSPITAL by the destination and source codes. Otherwise both
            ' columns read the HOSPITAL name.
            Dim isCentralHospital As Boolean = GetHospitalSettings().CentralHospital


            ' The numbering is ordered by request date and restarts within each UNION ALL branch.
            ' For example, three store lines and two pharmacy lines give slno 1, 2, 3, 1, 2.
            strSql &= "  select   row_number() over(partition by 1 order by B.Srd_Date )  slno ,  "
            strSql &= "   A.Sr_No  docno, initcap(F.Mcc_Desc) Mcc_Desc,itc_alias,SRC_REQTO, "
            strSql &= "        to_char( B.Srd_Date,'dd/mm/yyyy' )docdate, "
            strSql &= "         INITCAP (C.Ouc_Desc) outlet, "
            strSql &= "         round( A.Srn_Qty ,2 ) reqqty, "
            strSql &= "      round(A.Srn_Supqty , 2)supqty , "
            strSql &= "         INITCAP (ITC_DESC)  item, "
            ' Maps the department flag as follows: null or 'N' gives Requested, 'Y' gives
            ' Approved, 'P' gives Pending and 'R' gives Rejected. Any other value yields null,
            ' because the innermost DECODE has no default.
            strSql &= "         DECODE ( "
            strSql &= "            NVL (A.Srd_Depauth, 'N'), "
            strSql &= "            'N', 'Requested', "
            strSql &= "            DECODE ( "
            strSql &= "               NVL (A.Srd_Depauth, 'N'), "
            strSql &= "               'Y', 'Approved', "
            strSql &= "               DECODE (NVL (A.Srd_Depauth, 'N'), "
            strSql &= "                       'P', 'Pending', "
            strSql &= "                       DECODE (NVL (A.Srd_Depauth, 'N'), 'R', 'Rejected')))) "
            strSql &= "            deptapproval, "
            ' Uses the same mapping for the general flag, except that 'Y' reads Sanctioned instead
            ' of Approved.
            strSql &= "         DECODE ( "
            strSql &= "            NVL (A.Srd_Genauth, 'N'), "
            strSql &= "            'N', 'Requested', "
            strSql &= "            DECODE ( "
            strSql &= "               NVL (A.Srd_Genauth, 'N'), "
            strSql &= "               'Y', 'Sanctioned', "
            strSql &= "               DECODE (NVL (A.Srd_Genauth, 'N'), "
            strSql &= "                       'P', 'Pending', "
            strSql &= "                       DECODE (NVL (A.Srd_Genauth, 'N'), 'R', 'Rejected')))) "
            strSql &= "            genapproval, "
            strSql &= "         INITCAP (Src_Request) Requested, "
            ' In the store branch, issue status comes from the stored supplied quantity: null or 0
            ' gives Not Issued, and anything else gives Issued.
            strSql &= "         DECODE (NVL (A.SRN_SUPQTY, 0), 0, 'Not Issued', 'Issued') issuestatus,  "

            ' The WHERE clause below limits this branch to 'S', so only the PSTPARAM lookup
            ' applies here. The CASE keeps the column expression the same in both halves.
            strSql &= "         (CASE WHEN  SRC_REQTO='P' Then          "
            strSql &= "          (SELECT INITCAP(PHC_NAME)  TYPE  FROM PHARMACY WHERE PH_CODE=B.SRC_PHACODE ) "
            strSql &= "          when SRC_REQTO='S' Then "
            strSql &= "          (SELECT INITCAP(PSC_DESC)  TYPE  FROM PSTPARAM WHERE ST_CODE=B.ST_CODE ) "
            strSql &= "            END)     STPH,    "

            If isCentralHospital Then
                strSql &= "  (SELECT INITCAP(MULTIHOSPITAL.MHC_DESC) FROM MULTIHOSPITAL  WHERE mh_code= B.SRC_DESTMHCODE ) ToClinic, "
                strSql &= "  (SELECT INITCAP(MULTIHOSPITAL.MHC_DESC) FROM MULTIHOSPITAL  WHERE mh_code= B.SRC_MHCODE     ) FromClinic, "
            Else
                strSql &= " (SELECT INITCAP(HOC_NAME) FROM HOSPITAL) ToClinic, "
                strSql &= " (SELECT INITCAP(HOC_NAME) FROM HOSPITAL) FromClinic, "
            End If
            ' An absent unit-of-measure type defaults to 'N'. An absent unit-of-measure quantity
            ' falls back to the plain requested quantity.
            strSql &= " NVL(A.SRC_UOMTYPE,'N')SRC_UOMTYPE,NVL(A.SRN_UOMQTY,A.Srn_Qty)SRN_UOMQTY    "

            strSql &= "    FROM Strmeddetl A, "
            strSql &= "         Strmedmast B, "
            strSql &= "         Outlet C, "
            strSql &= "         Meddesc E,medcategory F   "
            ' Joins each detail line to its master by Src_Slno, then to its outlet, item and item
            ' category. A null cancel flag on either master or detail counts as not cancelled.
            strSql &= "   WHERE     B.Src_Slno = A.Src_Slno "
            strSql &= "         AND B.Ou_Code = C.Ou_Code "
            strSql &= "         AND NVL (B.Src_Cancel, 'N') = 'N'   AND f.mc_code = e.mc_code "
            strSql &= "         AND NVL (A.Src_Cancel, 'N') = 'N' "
            strSql &= "         AND A.IT_CODE = E.IT_CODE "
            ' Limits results to outlets assigned to the session user for module IT. A null module
            ' counts as IT.
            strSql &= "         AND B.OU_CODE IN (SELECT OU_CODE FROM ASSIGN_OUTLET WHERE  US_CODE='" & System.Web.HttpContext.Current.Session("UserCode") & "'  AND NVL(OUC_CMODULE,'IT')='IT' ) "
            strSql &= " and B.SRC_REQTO  = 'S' "
            ' The document filter applies only when docno is not blank. Doubling single quotes
            ' keeps a number containing an apostrophe inside one literal.
            If docno.Trim <> "" Then
                strSql &= " and A.Sr_No  = '" & docno.Replace("'", "''") & "' "
            End If
            ' Both branches keep only masters whose SRC_REQSTCODE is null.
            strSql &= " AND B.SRC_REQSTCODE IS NULL  "
            ' The pharmacy branch repeats the store columns, but supplied quantity and issue
            ' status are taken from department issue records.
            strSql &= " union all  select   row_number() over(partition by 1 order by B.Srd_Date )  slno ,  "
            strSql &= "   A.Sr_No  docno ,initcap(F.Mcc_Desc) Mcc_Desc,itc_alias ,SRC_REQTO, "
            strSql &= "        to_char( B.Srd_Date,'dd/mm/yyyy' )docdate, "
            strSql &= "         INITCAP (C.Ouc_Desc) outlet, "
            strSql &= "         round( A.Srn_Qty ,2 ) reqqty, "
            ' Supplied quantity is the sum of issued quantities over department issue details for
            ' the same requisition and item. NVL turns "no issue rows" into 0.
            strSql &= "   nvl(  (select  sum (DEPTISSUEDETL.idn_qty) from DEPTISSUEDETL ,DEPTISSUEMAST   where DEPTISSUEDETL.imc_slno =  DEPTISSUEMAST.imc_slno and   DEPTISSUEMAST.src_slno = A.src_slno and DEPTISSUEDETL.it_code = A.it_code ),0) supqty,"
            strSql &= "         INITCAP (ITC_DESC)  item, "
            strSql &= "         DECODE ( "
            strSql &= "            NVL (A.Srd_Depauth, 'N'), "
            strSql &= "            'N', 'Requested', "
            strSql &= "            DECODE ( "
            strSql &= "               NVL (A.Srd_Depauth, 'N'), "
            strSql &= "               'Y', 'Approved', "
            strSql &= "               DECODE (NVL (A.Srd_Depauth, 'N'), "
            strSql &= "                       'P', 'Pending', "
            strSql &= "                       DECODE (NVL (A.Srd_Depauth, 'N'), 'R', 'Rejected')))) "
            strSql &= "            deptapproval, "
            strSql &= "         DECODE ( "
            strSql &= "            NVL (A.Srd_Genauth, 'N'), "
            strSql &= "            'N', 'Requested', "
            strSql &= "            DECODE ( "
            strSql &= "               NVL (A.Srd_Genauth, 'N'), "
            strSql &= "               'Y', 'Sanctioned', "
            strSql &= "               DECODE (NVL (A.Srd_Genauth, 'N'), "
            strSql &= "                       'P', 'Pending', "
            strSql &= "                       DECODE (NVL (A.Srd_Genauth, 'N'), 'R', 'Rejected')))) "
            strSql &= "            genapproval, "
            strSql &= "         INITCAP (Src_Request) Requested, "
            ' Issue status counts the matching issue detail rows whose IMC_CANCEL is null or 'N'.
            ' A count of 0 gives Not Issued, and any other count gives Issued.
            strSql &= "    decode ((select  count(DEPTISSUEDETL.imc_slno) from DEPTISSUEDETL ,DEPTISSUEMAST   where DEPTISSUEDETL.imc_slno =  DEPTISSUEMAST.imc_slno and   DEPTISSUEMAST.src_slno = A.src_slno and DEPTISSUEDETL.it_code = A.it_code AND NVL(DEPTISSUEDETL.IMC_CANCEL,'N')='N' ),0,'Not Issued','Issued') issuestatus,"

            strSql &= "         (CASE WHEN  SRC_REQTO='P' Then          "
            strSql &= "          (SELECT INITCAP(PHC_NAME)  TYPE  FROM PHARMACY WHERE PH_CODE=B.SRC_PHACODE ) "
            strSql &= "          when SRC_REQTO='S' Then "
            strSql &= "          (SELECT INITCAP(PSC_DESC)  TYPE  FROM PSTPARAM WHERE ST_CODE=B.ST_CODE ) "
            strSql &= "            END)     STPH,    "

            If isCentralHospital Then
                strSql &= "  (SELECT INITCAP(MULTIHOSPITAL.MHC_DESC) FROM MULTIHOSPITAL  WHERE mh_code= B.SRC_DESTMHCODE ) ToClinic, "
                strSql &= "  (SELECT INITCAP(MULTIHOSPITAL.MHC_DESC) FROM MULTIHOSPITAL  WHERE mh_code= B.SRC_MHCODE     ) FromClinic, "
            Else
                strSql &= " (SELECT INITCAP(HOC_NAME) FROM HOSPITAL) ToClinic, "
                strSql &= " (SELECT INITCAP(HOC_NAME) FROM HOSPITAL) FromClinic, "
            End If
            strSql &= " NVL(A.SRC_UOMTYPE,'N')SRC_UOMTYPE,NVL(A.SRN_UOMQTY,A.Srn_Qty)SRN_UOMQTY    "

            strSql &= "    FROM Strmeddetl A, "
            strSql &= "         Strmedmast B, "
            strSql &= "         Outlet C, "
            strSql &= "         Meddesc E ,medcategory F "
            strSql &= "   WHERE     B.Src_Slno = A.Src_Slno "
            strSql &= "         AND B.Ou_Code = C.Ou_Code "
            strSql &= "         AND NVL (B.Src_Cancel, 'N') = 'N'   AND f.mc_code = e.mc_code  "
            strSql &= "         AND NVL (A.Src_Cancel, 'N') = 'N' "
            strSql &= "         AND A.IT_CODE = E.IT_CODE "
            strSql &= "         AND B.OU_CODE IN (SELECT OU_CODE FROM ASSIGN_OUTLET WHERE  US_CODE='" & System.Web.HttpContext.Current.Session("UserCode") & "'  AND NVL(OUC_CMODULE,'IT')='IT' ) "
            strSql &= " and B.SRC_REQTO  = 'P' "
            If docno.Trim <> "" Then
                strSql &= " and A.Sr_No  = '" & docno.Replace("'", "''") & "' "
            End If
            strSql &= " AND B.SRC_REQSTCODE IS NULL  "
            cmCommand.CommandText = strSql
            ' Load reads the whole result into the table before the Using block closes the reader,
            ' which happens before the connection is closed.
            Using rdrResult As OleDbDataReader = cmCommand.ExecuteReader   'Dr is disposable, and we should dispose of disposable objects!
                dtResult.Load(rdrResult)
            End Using
            cnConnection.Close()
            Return dtResult
        Catch ex As Exception
            ' Logs the method name, error message and request URL. Returning Nothing instead of
            ' rethrowing means the caller sees no exception.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmCommand.Dispose()
            cnConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per requisition master dated within the range, ordered by date and number.
    ''' Fdate counts from 00:00:00 and Tdate up to 23:59:59, so both end days are included whole.
    ''' The outlet, clinic and document filters are each optional.
    ''' </summary>
    Function GetRequisitionStoreStatus(ByVal Fdate As DateTime, ByVal Tdate As DateTime, Optional ByVal outlet As String = "", Optional ByVal ot_mhcode As String = "", Optional ByVal docno As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cnConnection As New OleDbConnection
        Dim cmCommand As New OleDbCommand
        Dim dtResult As New DataTable
        Dim strSql As String = ""

        Try
            cnConnection.ConnectionString = objAppSettings.GetConnectionString()
            cnConnection.Open()

            sClinicalUser = objAppSettings.GetClinicalUser()
            cmCommand.Connection = cnConnection

            Dim isCentralHospital As Boolean = GetHospitalSettings().CentralHospital



            strSql &= "  SELECT STRMEDMAST.SR_NO,"
            ' The date is returned as text in 12-hour form with an AM/PM marker. Ordering below
            ' uses the stored date, not this text.
            strSql &= "  to_char(Strmedmast.srd_date,'dd/mm/yyyy hh:mi:ss AM') srd_date ,"
            strSql &= "  INITCAP(STRMEDMAST.SRC_REQUEST) SRC_REQUEST ,"
            strSql &= "  INITCAP(OUTLET.OUC_DESC) OUTLET,"
            If isCentralHospital Then
                strSql &= "  (SELECT INITCAP(MULTIHOSPITAL.MHC_DESC) FROM MULTIHOSPITAL  WHERE mh_code= Strmedmast.SRC_DESTMHCODE ) ToClinic, "
                strSql &= "  (SELECT INITCAP(MULTIHOSPITAL.MHC_DESC) FROM MULTIHOSPITAL  WHERE mh_code= Strmedmast.SRC_MHCODE     ) FromClinic, "
            Else
                strSql &= " (SELECT INITCAP(HOC_NAME) FROM HOSPITAL) ToClinic, "
                strSql &= " (SELECT INITCAP(HOC_NAME) FROM HOSPITAL) FromClinic, "
            End If
            ' Names the requested-to party: a PSTPARAM description for 'S' or a pharmacy name for
            ' 'P'. Any other SRC_REQTO leaves STPH null.
            strSql &= "   CASE "
            strSql &= "   WHEN  SRC_REQTO='S'  THEN (SELECT INITCAP(PSC_DESC)  TYPE  FROM PSTPARAM WHERE ST_CODE=STRMEDMAST.ST_CODE ) "
            strSql &= "   WHEN  SRC_REQTO='P'  THEN (SELECT INITCAP(PHC_NAME)  TYPE  FROM PHARMACY WHERE PH_CODE=STRMEDMAST.SRC_PHACODE ) "
            strSql &= "   END STPH,"
            ' Combines the master's two flags into one status. Approved requires both to be 'Y'.
            ' Rejected applies when one flag is 'R' and the other is 'Y', 'N' or 'R'. Every other
            ' pair, for example 'Y' with 'N', or any pair containing 'P', falls to On Process.
            strSql &= "   CASE "
            strSql &= "   WHEN  NVL(STRMEDMAST.SRD_DEPAUTH,'N') ='Y' AND NVL(STRMEDMAST.SRD_GENAUTH,'N') ='Y' THEN 'Approved'"
            strSql &= "   WHEN  NVL(STRMEDMAST.SRD_DEPAUTH,'N') ='R' AND NVL(STRMEDMAST.SRD_GENAUTH,'N') ='R' THEN 'Rejected' "
            strSql &= "   WHEN  NVL(STRMEDMAST.SRD_DEPAUTH,'N') ='R' AND NVL(STRMEDMAST.SRD_GENAUTH,'N') ='Y' THEN 'Rejected' "
            strSql &= "   WHEN  NVL(STRMEDMAST.SRD_DEPAUTH,'N') ='R' AND NVL(STRMEDMAST.SRD_GENAUTH,'N') ='N' THEN 'Rejected' "
            strSql &= "   WHEN  NVL(STRMEDMAST.SRD_DEPAUTH,'N') ='N' AND NVL(STRMEDMAST.SRD_GENAUTH,'N') ='R' THEN 'Rejected' "
            strSql &= "   WHEN  NVL(STRMEDMAST.SRD_DEPAUTH,'N') ='Y' AND NVL(STRMEDMAST.SRD_GENAUTH,'N') ='R' THEN 'Rejected'"
            strSql &= "   ELSE  'On Process'"
            strSql &= "   END STATUS,INITCAP (STRMEDMAST.SRC_REMARKS) Remarks "
            strSql &= "   FROM STRMEDMAST,OUTLET "
            strSql &= "   WHERE OUTLET.OU_CODE = STRMEDMAST.OU_CODE "
            ' Dates are formatted with the invariant culture in dd/MM/yyyy to match the TO_DATE
            ' mask, so the server culture cannot reorder day and month. Any time part of Fdate or
            ' Tdate is dropped.
            strSql &= "   AND STRMEDMAST.SRD_DATE >= TO_DATE('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "  00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSql &= "   AND STRMEDMAST.SRD_DATE <= TO_DATE('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "  23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSql &= "   AND NVL(STRMEDMAST.SRC_CANCEL,'N')='N' "

            ' Compares docno with the last six characters of SR_NO. For example, an SR_NO ending
            ' in 004512 matches a docno of 004512. The blank test trims docno, but the compared
            ' value is not trimmed.
            If docno.Trim.Length > 0 Then strSql &= " and SUBSTR(SR_NO,-6)  = '" & docno.Replace("'", "''") & "' "
            ' The clinic filter on SRC_MHCODE applies only at a central hospital and only when
            ' ot_mhcode is not blank.
            If GetHospitalSettings().CentralHospital Then
                If ot_mhcode.Trim.Length > 0 Then
                    strSql &= "         AND STRMEDMAST.SRC_MHCODE = '" & ot_mhcode.Replace("'", "''") & "' "
                End If
            End If
            ' Only the exact, case-sensitive text ALL expands to every outlet assigned to the
            ' session user. Any other value is bound as one positional OLE DB parameter, so IN (?)
            ' matches a single outlet code, and a Nothing outlet is sent as an empty string.
            If (outlet = "ALL") Then
                strSql &= " AND OUTLET.OU_CODE IN ( SELECT OU_CODE FROM ASSIGN_OUTLET WHERE  US_CODE='" & System.Web.HttpContext.Current.Session("UserCode") & "'  AND NVL(OUC_CMODULE,'IT')='IT' ) "
            Else
                strSql &= " AND OUTLET.OU_CODE IN (?) "
                cmCommand.Parameters.AddWithValue("?", If(outlet, String.Empty))
            End If
            strSql &= " order by Strmedmast.srd_date,Strmedmast.sr_no "
            cmCommand.CommandText = strSql
            Using rdrResult As OleDbDataReader = cmCommand.ExecuteReader   'Dr is disposable, and we should dispose of disposable objects!
                dtResult.Load(rdrResult)
            End Using
            cnConnection.Close()
            Return dtResult
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmCommand.Dispose()
            cnConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active items (itc_status 'Y') that have detail rows in phameddetl for the session's
    ''' indent outlet. Despite the aliases, catcode holds the item code and category holds the item
    ''' description. rown numbers the rows by description.
    ''' </summary>
    Function GetItemStockMedCategory(Optional ByVal mode As String = "", Optional ByVal srchwrd As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cnConnection As New OleDbConnection
        Dim cmCommand As New OleDbCommand
        Dim dtResult As New DataTable
        Dim sSQL As String = ""

        Try
            cnConnection.ConnectionString = objAppSettings.GetConnectionString()
            cnConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmCommand.Connection = cnConnection
            sSQL &= "  select distinct "
            sSQL &= "         (meddesc.it_code)  catcode, "
            sSQL &= "         (meddesc.itc_desc)  category , "
            sSQL &= "         row_number () over (partition by 1 order by meddesc.itc_desc asc) rown , meddesc.itc_alias  "

            sSQL &= "    from meddesc, phameddetl "
            sSQL &= "   where     phameddetl.it_code = meddesc.it_code "
            sSQL &= "         and meddesc.itc_status = 'Y' "
            sSQL &= "         and phameddetl.ou_code = '" & Web.HttpContext.Current.Session("IndentOutletCode") & "' "
            ' Only the length of mode matters, not its value. When mode is non-empty, srchwrd is
            ' upper-cased and matched as a substring of either the description or the alias. In
            ' that case srchwrd must not be Nothing.
            If mode.Length > 0 Then

                sSQL &= " AND (UPPER(MEDDESC.ITC_DESC) like '%" & srchwrd.ToUpper.Replace("'", "''") & "%' OR UPPER(MEDDESC.ITC_ALIAS) like '%" & srchwrd.ToUpper.Replace("'", "''") & "%')"

            End If
            sSQL &= "order by category "
            ' Wrapping the ordered query before applying ROWNUM keeps the first rows by
            ' description. The test is strictly below 50, so a search returns at most 49 rows.
            If mode.Length > 0 Then sSQL = "SELECT * FROM (" & sSQL & ") WHERE ROWNUM < 50"
            cmCommand.CommandText = sSQL
            Using rdrResult As OleDbDataReader = cmCommand.ExecuteReader   'Dr is disposable, and we should dispose of disposable objects!
                dtResult.Load(rdrResult)
            End Using
            cnConnection.Close()

            Return dtResult
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmCommand.Dispose()
            cnConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active procedures (a null status counts as inactive) whose category type is L or R,
    ''' together with their category and group codes and names. Filters combine with AND: sWord
    ''' matches code, alias or description as an upper-cased substring, while Code and CatCode must
    ''' match exactly.
    ''' </summary>
    Function GetProcedure(Optional ByVal sWord As String = "", Optional ByVal Code As String = "", Optional ByVal CatCode As String = "", Optional ByVal Type As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmCommand As New OleDbCommand
        Dim cnConnection As New OleDbConnection
        Dim sSqlStmt As String = ""
        Dim dtResult As New DataTable

        Try
            cnConnection.ConnectionString = objAppSettings.GetConnectionString
            cnConnection.Open()

            cmCommand.Connection = cnConnection
            sSqlStmt = " SELECT PRODESCRIPTION.PDC_DESC,PRODESCRIPTION.PDC_ALIAS,PRODESCRIPTION.PD_CODE, "
            sSqlStmt &= "PROCATEGORY.PCC_DESC,PROCATEGORY.PCC_ALIAS,PROCATEGORY.PC_CODE, "
            sSqlStmt &= "PROGROUP.PGC_DESC,PROGROUP.PGC_ALIAS,PROGROUP.PG_CODE,PCC_TYPE "
            sSqlStmt &= "FROM PRODESCRIPTION,PROCATEGORY,PROGROUP "
            sSqlStmt &= "WHERE PROCATEGORY.PC_CODE=PROGROUP.PC_CODE "
            sSqlStmt &= "AND PROGROUP.PG_CODE=PRODESCRIPTION.PG_CODE "
            sSqlStmt &= "AND NVL(PRODESCRIPTION.PDC_STATUS,'N')='Y' "
            sSqlStmt &= "AND PCC_TYPE IN ('L','R') "
            ' A word such as "xr" is upper-cased to XR and matched anywhere in the code, alias or
            ' description. A hit in any one of the three keeps the row.
            If sWord.Trim.Length > 0 Then
                sSqlStmt &= " AND (UPPER(PRODESCRIPTION.PD_CODE) LIKE '%" & sWord.ToUpper.Replace("'", "''") & "%' OR UPPER(PRODESCRIPTION.PDC_ALIAS) LIKE '%" & sWord.ToUpper.Replace("'", "''") & "%' OR UPPER(PRODESCRIPTION.PDC_DESC) LIKE '%" & sWord.ToUpper.Replace("'", "''") & "%') "
            End If
            If Code.Trim.Length > 0 Then
                sSqlStmt &= " AND PRODESCRIPTION.PD_CODE='" & Code.Replace("'", "''") & "'"
            End If
            If CatCode.Trim.Length > 0 Then
                sSqlStmt &= " AND PROCATEGORY.PC_CODE='" & CatCode.Replace("'", "''") & "'"
            End If
            sSqlStmt &= "ORDER BY  PDC_DESC "
            ' Only the length of Type matters. A non-blank Type wraps the ordered query and keeps
            ' up to 50 rows, one more than the item search above allows.
            If Type.Trim.Length > 0 Then sSqlStmt = "SELECT * FROM (" & sSqlStmt & ") WHERE ROWNUM <= 50"
            cmCommand.CommandText = sSqlStmt

            Using rdrResult As OleDbDataReader = cmCommand.ExecuteReader   'Dr is disposable, and we should dispose of disposable objects!
                dtResult.Load(rdrResult)
            End Using

            Return dtResult

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmCommand.Dispose()
            cnConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns each batch with positive quantity at the session's indent outlet, with its expiry
    ''' date, a per-unit rate and the stock value, ordered by item description. When strcon is 0,
    ''' the rows are limited to the item codes listed in Stext. Any other strcon value returns every
    ''' stocked item at the outlet.
    ''' </summary>
    Function GetItemStock(ByVal Stext As String, ByVal strcon As Integer) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cnConnection As New OleDbConnection
        Dim cmCommand As New OleDbCommand
        Dim dtResult As New DataTable
        Dim sSQL As String = ""

        Try
            cnConnection.ConnectionString = objAppSettings.GetConnectionString()
            cnConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmCommand.Connection = cnConnection
            sSQL &= "  SELECT   initcap(MEDDESC.ITC_DESC) item, meddesc.it_code ,  "
            sSQL &= "         PHAMEDSTOCK.ITC_BATCHNO  batch , "
            sSQL &= "         TO_CHAR (PHAMEDSTOCK.ITD_EXPDATE, 'DD/MM/YYYY')  expdate, "
            sSQL &= "         PHAMEDSTOCK.ITN_QTY qty, "
            ' Reduces the purchase rate to a per-unit rate by purchase type: 'N' or null keeps
            ' itn_prate, 'P' divides by strip, and any other type divides by strip and then by
            ' pack. For example, with rate 120, strip 10 and pack 2 the results are 120, 12 and 6.
            ' A zero divisor makes Oracle raise an error, which the Catch turns into Nothing.
            sSQL &= "         DECODE ( "
            sSQL &= "            NVL (PHAMEDSTOCK.itc_purtype, 'N'), "
            sSQL &= "            'N', PHAMEDSTOCK.itn_prate, "
            sSQL &= "            'P', PHAMEDSTOCK.itn_prate / PHAMEDSTOCK.itn_strip, "
            sSQL &= "              PHAMEDSTOCK.itn_prate "
            sSQL &= "            / PHAMEDSTOCK.itn_strip "
            sSQL &= "            / PHAMEDSTOCK.itn_pack) "
            sSQL &= "            ITN_PRATE, "
            ' Amount multiplies quantity by the same per-unit rate. With quantity 5 and the
            ' figures above, this gives 600, 60 or 30.
            sSQL &= "         DECODE ( "
            sSQL &= "            NVL (PHAMEDSTOCK.itc_purtype, 'N'), "
            sSQL &= "            'N', PHAMEDSTOCK.itn_qty * PHAMEDSTOCK.itn_prate, "
            sSQL &= "            'P',   PHAMEDSTOCK.itn_qty "
            sSQL &= "                 * PHAMEDSTOCK.itn_prate "
            sSQL &= "                 / PHAMEDSTOCK.itn_strip, "
            sSQL &= "              PHAMEDSTOCK.itn_qty "
            sSQL &= "            * PHAMEDSTOCK.itn_prate "
            sSQL &= "            / PHAMEDSTOCK.itn_strip "
            sSQL &= "            / PHAMEDSTOCK.itn_pack) "
            sSQL &= "            amount"
            sSQL &= "    FROM MEDDESC, PHAMEDSTOCK "
            sSQL &= "   WHERE     (PHAMEDSTOCK.IT_CODE = MEDDESC.IT_CODE) "
            sSQL &= "         AND PHAMEDSTOCK.ITN_QTY > 0 "
            sSQL &= "         AND PHAMEDSTOCK.OU_CODE = '" & Web.HttpContext.Current.Session("IndentOutletcode") & "' "
            ' Each comma-separated code becomes its own ? placeholder, with its parameter added in
            ' the same loop so that positions line up. Spaces and single quotes are trimmed from
            ' each code. For example, 'A1', 'B2' becomes IN (?,?) bound to A1 and B2. A Nothing
            ' Stext throws here and the method returns Nothing.
            If strcon = 0 Then
                Dim lstCodes As New System.Collections.Generic.List(Of String)
                For Each sCode As String In Stext.Split(","c)
                    lstCodes.Add("?")
                    cmCommand.Parameters.AddWithValue("?", sCode.Trim().Trim("'"c))
                Next
                sSQL &= "         AND PHAMEDSTOCK.IT_CODE IN  ( " & String.Join(",", lstCodes) & " )"
            End If
            sSQL &= "ORDER BY MEDDESC.ITC_DESC "
            cmCommand.CommandText = sSQL
            Using rdrResult As OleDbDataReader = cmCommand.ExecuteReader   'Dr is disposable, and we should dispose of disposable objects!
                dtResult.Load(rdrResult)
            End Using
            cnConnection.Close()

            Return dtResult
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmCommand.Dispose()
            cnConnection.Dispose()
        End Try
    End Function
End Class
