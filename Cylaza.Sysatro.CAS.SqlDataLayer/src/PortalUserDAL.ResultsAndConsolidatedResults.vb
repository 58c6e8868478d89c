' Reads patient-portal data from an Oracle-dialect database over OleDb and returns each result as
' a DataTable. It covers a portal user's notification flags, a merged list of lab and radiology
' result headers, the same merged list reached through outpatient bills, the lab-category lines of
' one consultation's bills, a visit's unique key, and one doctor's profile at one hospital. Every
' method follows the same steps: open a fresh connection from AppSettings.GetConnectionString,
' build the SQL text while adding '?' parameters alongside it, load the reader into a DataTable,
' and dispose the command and connection in Finally. OleDb binds '?' parameters by position, so
' the order of the AddWithValue calls must match the order of the '?' marks in the text. On any
' exception a method logs through AppSettings.SaveTextToFile and returns Nothing rather than an
' empty table.
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpContext
Imports System.Reflection

Partial Public Class PortalUserDAL
#Region "Method: getusersettingDetails(ByVal nUserId As String) As DataTable "
    ''' <summary>
    ''' Getting notification settings for the given portal user
    ''' </summary>
    Public Function getusersettingDetails(ByVal nUserId As String) As DataTable
        ' Each call creates its own AppSettings, connection and command, so no connection or state
        ' carries over between calls or between methods of this class.
        Dim appInfo As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm As New OleDbCommand
        Dim dt As New DataTable
        Dim strQuery As String = ""
        Try
            objConn.ConnectionString = appInfo.GetConnectionString()
            objConn.Open()

            objComm.Connection = objConn

            ' nvl turns a null flag into 'N', so callers read 'N' or the stored value and never
            ' DBNull for these two columns. The table has one row per portaluser row whose
            ' pun_slno matches, and no rows if the id is unknown.
            strQuery &= " select nvl(puc_usernotify,'N') puc_usernotify ,nvl(puc_membernotify,'N') puc_membernotify from portaluser where pun_slno =  ? "
            ' A Nothing id makes Trim throw here; the Catch block then logs the error and the
            ' method returns Nothing.
            objComm.Parameters.AddWithValue("?", nUserId.Trim())
            objComm.CommandText = strQuery

            ' dt.Load reads every row before the Using block closes the reader, and the reader is
            ' closed before the connection is.
            Using objReader As OleDbDataReader = objComm.ExecuteReader()
                dt.Load(objReader)
            End Using
            objConn.Close()
            Return dt
        Catch ex As Exception
            ' Returning Nothing separates a failure from a lookup that found no rows, so callers
            ' must test for Nothing before reading Rows.
            appInfo.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after the Return in both Try and Catch, so the command and connection
            ' are disposed on the success path and on the failure path.
            objComm.Dispose()
            objConn.Dispose()
        End Try

    End Function
#End Region


#Region "Method: Getresults(ByVal PATID As String, Optional ByVal hospitalcode As String = "", Optional ByVal startDate As String = "", Optional ByVal edate As String = "") As DataTable"

    ''' <summary>
    ''' Returns lab rows from TESTRESULT and radiology rows from scanRESULT for one patient as a
    ''' single table, with a 'type' column telling them apart. Without startDate it returns the ten
    ''' newest rows up to now. With startDate it returns every row in the date range, oldest first.
    ''' Every optional filter is added to both halves of the UNION in the same order, and each one
    ''' binds its own parameter.
    ''' </summary>
    Public Function Getresults(ByVal PATID As String, Optional ByVal hospitalcode As String = "", Optional ByVal startDate As String = "", Optional ByVal edate As String = "", Optional ByVal doctorCode As String = "", Optional ByVal consultationId As String = "", Optional ByVal docview As String = "", Optional ByVal sEnableIPResults As String = "") As DataTable
        Dim appInfo As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm As New OleDbCommand
        Dim dt As New DataTable
        Dim strQuery As String = ""
        Try
            objConn.ConnectionString = appInfo.GetConnectionString()
            objConn.Open()
            objComm.Connection = objConn

            ' The outer SELECT * wraps the whole UNION so that the rownum cap added at the end
            ' applies to the combined, already ordered rows.
            strQuery &= "select * from ( SELECT DISTINCT TESTRESULT.PT_NO PT_NO, "
            strQuery &= "  Billmast.BM_NO, "
            strQuery &= " to_char(Billmast.BMD_date,'YYYY-MM-DD') BMD_date,"
            strQuery &= "  Billmast.PTC_NAME,"
            strQuery &= "  Billmast.DO_CODE, "
            strQuery &= "  TESTRESULT.BMC_SLNO , "
            strQuery &= "  TESTRESULT.TSC_MHCODE, "
            strQuery &= "  D.DOC_NAME, "
            strQuery &= "  D.DOC_ALIAS, "
            strQuery &= "  D.DOC_QUAL, "
            strQuery &= "  D.DOC_IMAGEPATH, "
            ' The literal 'lab_result' here and 'radiology' in the second branch fill the type
            ' column, which is the only field that tells a row's source table.
            strQuery &= " 'lab_result' type , "
            strQuery &= "  D.don_avgreview, "
            strQuery &= "  D.don_reviewtotcount, "
            strQuery &= "  m.mh_code, "

            strQuery &= "  m.MHC_DESC, "
            strQuery &= "  m.MHC_ADD1, "
            ' ICONURL is an empty column kept in step with the second branch; UNION ALL needs both
            ' SELECT lists to have the same column count and compatible types.
            strQuery &= "  ''ICONURL, "

            strQuery &= "  S.DP_CODE, "
            strQuery &= "  S.SPC_DESC,TESTRESULT.TSC_TESTOUTSIDE,InitCap(SA.SAC_DESC)SAC_DESC,D.SA_CODE "
            strQuery &= "FROM TESTRESULT, "
            strQuery &= " BILLMAST,"
            strQuery &= "  DOCTOR D ,"
            strQuery &= "  MULTIHOSPITAL m ,"
            strQuery &= "  speciality s,Salutation SA "
            strQuery &= "WHERE TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            strQuery &= "AND Billmast.DO_CODE = D.do_code AND D.SA_CODE = SA.SA_CODE "
            strQuery &= "AND TESTRESULT.tsc_mhcode = m.mh_code "
            strQuery &= "AND D.SP_CODE = s.sp_code "
            ' nvl counts a null flag as 'N', so a lab result is listed only when both tsc_entered
            ' and tsc_checked are explicitly 'Y'.
            strQuery &= "  AND   ( nvl(testresult.tsc_entered,'N') = 'Y' ) AND   ( nvl(testresult.tsc_checked,'N') = 'Y' )"
            strQuery &= "AND TESTRESULT.PT_NO         = ? "
            ' The patient number is always the first bound parameter. A Nothing PATID makes Trim
            ' throw, which ends in the Catch block and a Nothing result.
            objComm.Parameters.AddWithValue("?", PATID.Trim())
            ' VB's string <> treats Nothing as equal to "", so passing Nothing for any optional
            ' filter skips that filter in the same way as leaving it at its default.
            If hospitalcode <> "" Then
                strQuery &= "AND TESTRESULT.TSC_MHCODE      = ? "
                objComm.Parameters.AddWithValue("?", hospitalcode.Trim())
            End If
            If doctorCode <> "" Then
                strQuery &= " AND Billmast.DO_CODE = ? "
                objComm.Parameters.AddWithValue("?", doctorCode.Trim())
            End If
            If consultationId <> "" Then
                strQuery &= " AND BILLMAST.vsc_slno = ? "
                objComm.Parameters.AddWithValue("?", consultationId.Trim())
            End If
            ' Only the exact value "Y" adds the doctor-view condition; any other value, including
            ' "", leaves it out.
            If docview = "Y" Then
                strQuery &= " AND TESTRESULT.TDC_Doctorview ='Y' "
            End If
            ' Only the exact value "N" limits bills to BMC_IPOP = 'O'; the empty default keeps
            ' every BMC_IPOP value.
            If sEnableIPResults = "N" Then
                strQuery &= " AND BILLMAST.BMC_IPOP ='O' "
            End If
            ' BETWEEN includes both bounds. Both strings must match the 'yyyy/mm/dd hh24:mi:ss'
            ' mask or TO_DATE raises an error, which the Catch block turns into Nothing. A Nothing
            ' edate is bound as "".
            If startDate <> "" Then
                strQuery &= " and Billmast.BMD_date BETWEEN TO_DATE (?, 'yyyy/mm/dd hh24:mi:ss') "
                objComm.Parameters.AddWithValue("?", startDate)
                strQuery &= " AND TO_DATE (?,'yyyy/mm/dd hh24:mi:ss') "
                objComm.Parameters.AddWithValue("?", If(edate, ""))
            Else

                ' Without a start date, only an upper bound of the current database time is
                ' applied, so bills dated in the future are left out.
                strQuery &= " AND Billmast.BMD_date <= TO_DATE (to_char(sysdate, 'dd/MM/yyyy hh24:mi:ss'),'dd/MM/yyyy hh24:mi:ss') "

            End If
            ' The radiology branch repeats every filter in the same order because its '?' marks
            ' come after the lab branch's marks. For example, PATID, hospitalcode and a date range
            ' bind PATID, hospital, start, end, then PATID, hospital, start, end, which is eight
            ' parameters.
            strQuery &= "UNION ALL "
            strQuery &= "SELECT DISTINCT scanRESULT.PT_NO PT_NO, "
            strQuery &= "  Billmast.BM_NO, "
            strQuery &= " to_char(Billmast.BMD_date,'YYYY-MM-DD') BMD_date,"
            strQuery &= "  BILLMAST.PTC_NAME , "
            strQuery &= "  Billmast.DO_CODE, "
            strQuery &= "  scanRESULT.BMC_SLNO, "
            strQuery &= "  scanRESULT.src_MHCODE, "
            strQuery &= "  D.DOC_NAME, "
            strQuery &= "  D.DOC_ALIAS, "
            strQuery &= "  D.DOC_QUAL, "
            strQuery &= "  D.DOC_IMAGEPATH, "
            strQuery &= "  'radiology' type , "
            strQuery &= "  D.don_avgreview, "
            strQuery &= "  D.don_reviewtotcount, "
            strQuery &= "  m.mh_code, "

            strQuery &= "  m.MHC_DESC, "
            strQuery &= "  m.MHC_ADD1, "
            strQuery &= "  ''ICONURL, "

            strQuery &= "  S.DP_CODE ,"
            ' TSC_TESTOUTSIDE exists only in TESTRESULT, so radiology rows supply '' to keep the
            ' column lists aligned.
            strQuery &= "  S.SPC_DESC,'' TSC_TESTOUTSIDE,InitCap(SA.SAC_DESC)SAC_DESC,D.SA_CODE "
            strQuery &= "FROM scanRESULT, "
            strQuery &= "  BILLMAST, "
            strQuery &= "  DOCTOR D ,"
            strQuery &= "  MULTIHOSPITAL m ,"
            strQuery &= "  speciality s,Salutation SA "
            strQuery &= "WHERE scanresult.bmc_slno  = billmast.bmc_slno "
            strQuery &= "AND Billmast.DO_CODE = D.do_code AND D.SA_CODE = SA.SA_CODE "
            strQuery &= "AND scanresult.SRC_mhcode = m.mh_code "
            strQuery &= "AND D.SP_CODE = s.sp_code "
            ' Radiology rows need only scan_checked = 'Y', while lab rows need both entered and
            ' checked flags.
            strQuery &= "AND scanresult.scan_checked ='Y' "
            strQuery &= "AND scanRESULT.PT_NO        = ? "
            objComm.Parameters.AddWithValue("?", PATID.Trim())
            If hospitalcode <> "" Then
                strQuery &= "AND  scanresult.src_MHCODE     = ? "
                objComm.Parameters.AddWithValue("?", hospitalcode.Trim())
            End If
            If doctorCode <> "" Then
                strQuery &= " AND Billmast.DO_CODE = ? "
                objComm.Parameters.AddWithValue("?", doctorCode.Trim())
            End If
            If consultationId <> "" Then
                strQuery &= " AND BILLMAST.vsc_slno = ? "
                objComm.Parameters.AddWithValue("?", consultationId.Trim())
            End If
            If docview = "Y" Then
                ' The radiology doctor-view flag is scan_doctorview, the counterpart of
                ' TDC_Doctorview in the lab branch.
                strQuery &= " AND scanresult.scan_doctorview ='Y'"
            End If
            If sEnableIPResults = "N" Then
                strQuery &= " AND BILLMAST.BMC_IPOP ='O' "
            End If
            If startDate <> "" Then
                strQuery &= " and Billmast.BMD_date BETWEEN TO_DATE (?, 'yyyy/mm/dd hh24:mi:ss') "
                objComm.Parameters.AddWithValue("?", startDate)
                ' This ORDER BY ends the UNION, so it sorts the combined rows. BMD_date is the
                ' 'YYYY-MM-DD' text, and a zero-padded, year-first text sorts in date order.
                strQuery &= " AND TO_DATE (?,'yyyy/mm/dd hh24:mi:ss') order by BMD_date ASC)"
                objComm.Parameters.AddWithValue("?", If(edate, ""))
            Else

                ' Newest first, so that the rownum cap below keeps the most recent rows.
                strQuery &= " AND Billmast.BMD_date <= TO_DATE (to_char(sysdate, 'dd/MM/yyyy hh24:mi:ss'),'dd/MM/yyyy hh24:mi:ss') order by BMD_date desc )"

            End If
            ' rownum is applied outside the ordered subquery, so it keeps the first ten rows after
            ' sorting, which are the ten newest. A date-range query has no cap.
            If startDate = "" Then

                strQuery &= "WHERE rownum <=  10"
            End If

            ' Writes the full SQL text to the log on every call, including successful ones; the
            ' bound parameter values are not part of this text.
            appInfo.SaveTextToFile(strQuery, Nothing, "", "")
            objComm.CommandText = strQuery

            Using objReader As OleDbDataReader = objComm.ExecuteReader()
                dt.Load(objReader)
            End Using
            objConn.Close()
            Return dt
        Catch ex As Exception
            appInfo.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComm.Dispose()
            objConn.Dispose()
        End Try

    End Function
#End Region

#Region "Method: Getconsolidatedresults(ByVal PATID As String, Optional ByVal hospitalcode As String = "", Optional ByVal startDate As String = "", Optional ByVal edate As String = "") As DataTable"

    ''' <summary>
    ''' Builds the same lab-plus-radiology list as Getresults, but links results to outpatient bills
    ''' through BillDEtl.OPC_SLNO and OPBillmast instead of joining BILLMAST directly. The patient
    ''' number is optional here, and there is no inpatient/outpatient switch. Without startDate it
    ''' keeps the ten newest rows; with startDate it keeps all rows in range, oldest first.
    ''' </summary>
    Public Function Getconsolidatedresults(ByVal PATID As String, Optional ByVal hospitalcode As String = "", Optional ByVal startDate As String = "", Optional ByVal edate As String = "", Optional ByVal doctorCode As String = "", Optional ByVal consultationId As String = "", Optional ByVal docview As String = "") As DataTable
        Dim appInfo As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm As New OleDbCommand
        Dim dt As New DataTable
        Dim strQuery As String = ""
        Try
            objConn.ConnectionString = appInfo.GetConnectionString()
            objConn.Open()
            objComm.Connection = objConn
            ' BM_NO, BMD_DATE and BMC_SLNO are aliases of OPBillmast columns, so the names match
            ' Getresults while the values come from the outpatient bill. The raw OPD_DATE is also
            ' returned next to the formatted text.
            strQuery &= "SELECT * " _
                       & "FROM " _
                       & "  (SELECT DISTINCT OPBillmast.OP_NO BM_NO, " _
                       & "   TO_CHAR(OPBillmast.OPD_DATE,'yyyy-mm-dd')   BMD_DATE, " _
                       & "    'lab_result' AS Type, " _
                       & "    OPBillmast.OPC_SLNO BMC_SLNO, " _
                       & "    OPBillmast.do_code, " _
                       & "    OPBillmast.mh_code , " _
                       & "    D.DOC_NAME, " _
                       & "    D.DOC_ALIAS, " _
                       & "    D.DOC_QUAL, " _
                       & "    D.DOC_IMAGEPATH, " _
                       & "    TESTRESULT.PT_NO, " _
                       & "    D.don_avgreview, " _
                       & "    D.don_reviewtotcount, " _
                       & "    m.MHC_DESC, " _
                       & "    m.MHC_ADD1, " _
                       & "    ''ICONURL, " _
                       & "    OPBillmast.OPD_DATE, " _
                       & "    S.DP_CODE ," _
                       & "    S.SPC_DESC ,TESTRESULT.TSC_TESTOUTSIDE,InitCap(SA.SAC_DESC)SAC_DESC,D.SA_CODE " _
                       & "  FROM TESTRESULT , " _
                       & "    BillDEtl, " _
                       & "    OPBillmast , " _
                       & "    DOCTOR D , " _
                       & "    MULTIHOSPITAL m , " _
                       & "    speciality s ,Salutation SA " _
                       & "  WHERE TESTRESULT.BMC_SLNO = BILLDETL.BMC_SLNO AND D.SA_CODE = SA.SA_CODE " _
                       & "  AND BILLDETl.OPC_SLNO     = OPBillmast.OPC_SLNO " _
                       & "  AND OPBillmast.DO_CODE    = D.do_code " _
                       & "  AND OPBillmast.mh_code = m.mh_code " _
                       & "  AND D.SP_CODE             = s.sp_code " _
                       & "AND TESTRESULT.TSC_CHECKED   = 'Y' "
            ' When PATID is empty or Nothing, no patient filter is added and no parameter is
            ' bound, so results for all patients are considered.
            If PATID <> "" Then
                strQuery &= "  AND TESTRESULT.PT_NO      = ?  "
                objComm.Parameters.AddWithValue("?", PATID.Trim())
            End If
            If hospitalcode <> "" Then
                strQuery &= " AND  OPBillmast.mh_code     = ? "
                objComm.Parameters.AddWithValue("?", hospitalcode.Trim())
            End If
            If doctorCode <> "" Then
                strQuery &= " AND OPBillmast.do_code = ? "
                objComm.Parameters.AddWithValue("?", doctorCode.Trim())
            End If
            If consultationId <> "" Then
                ' The consultation filter matches OPBillmast.OP_VISTNO, not BILLMAST.vsc_slno as
                ' in Getresults.
                strQuery &= " AND OPBillmast.OP_VISTNO = ? "
                objComm.Parameters.AddWithValue("?", consultationId.Trim())
            End If
            If docview = "Y" Then
                strQuery &= " AND TESTRESULT.TDC_DOCTORVIEW ='Y'"
            End If

            If startDate <> "" Then
                strQuery &= " and OPBillmast.OPD_DATE BETWEEN TO_DATE (?, 'yyyy/mm/dd hh24:mi:ss') "
                objComm.Parameters.AddWithValue("?", startDate)
                strQuery &= " AND TO_DATE (?,'yyyy/mm/dd hh24:mi:ss') "
                objComm.Parameters.AddWithValue("?", If(edate, ""))
            Else
                ' Without a start date, outpatient bills dated after the current database time are
                ' left out.
                strQuery &= " AND OPBillmast.OPD_DATE   <= TO_DATE (to_char(sysdate, 'dd/MM/yyyy hh24:mi:ss'),'dd/MM/yyyy hh24:mi:ss') "
            End If

            ' In this branch the hospital description comes from SCANRESULT.SRC_mhcode, but the
            ' hospitalcode filter below still tests OPBillmast.mh_code.
            strQuery &= "  UNION ALL " _
                        & "  SELECT DISTINCT OPBillmast.OP_NO BM_NO, " _
                        & "    TO_CHAR(OPBillmast.OPD_DATE,'yyyy-mm-dd') BMD_DATE, " _
                        & "    'radiology' AS Type, " _
                        & "    OPBillmast.OPC_SLNO BMC_SLNO, " _
                        & "    OPBillmast.do_code, " _
                        & "    OPBillmast.mh_code , " _
                        & "    D.DOC_NAME, " _
                        & "    D.DOC_ALIAS, " _
                        & "    D.DOC_QUAL, " _
                        & "    D.DOC_IMAGEPATH, " _
                        & "   SCANRESULT.PT_NO," _
                        & "    D.don_avgreview, " _
                        & "    D.don_reviewtotcount, " _
                        & "    m.MHC_DESC, " _
                        & "    m.MHC_ADD1, " _
                        & "    ''ICONURL, " _
                        & "    OPBillmast.OPD_DATE, " _
                        & "    S.DP_CODE , S.SPC_DESC,'' TSC_TESTOUTSIDE,InitCap(SA.SAC_DESC)SAC_DESC,D.SA_CODE  " _
                        & "  FROM SCANRESULT , " _
                        & "    BillDEtl, " _
                        & "    OPBillmast , " _
                        & "    DOCTOR D , " _
                        & "    MULTIHOSPITAL m , " _
                        & "    speciality s,Salutation SA " _
                        & "  WHERE SCANRESULT.BMC_SLNO = BILLDETL.BMC_SLNO AND D.SA_CODE = SA.SA_CODE " _
                        & "  AND BILLDETl.OPC_SLNO     = OPBillmast.OPC_SLNO " _
                        & "  AND OPBillmast.DO_CODE    = D.do_code " _
                        & "  AND SCANRESULT.SRC_mhcode = m.mh_code " _
                        & "AND scanresult.scan_checked ='Y' " _
                        & "  AND D.SP_CODE             = s.sp_code "

            ' The same filters are repeated in the lab branch's order, so the parameter list
            ' follows the same sequence for the second set of '?' marks.
            If PATID <> "" Then
                strQuery &= "  AND SCANRESULT.PT_NO      = ? "
                objComm.Parameters.AddWithValue("?", PATID.Trim())
            End If

            If hospitalcode <> "" Then
                strQuery &= " AND OPBillmast.mh_code     = ? "
                objComm.Parameters.AddWithValue("?", hospitalcode.Trim())
            End If
            If doctorCode <> "" Then
                strQuery &= " AND OPBillmast.DO_CODE = ? "
                objComm.Parameters.AddWithValue("?", doctorCode.Trim())
            End If
            If consultationId <> "" Then
                strQuery &= " AND OPBillmast.OP_VISTNO = ? "
                objComm.Parameters.AddWithValue("?", consultationId.Trim())
            End If
            If docview = "Y" Then
                strQuery &= " AND scanresult.scan_doctorview ='Y'"
            End If


            If startDate <> "" Then
                strQuery &= " and OPBillmast.OPD_DATE BETWEEN TO_DATE (?, 'yyyy/mm/dd hh24:mi:ss') "
                objComm.Parameters.AddWithValue("?", startDate)
                strQuery &= " AND TO_DATE (?,'yyyy/mm/dd hh24:mi:ss')  "
                objComm.Parameters.AddWithValue("?", If(edate, ""))
                ' Closes the subquery without a rownum clause, so a date-range query returns every
                ' matching row, sorted by the 'yyyy-mm-dd' text in ascending order.
                strQuery &= " ORDER BY BMD_DATE ASC)  "
            Else

                ' Sorts newest first, closes the subquery and keeps the first ten rows, so the
                ' outer query returns the ten most recent outpatient results.
                strQuery &= " AND OPBillmast.OPD_DATE   <= TO_DATE (to_char(sysdate, 'dd/MM/yyyy hh24:mi:ss'),'dd/MM/yyyy hh24:mi:ss') ORDER BY BMD_DATE DESC ) WHERE  rownum <=  10 "
            End If

            objComm.CommandText = strQuery

            Using objReader As OleDbDataReader = objComm.ExecuteReader()
                dt.Load(objReader)
            End Using
            objConn.Close()
            Return dt
        Catch ex As Exception
            appInfo.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComm.Dispose()
            objConn.Dispose()
        End Try

    End Function
#End Region

#Region "Method: GetconsolidatedLabBillDetails(ByVal PATID As String, ByVal ConsulID As String) As DataTable"
    ''' <summary>
    ''' Lists the bill lines of one consultation's bills at one hospital, limited to product
    ''' categories with PCC_TYPE 'L'. Each line is joined through prodescription, progroup and
    ''' procategory to carry its product, group and category descriptions.
    ''' </summary>
    Public Function GetconsolidatedLabBillDetails(ByVal PATID As String, ByVal consulid As String, ByVal hospitalCode As String) As DataTable
        Dim appInfo As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm As New OleDbCommand
        Dim dt As New DataTable
        Dim strQuery As String = ""
        Try

            objConn.ConnectionString = appInfo.GetConnectionString()
            objConn.Open()
            objComm.Connection = objConn

            strQuery += "SELECT billmast.BM_NO, "
            ' Unlike the result lists, BMD_DATE here uses slashes ('yyyy/mm/dd').
            strQuery += "TO_CHAR(BILLMAST.BMD_DATE,'yyyy/mm/dd') BMD_DATE,"
            strQuery += "  billmast.BMC_SLNO, "
            strQuery += "  billdetl.PD_CODE, "
            strQuery += "   billmast.PT_NO,"
            strQuery += "   billmast.MH_CODE,"
            strQuery += "  billmast.PTC_NAME,"
            strQuery += "  prodescription.PD_CODE, "
            strQuery += "  prodescription.PDC_DESC, "
            strQuery += "  prodescription.PG_CODE, "
            strQuery += "  progroup.PGC_DESC, "
            strQuery += "  progroup.PC_CODE, "
            strQuery += "  procategory.pc_code, "
            strQuery += "  procategory.PCC_DESC, "
            strQuery += "  billdetl.BMC_CNT"

            strQuery += "  FROM billmast, "
            strQuery += "  billdetl, "
            strQuery += "  prodescription, "
            strQuery += "  procategory, "
            strQuery += "  progroup "
            strQuery += " WHERE billmast.BMC_SLNO   =billdetl.BMC_SLNO "
            strQuery += " AND billdetl.PD_CODE      =prodescription.PD_CODE "
            strQuery += " AND PRODESCRIPTION.PG_CODE=progroup.PG_CODE "
            strQuery += " AND progroup.PC_CODE      =procategory.PC_CODE "
            ' The category filter is fixed in the SQL text, so this method never returns bill
            ' lines from other category types.
            strQuery += " AND procategory.PCC_TYPE  ='L' "
            strQuery += " AND billdetl.OPC_SLNO     = ? "
            ' consulid is required: Nothing makes Trim throw, and the method returns Nothing. It
            ' is always the first bound parameter.
            objComm.Parameters.AddWithValue("?", consulid.Trim())
            ' PATID is optional, so the second parameter is either the patient number or the
            ' hospital code, depending on this branch.
            If PATID <> "" Then
                strQuery += " AND billmast.PT_NO     = ? "
                objComm.Parameters.AddWithValue("?", PATID.Trim())
            End If
            strQuery += " AND billmast.MH_CODE = ? "
            ' hospitalCode is always bound last and must not be Nothing, or Trim throws.
            objComm.Parameters.AddWithValue("?", hospitalCode.Trim())

            objComm.CommandText = strQuery

            Using objReader As OleDbDataReader = objComm.ExecuteReader()
                dt.Load(objReader)
            End Using
            objConn.Close()
            Return dt
        Catch ex As Exception
            appInfo.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComm.Dispose()
            objConn.Dispose()
        End Try

    End Function

#End Region

#Region "Method: Getconsultationid(ByVal consid As String, ByVal PATID As String) As DataTable"

    ''' <summary>
    ''' Returns vsc_slnouniq for a visit only when both the visit number and the patient number
    ''' match the same visitmast row. A visit that belongs to another patient gives an empty table.
    ''' </summary>
    Public Function Getconsultationid(ByVal consid As String, ByVal PATID As String) As DataTable
        Dim appInfo As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm As New OleDbCommand
        Dim dt As New DataTable
        Dim strQuery As String = ""

        Try
            objConn.ConnectionString = appInfo.GetConnectionString()
            objConn.Open()

            objComm.Connection = objConn

            strQuery &= " select vsc_slnouniq from visitmast where vsc_slno =  ? and pt_no = ? "
            ' Both arguments are required and bound in the order the placeholders appear (visit,
            ' then patient). A Nothing for either makes Trim throw, and the method returns
            ' Nothing.
            objComm.Parameters.AddWithValue("?", consid.Trim())
            objComm.Parameters.AddWithValue("?", PATID.Trim())
            objComm.CommandText = strQuery

            Using objReader As OleDbDataReader = objComm.ExecuteReader()
                dt.Load(objReader)
            End Using
            objConn.Close()
            Return dt
        Catch ex As Exception
            appInfo.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComm.Dispose()
            objConn.Dispose()
        End Try

    End Function

#End Region

#Region "Method: Getdoclist(ByVal doctorcode As String) As DataTable"
    ''' <summary>
    ''' Returns the profile of one doctor at one hospital, with speciality and hospital
    ''' descriptions. The doctor must have doc_status 'Y' and must be linked in doctor_multi with
    ''' doc_enablewebapp 'Y' for that hospital.
    ''' </summary>
    Public Function Getdoclist(ByVal doctorcode As String, ByVal hospitalcode As String) As DataTable
        Dim appInfo As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm As New OleDbCommand
        Dim dt As New DataTable
        Dim strQuery As String = ""
        Try

            objConn.ConnectionString = appInfo.GetConnectionString()
            objConn.Open()

            objComm.Connection = objConn

            strQuery += "SELECT D.DO_CODE, "
            strQuery += "  D.DOC_NAME, "
            strQuery += "  D.DOC_ALIAS, "
            strQuery += "  D.DOC_QUAL, "
            strQuery += "  D.DOC_IMAGEPATH, "
            strQuery += "  D.don_avgreview, "
            strQuery += "  D.don_reviewtotcount, "
            strQuery += "  dm.mh_code, "
            strQuery += "  m.MHC_DESC, "
            strQuery += "  m.MHC_ADD1, "
            strQuery += "  S.DP_CODE, "
            strQuery += "  S.SPC_DESC "
            strQuery += "FROM DOCTOR D, "
            strQuery += "  MULTIHOSPITAL m, "
            strQuery += "  speciality S , "
            strQuery += "  doctor_multi dm "
            strQuery += "WHERE D.SP_CODE         = S.SP_CODE "
            ' doctor_multi links a doctor to each hospital, so mh_code comes from that link row
            ' rather than from DOCTOR.
            strQuery += "AND D.do_code           = dm.do_code "
            strQuery += "AND dm.mh_code          = m.mh_code "
            strQuery += "AND D.doc_status        ='Y' "
            strQuery += "AND dm.doc_enablewebapp ='Y' "
            strQuery += "AND DM.MH_CODE          = ? "
            ' Both filters are always applied; If(...,"") binds a Nothing code as an empty string
            ' instead of dropping the condition, and neither value is trimmed.
            objComm.Parameters.AddWithValue("?", If(hospitalcode, ""))
            strQuery += "AND D.DO_CODE           = ? "
            objComm.Parameters.AddWithValue("?", If(doctorcode, ""))

            objComm.CommandText = strQuery

            Using objReader As OleDbDataReader = objComm.ExecuteReader()
                dt.Load(objReader)
            End Using
            objConn.Close()
            Return dt
        Catch ex As Exception
            appInfo.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComm.Dispose()
            objConn.Dispose()
        End Try
    End Function
#End Region

End Class
