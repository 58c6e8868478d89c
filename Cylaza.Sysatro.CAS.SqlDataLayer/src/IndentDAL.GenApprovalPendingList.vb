' Reads data for the generator-approval stage of indent requisitions from an Oracle database over
' OleDb, returning each result as a DataTable. Every public function opens its own connection from
' AppSettings, refreshes the class field sClinicalUser, builds SQL text whose ? placeholders are
' bound by position, loads the reader into a table and closes the connection. Multi-hospital
' filtering is switched on by GetHospitalSettings().CentralHospital (or by a flag argument in
' CountKey), and it adds both SQL conditions and parameters, so the two must stay in step. Any
' exception is logged through AppSettings.SaveTextToFile, and the function returns Nothing instead
' of throwing.
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports System.Web.HttpContext


Partial Public Class IndentDAL

#Region "Generator Approval"

    ''' <summary>
    ''' Lists requisition headers whose lines are department-approved (SRD_DEPAUTH 'Y') but still
    ''' awaiting generator approval (SRD_GENAUTH 'P', or 'N'/null), for the user's assigned outlets
    ''' and a date range. ReqType 'S' lists store requisitions joined to pstparam. 'P' lists
    ''' pharmacy requisitions, aliasing the pharmacy code and name to ST_CODE and Psc_desc so both
    ''' shapes share column names. Any other ReqType leaves SQL empty, ExecuteReader then throws,
    ''' and the result is Nothing.
    ''' </summary>
    Public Function PendingListForGenApproval(ByVal Fdate As Date, ByVal Tdate As Date, ByVal ReqType As String, ByVal MhCode As String, ByVal UserCode As String, ByVal outletcode As String) As DataTable
        Dim cnAdmin As New AppSettings
        Dim cmdListofRequests As New OleDbCommand
        Dim dt As New DataTable
        Dim cnOpen As New OleDbConnection()
        Dim SQL As String = ""
        Dim strDate As String = ""
        ' sSqlInHoc and sSqlInCen are assigned only in central-hospital mode; otherwise they stay
        ' Nothing, which VB concatenates as an empty string, so those filters simply drop out of
        ' the query.
        Dim sSqlInHoc As String, sSqlInCen As String
        Dim sMhcode As Boolean
        Dim SelectHoc As String
        Try

            cnOpen.ConnectionString = cnAdmin.GetConnectionString()
            cnOpen.Open()
            sClinicalUser = cnAdmin.GetClinicalUser()

            cmdListofRequests.Connection = cnOpen
            ' The dates go into the SQL as literals, formatted with the invariant culture to match
            ' the To_Date mask; the lower bound starts at 00:00:00 and the upper ends at 23:59:59,
            ' so equal Fdate and Tdate cover that whole day.
            strDate = " And STRMEDMAST.SRD_DATE >= To_Date('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "  00:00:00','dd/MM/yyyy hh24:mi:ss')"
            strDate += " And STRMEDMAST.SRD_DATE <=To_Date('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "  23:59:59','dd/MM/yyyy hh24:mi:ss')"

            'Added for MultiHospital

            sMhcode = GetHospitalSettings().CentralHospital

            ' Each ? in these fragments is matched by an AddWithValue call placed where the
            ' fragment is appended, because OleDb binds parameters by position, not by name.
            If sMhcode = True Then
                sSqlInCen = " and strmedmast.SRC_MHCODE  = ?"
                sSqlInHoc = " and strmeddetl.SDC_MHCODE = ?"
                ' Both variants of SelectHoc contain one ?, and MhCode is bound to it first in
                ' each query; in central mode the row's SRC_MHCODE is selected, otherwise the
                ' session HoCode is pasted in unquoted as a constant SRC_MHCODE column.
                SelectHoc = " ,(select initcap(MHC_DESC) MHC_DESC from multihospital where MH_code=?) MHC_DESC,strmedmast.SRC_MHCODE  "
            Else
                ' The session must hold HoCode: a missing entry makes ToString throw, which lands
                ' in the Catch and returns Nothing.
                SelectHoc = " ,(select initcap(hoc_name) MHC_DESC from hospital where ho_code=?) MHC_DESC," & Current.Session.Item("HoCode").ToString() & " SRC_MHCODE  "
            End If

            'If Requisition To Store
            If ReqType = "S" Then
                ' PARTITION BY 1 numbers the whole result as one group, so SRLNO runs from 1 to n
                ' in request-serial, then priority order.
                SQL = "select ROW_NUMBER( ) OVER (PARTITION BY 1 ORDER BY STRMEDMAST.SRC_SLNO,"
                SQL &= " STRMEDMAST.SRD_PRIORITY NULLS LAST )SRLNO,STRMEDMAST.SRC_REQUEST,STRMEDMAST.st_code,"
                SQL &= " STRMEDMAST.SRC_SLNO,SR_NO,to_char(SRD_DATE,'dd/mm/yyyy')SRD_DATE,"
                SQL &= " initcap(users.USC_NAME) USC_NAME ,nvl(STRMEDMAST.SRD_PRIORITY,'L')  SRD_PRIORITY, pstparam.Psc_desc,outlet.OUC_DESC,"
                ' ApprUser takes MIN(usc_name) over the department approvers of the request's
                ' lines, so when there are several approvers only the alphabetically first name is
                ' shown.
                SQL &= " STRMEDMAST.SRC_REQTO  " & SelectHoc & ",(select min(usc_name) from strmeddetl,users where strmeddetl.SRC_DEPAPPUSCODE=users.us_code "
                ' This AddWithValue sits mid-string because it binds the ? inside SelectHoc, the
                ' first placeholder in the text.
                cmdListofRequests.Parameters.AddWithValue("?", If(MhCode, ""))
                SQL &= " and strmeddetl.src_slno=strmedmast.src_slno) ApprUser from STRMEDMAST,pstparam,outlet,users "
                ' Only requests raised from outlets assigned to UserCode are considered, whatever
                ' outlet filter is added further down.
                SQL &= " WHERE STRMEDMAST.OU_CODE in ( select OU_CODE from assign_outlet where us_code=?) "
                cmdListofRequests.Parameters.AddWithValue("?", If(UserCode, ""))
                SQL &= " and STRMEDMAST.st_code=pstparam.ST_CODE and strmedmast.OU_CODE=outlet.OU_CODE  "
                SQL &= " AND STRMEDMAST.SRC_SLNO IN (   "
                ' A header qualifies when at least one of its uncancelled lines is
                ' department-approved with generator approval still 'P' or unset; a null
                ' SRD_GENAUTH counts as 'N'.
                SQL &= "     SELECT SRC_SLNO FROM STRMEDDETL WHERE NVL(STRMEDDETL.SRD_DEPAUTH,'N') ='Y' AND NVL(STRMEDDETL.SRD_GENAUTH,'N') IN ('P','N') "
                SQL &= "      AND NVL(STRMEDDETL.SRC_CANCEL,'N')='N' " & sSqlInHoc & " )  "
                If sMhcode = True Then
                    cmdListofRequests.Parameters.AddWithValue("?", If(MhCode, ""))
                End If
                ' The outer join on USERS keeps requests whose US_CODE has no user row, with a
                ' null USC_NAME; the pharmacy branch uses an inner join, so such rows do not
                ' appear there.
                SQL &= " AND STRMEDMAST.US_CODE=USERS.US_CODE(+) "
                SQL &= " and NVL(STRMEDMAST.SRC_CLOSE,'N') ='N' "
                SQL &= " AND NVL(STRMEDMAST.SRC_CANCEL,'N')='N'  "
                SQL &= " " & strDate & "    "
                SQL &= "  " & sSqlInCen
                If sMhcode = True Then
                    cmdListofRequests.Parameters.AddWithValue("?", If(MhCode, ""))
                End If
                ' 'ALL' widens the outlet filter to active outlets assigned to the user for module
                ' IT (a null module counts as IT), limited to MhCode in central mode; any other
                ' value is compared to OU_CODE exactly.
                If outletcode = "ALL" Then
                    SQL &= " and strmedmast.ou_code in ( "
                    SQL &= " SELECT OUTLET.OU_CODE "
                    SQL &= "    FROM OUTLET,ASSIGN_OUTLET "
                    SQL &= "   WHERE     OUTLET.OUC_STATUS = 'Y'  "
                    SQL &= "   AND  OUTLET.OU_CODE=ASSIGN_OUTLET.OU_CODE  "
                    SQL &= "   AND  NVL(ASSIGN_OUTLET.OUC_CMODULE,'IT')='IT'  "
                    If sMhcode = True Then

                        SQL &= "         AND OUC_MHCODE = ? "
                        cmdListofRequests.Parameters.AddWithValue("?", If(MhCode, ""))
                    End If
                    SQL &= "         AND ASSIGN_OUTLET.US_CODE = ? "
                    cmdListofRequests.Parameters.AddWithValue("?", If(UserCode, ""))
                    SQL &= " ) "
                Else
                    SQL &= " and strmedmast.ou_code = ? "
                    cmdListofRequests.Parameters.AddWithValue("?", If(outletcode, ""))
                End If
                ' Requests carrying an SRC_REQSTCODE are left out.
                SQL &= " AND STRMEDMAST.SRC_REQSTCODE IS NULL "
                SQL &= " order by STRMEDMAST.SRC_SLNO,strmedmast.SRD_PRIORITY desc"
            End If
            'If Requisition To Pharmacy
            If ReqType = "P" Then
                ' Same shape as the store query: SRC_PHACODE and PHC_NAME are aliased to ST_CODE
                ' and Psc_desc so callers read one set of column names.
                SQL = "select ROW_NUMBER( ) OVER (PARTITION BY 1 ORDER BY STRMEDMAST.SRC_SLNO,"
                SQL &= " STRMEDMAST.SRD_PRIORITY NULLS LAST )SRLNO,STRMEDMAST.SRC_REQUEST,STRMEDMAST.SRC_PHACODE ST_CODE,STRMEDMAST.SRC_REQTO,"
                SQL &= " STRMEDMAST.SRC_SLNO,SR_NO,to_char(SRD_DATE,'dd/mm/yyyy')SRD_DATE,"
                SQL &= " users.USC_NAME,  nvl(STRMEDMAST.SRD_PRIORITY,'L')SRD_PRIORITY,pharmacy.PHC_NAME Psc_desc,outlet.OUC_DESC " & SelectHoc & ",(select min(usc_name) from strmeddetl,users where strmeddetl.SRC_DEPAPPUSCODE=users.us_code "
                cmdListofRequests.Parameters.AddWithValue("?", If(MhCode, ""))
                SQL &= " and strmeddetl.src_slno=strmedmast.src_slno) ApprUser  from "
                SQL &= " STRMEDMAST,Pharmacy,outlet,users   "
                SQL &= " WHERE STRMEDMAST.OU_CODE in (select OU_CODE from assign_outlet where us_code=?) "
                cmdListofRequests.Parameters.AddWithValue("?", If(UserCode, ""))
                SQL &= " and STRMEDMAST.SRC_PHACODE=pharmacy.PH_CODE and strmedmast.OU_CODE=outlet.OU_CODE  "
                SQL &= " AND STRMEDMAST.US_CODE=USERS.US_CODE  "
                SQL &= "     AND STRMEDMAST.SRC_SLNO IN (   "
                SQL &= "     SELECT DISTINCT SRC_SLNO FROM STRMEDDETL WHERE NVL(STRMEDDETL.SRD_DEPAUTH,'N')='Y' AND NVL(STRMEDDETL.SRD_GENAUTH,'N') IN ('P','N')  "
                SQL &= "      AND NVL(STRMEDDETL.SRC_CANCEL,'N')='N' " & sSqlInHoc & " ) "
                If sMhcode = True Then
                    cmdListofRequests.Parameters.AddWithValue("?", If(MhCode, ""))
                End If
                SQL &= " and NVL(STRMEDMAST.SRC_CLOSE,'N')='N' and nvl(STRMEDMAST.SRC_CANCEL,'N')='N' "
                ' The date literals carry no ?, so only sSqlInCen's placeholder needs the MhCode
                ' bound just below.
                SQL &= " " & strDate & " " & sSqlInCen & " "
                If sMhcode = True Then
                    cmdListofRequests.Parameters.AddWithValue("?", If(MhCode, ""))
                End If
                If outletcode = "ALL" Then
                    SQL &= " and strmedmast.ou_code in ( "
                    SQL &= " SELECT OUTLET.OU_CODE "
                    SQL &= "    FROM OUTLET,ASSIGN_OUTLET "
                    SQL &= "   WHERE     OUTLET.OUC_STATUS = 'Y'  "
                    SQL &= "   AND  OUTLET.OU_CODE=ASSIGN_OUTLET.OU_CODE  "
                    SQL &= "   AND  NVL(ASSIGN_OUTLET.OUC_CMODULE,'IT')='IT'  "
                    If sMhcode = True Then
                        SQL &= "         AND OUC_MHCODE = ? "
                        cmdListofRequests.Parameters.AddWithValue("?", If(MhCode, ""))
                    End If
                    SQL &= "         AND ASSIGN_OUTLET.US_CODE = ? "
                    cmdListofRequests.Parameters.AddWithValue("?", If(UserCode, ""))
                    SQL &= " ) "
                Else
                    SQL &= " and strmedmast.ou_code = ? "
                    cmdListofRequests.Parameters.AddWithValue("?", If(outletcode, ""))
                End If
                SQL &= " AND STRMEDMAST.SRC_REQSTCODE IS NULL "
                SQL &= " order by STRMEDMAST.SRC_SLNO,strmedmast.SRD_PRIORITY  desc "
            End If


            ' If ReqType was neither 'S' nor 'P', CommandText is empty here and ExecuteReader
            ' throws.
            cmdListofRequests.CommandText = SQL
            Using dr = cmdListofRequests.ExecuteReader
                ' DataTable.Load pulls every row before the reader is disposed, so the returned
                ' table stays usable after the connection closes.
                dt.Load(dr)
            End Using

            cnOpen.Close()
            Return dt
        Catch exp As Exception
            ' The log text includes Current.Request.RawUrl, so this path runs within a web
            ' request; callers must treat Nothing as a failure rather than as an empty list.
            cnAdmin.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & _
                            " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & _
                            Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            ' Disposal runs on success and failure alike, so the connection is released even when
            ' Open or the query throws.
            cmdListofRequests.Dispose()
            cnOpen.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the intentauth rows for one requisition serial and returns a one-row table with the
    ''' column countval, where 0 means there are none. The hospital filter is added only when
    ''' multihos is exactly "Y" (a case-sensitive comparison), independent of CentralHospital.
    ''' </summary>
    Public Function CountKey(ByVal srcslno As String, ByVal multihos As String, ByVal mhcode As String) As DataTable
        Dim cnAdmin As New AppSettings
        Dim cmdListofRequests As New OleDbCommand
        Dim dt As New DataTable
        Dim cnOpen As New OleDbConnection()
        Dim strQuery As String = ""
        Dim strautdt As String = ""
        Try
            cnOpen.ConnectionString = cnAdmin.GetConnectionString()
            cnOpen.Open()
            sClinicalUser = cnAdmin.GetClinicalUser()

            cmdListofRequests.Connection = cnOpen

            strQuery = "select Count(*) countval  from  intentauth  where SRC_SLNO =? "
            cmdListofRequests.Parameters.AddWithValue("?", If(srcslno, ""))

            'Added for Multihospital


            If multihos = "Y" Then
                strQuery = strQuery & " And  Iac_Mhcode = ?"
                cmdListofRequests.Parameters.AddWithValue("?", If(mhcode, ""))
            End If

            cmdListofRequests.CommandText = strQuery

            Using dr = cmdListofRequests.ExecuteReader
                dt.Load(dr)
            End Using

            cnOpen.Close()
            Return dt
        Catch exp As Exception
            cnAdmin.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & _
                            " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & _
                            Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            cmdListofRequests.Dispose()
            cnOpen.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active outlets (Ou_Code, and Ouc_Desc in initial capitals) sorted by that display
    ''' text, restricted to Mhcode only when the site runs as a central hospital; otherwise Mhcode
    ''' is ignored.
    ''' </summary>
    Public Function FillOutlet(ByVal Mhcode As String) As DataTable
        Dim cnAdmin As New AppSettings
        Dim cmdListofRequests As New OleDbCommand
        Dim dt As New DataTable
        Dim cnOpen As New OleDbConnection()
        Dim strQuery As String = ""
        Dim strautdt As String = ""
        Try
            cnOpen.ConnectionString = cnAdmin.GetConnectionString()
            cnOpen.Open()
            sClinicalUser = cnAdmin.GetClinicalUser()

            cmdListofRequests.Connection = cnOpen
            strQuery = "Select Ou_Code,Initcap(Ouc_Desc) Ouc_Desc From Outlet Where  Ouc_Status = 'Y' "
            If GetHospitalSettings().CentralHospital = True Then
                strQuery = strQuery + "  AND Ouc_Mhcode  = ?  "
                cmdListofRequests.Parameters.AddWithValue("?", If(Mhcode, ""))
            End If
            strQuery = strQuery & " Order By Initcap(Ouc_Desc) "
            cmdListofRequests.CommandText = strQuery
            Using dr = cmdListofRequests.ExecuteReader
                dt.Load(dr)
            End Using

            cnOpen.Close()
            Return dt
        Catch exp As Exception
            cnAdmin.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & _
                            " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & _
                            Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            cmdListofRequests.Dispose()
            cnOpen.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists open requisitions still waiting for department approval (header SRD_DEPAUTH 'N' or
    ''' null), not cancelled and without SRC_REQSTCODE, for the user's outlets and date range;
    ''' ReqType 'S' or 'P' selects store or pharmacy requests by SRC_REQTO. An empty Outlet_Code
    ''' means every active IT outlet assigned to the user, and a Nothing Outlet_Code throws at
    ''' Length, so the function returns Nothing.
    ''' </summary>
    Public Function GetRequisitionDetails(ByVal Fdate As Date, ByVal Tdate As Date, ByVal Outlet_Code As String, _
                                          ByVal User_Code As String, ByVal ReqType As String, ByVal Mhcode As String, Optional sfilter As String = "") As DataTable

        Dim cnAdmin As New AppSettings
        Dim cmdListofRequests As New OleDbCommand
        Dim dt As New DataTable
        Dim cnOpen As New OleDbConnection()
        Dim SQL As String = ""
        Dim strDate As String = ""
        Dim sMHEnabled As Boolean
        Dim objDbFunctions As New ClassDbFunctions
        Try
            cnOpen.ConnectionString = cnAdmin.GetConnectionString()
            cnOpen.Open()
            sClinicalUser = cnAdmin.GetClinicalUser()

            cmdListofRequests.Connection = cnOpen

            'Added for MultiHospital

            sMHEnabled = GetHospitalSettings().CentralHospital

            'If Request is to Store
            If ReqType = "S" Then
                ' Rows are numbered by date newest-first, but the final ORDER BY is date
                ' ascending, so srlno counts down the list: three rows dated day 1, 2 and 3 come
                ' out in that order with srlno 3, 2 and 1.
                SQL = "  select row_number () over (partition by 1 order by strmedmast.srd_date desc) "
                SQL &= "  srlno, "
                SQL &= "  strmedmast.src_slno, "
                SQL &= "  strmedmast.sr_no sr_no, "
                SQL &= "  to_char(strmedmast.srd_date, 'dd/mm/yyyy') srd_date, "
                SQL &= "  strmedmast.st_code, "
                SQL &= "  strmedmast.src_request, "
                SQL &= "  initcap (pstparam.psc_desc) psc_desc , "
                SQL &= "  nvl( srd_priority,'L') srd_priority , "
                SQL &= "  outlet.ouc_desc, "
                SQL &= "  strmedmast.src_reqto,strmedmast.ou_code, "

                If sMHEnabled = True Then
                    SQL &= "STRMEDMAST.SRC_MHCODE,( SELECT INITCAP(MHC_DESC) MHC_DESC FROM MULTIHOSPITAL WHERE MH_CODE=STRMEDMAST.SRC_MHCODE ) "
                Else
                    ' Non-central mode quotes and trims the session HoCode as SRC_MHCODE and takes
                    ' the clinic name from HOSPITAL with no filter; as a scalar subquery, that
                    ' select must return at most one row.
                    SQL &= "'" & Current.Session.Item("HoCode").ToString().Trim() & "' SRC_MHCODE,( SELECT INITCAP(HOC_NAME) MHC_DESC FROM HOSPITAL )  "
                End If
                ' CLINIC is the alias for whichever name subquery was appended just above.
                SQL &= "  CLINIC "
                SQL &= "  from strmedmast, pstparam, outlet   "
                SQL &= "  where   strmedmast.ou_code in (select ou_code "
                SQL &= "      from assign_outlet "
                SQL &= "      where us_code = ?) "
                cmdListofRequests.Parameters.AddWithValue("?", If(User_Code, ""))
                SQL &= "  and strmedmast.st_code = pstparam.st_code "
                SQL &= "  and strmedmast.ou_code = outlet.ou_code "
                SQL &= "         and nvl(strmedmast.src_close,'N') = 'N' "
                ' The pattern passed to GetDateString must produce text matching the 'dd/MM/yyyy'
                ' part of the To_Date mask.
                SQL &= "         and strmedmast.srd_date >=To_Date('" & objDbFunctions.GetDateString(Fdate, "dd/MM/yyyy") & "  00:00:00','dd/MM/yyyy hh24:mi:ss') "
                SQL &= "         and strmedmast.srd_date <= To_Date('" & objDbFunctions.GetDateString(Tdate, "dd/MM/yyyy") & "  23:59:59','dd/MM/yyyy hh24:mi:ss') "
                ' In the store query the hospital ? comes after the date literals, and the order
                ' of AddWithValue calls follows the text.
                If sMHEnabled = True Then
                    SQL &= "         and strmedmast.src_mhcode = ? "
                    cmdListofRequests.Parameters.AddWithValue("?", If(Mhcode, ""))
                End If
                SQL &= "  and nvl (strmedmast.src_cancel, 'N') = 'N' "
                ' SRC_REQTO is fixed per branch, so ReqType both picks the joined table and
                ' filters the requests.
                SQL &= "  and strmedmast.src_reqto = 'S' "
                SQL &= "  AND NVL(STRMEDMAST.SRD_DEPAUTH,'N')='N' "
                SQL &= " AND STRMEDMAST.SRC_REQSTCODE IS NULL "
                If Outlet_Code.Length() = 0 Then
                    SQL &= " and strmedmast.ou_code in ( "
                    SQL &= " SELECT OUTLET.OU_CODE "
                    SQL &= "    FROM OUTLET,ASSIGN_OUTLET "
                    SQL &= "   WHERE     OUTLET.OUC_STATUS = 'Y'  "
                    SQL &= "   AND  OUTLET.OU_CODE=ASSIGN_OUTLET.OU_CODE  "
                    SQL &= "   AND  NVL(ASSIGN_OUTLET.OUC_CMODULE,'IT')='IT'  "
                    If sMHEnabled = True Then
                        SQL &= "         AND OUC_MHCODE = ? "
                        cmdListofRequests.Parameters.AddWithValue("?", If(Mhcode, ""))
                    End If
                    SQL &= "         AND ASSIGN_OUTLET.US_CODE = ? "
                    cmdListofRequests.Parameters.AddWithValue("?", If(User_Code, ""))
                    SQL &= " ) "
                Else
                    SQL &= " and strmedmast.ou_code = ? "
                    ' Outlet_Code is non-empty here because the Length check above found it so.
                    cmdListofRequests.Parameters.AddWithValue("?", Outlet_Code)
                End If
            End If

            'If Request is to Pharmacy

            If ReqType = "P" Then

                ' Uses &= on SQL that is still empty, since 'S' and 'P' exclude each other; this
                ' query adds src_type, which the store query lacks, so the column set depends on
                ' ReqType.
                SQL &= "  select row_number () over (partition by 1 order by strmedmast.srd_date desc) "
                SQL &= "    srlno, "
                SQL &= "    strmedmast.src_slno, "
                SQL &= "    strmedmast.sr_no  sr_no , "
                SQL &= "    to_char (strmedmast.srd_date, 'dd/mm/yyyy') srd_date, "
                SQL &= "    strmedmast.src_phacode st_code, "
                SQL &= "    strmedmast.src_request, "
                SQL &= "    initcap(pharmacy.phc_name) psc_desc, "
                SQL &= "    strmedmast.src_type  ,  nvl(srd_priority,'L') srd_priority , "
                SQL &= "    outlet.ouc_desc, "
                SQL &= "    strmedmast.src_reqto,strmedmast.ou_code, "

                If sMHEnabled = True Then
                    SQL &= "STRMEDMAST.SRC_MHCODE,( SELECT INITCAP(MHC_DESC) MHC_DESC FROM MULTIHOSPITAL WHERE MH_CODE=STRMEDMAST.SRC_MHCODE ) "
                Else
                    SQL &= "'" & Current.Session.Item("HoCode").ToString().Trim() & "' SRC_MHCODE,( SELECT INITCAP(HOC_NAME) MHC_DESC FROM HOSPITAL )  "
                End If
                SQL &= "  CLINIC "
                SQL &= "    from strmedmast, pharmacy, outlet "
                SQL &= "    where strmedmast.ou_code in (select ou_code "
                SQL &= "           from assign_outlet "
                SQL &= "           where us_code = ? ) "
                cmdListofRequests.Parameters.AddWithValue("?", If(User_Code, ""))
                SQL &= "    and strmedmast.src_phacode = pharmacy.ph_code "
                SQL &= "    and strmedmast.ou_code = outlet.ou_code "
                SQL &= "         and nvl(strmedmast.src_close,'N') = 'N' "

                ' Here the hospital ? is appended before the dates, the reverse of the store
                ' query; both orders work because the dates are literals with no placeholder.
                If sMHEnabled = True Then
                    SQL &= "     and strmedmast.src_mhcode = ? "
                    cmdListofRequests.Parameters.AddWithValue("?", If(Mhcode, ""))
                End If

                SQL &= "         and strmedmast.srd_date >=To_Date('" & objDbFunctions.GetDateString(Fdate, "dd/MM/yyyy") & "  00:00:00','dd/MM/yyyy hh24:mi:ss') "
                SQL &= "         and strmedmast.srd_date <= To_Date('" & objDbFunctions.GetDateString(Tdate, "dd/MM/yyyy") & "  23:59:59','dd/MM/yyyy hh24:mi:ss') "

                SQL &= "         and nvl (strmedmast.src_cancel, 'N') = 'N' "
                SQL &= "         and strmedmast.src_reqto = 'P' "
                SQL &= "         AND NVL(STRMEDMAST.SRD_DEPAUTH,'N')='N' "
                SQL &= "         AND STRMEDMAST.SRC_REQSTCODE IS NULL "

                If Outlet_Code.Length() = 0 Then
                    SQL &= " and strmedmast.ou_code in ( "
                    SQL &= " SELECT OUTLET.OU_CODE "
                    SQL &= "    FROM OUTLET,ASSIGN_OUTLET "
                    SQL &= "   WHERE     OUTLET.OUC_STATUS = 'Y'  "
                    SQL &= "   AND  OUTLET.OU_CODE=ASSIGN_OUTLET.OU_CODE  "
                    SQL &= "   AND  NVL(ASSIGN_OUTLET.OUC_CMODULE,'IT')='IT'  "
                    If sMHEnabled = True Then
                        SQL &= "         AND OUC_MHCODE = ? "
                        cmdListofRequests.Parameters.AddWithValue("?", If(Mhcode, ""))
                    End If
                    SQL &= "         AND ASSIGN_OUTLET.US_CODE = ? "
                    cmdListofRequests.Parameters.AddWithValue("?", If(User_Code, ""))
                    SQL &= " ) "
                Else
                    SQL &= " and strmedmast.ou_code = ? "
                    cmdListofRequests.Parameters.AddWithValue("?", Outlet_Code)
                End If

            End If
            ' The ORDER BY is appended for every ReqType; with any other value SQL holds only this
            ' clause, so the query fails and Nothing is returned.
            SQL &= " order by strmedmast.srd_date asc "
            cmdListofRequests.CommandText = SQL
            Using dr = cmdListofRequests.ExecuteReader
                dt.Load(dr)
            End Using

            cnOpen.Close()
            Return dt
        Catch exp As Exception
            cnAdmin.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & _
                            " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & _
                            Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            cmdListofRequests.Dispose()
            cnOpen.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the item lines of one requisition that are neither approved nor rejected
    ''' (SRD_DEPAUTH not 'Y' or 'R', with null counted as 'N'), with item, category, unit and
    ''' stock-on-hand details. SrcReqTo 'S' reads stock from pstmeddetl for store StCode; any other
    ''' value treats StCode as a pharmacy code and reads PHAMEDDETL. The last column is psc_desc for
    ''' stores and phc_name for pharmacies.
    ''' </summary>
    Public Function ApproveDetails(ByVal SrcSlno As String, ByVal StCode As String, ByVal SrcReqTo As String) As DataTable
        Dim cnAdmin As New AppSettings
        Dim cmdListofRequests As New OleDbCommand
        Dim dt As New DataTable
        Dim cnOpen As New OleDbConnection()
        Dim SQL As String = ""
        Dim strDate As String = ""
        Try
            cnOpen.ConnectionString = cnAdmin.GetConnectionString()
            cnOpen.Open()
            sClinicalUser = cnAdmin.GetClinicalUser()

            cmdListofRequests.Connection = cnOpen
            If SrcReqTo = "S" Then

                ' Each Decode yields the text 'True' or 'False'; because 'Y' and 'R' are filtered
                ' out, only Pending ('P') or Deffered ('D') can be 'True', and a line still at 'N'
                ' gives all four as 'False'. SRN_QOH is rounded but SRN_QTY is truncated, so a
                ' value of 2.456 shows as 2.46 and 2.45 respectively. Store lines with a non-zero
                ' SRN_CANQTY are excluded.
                SQL = " SELECT ROW_NUMBER( ) OVER (PARTITION BY 1 ORDER BY MEDDESC.ITC_DESC) SRLNO, " & _
                        " STRMEDDETL.SRC_SLNO,STRMEDDETL.SR_NO,STRMEDDETL.IT_CODE," & _
                        " round(STRMEDDETL.SRN_QOH,2)SRN_QOH , trunc(STRMEDDETL.SRN_QTY,2) SRN_QTY ," & _
                        "STRMEDDETL.SRN_REMARK , " & _
                        " MEDCATEGORY.MCC_DESC, MEDDESC.ITC_DESC,MEDDESC.ITC_ALIAS,MEDDESC.IT_CODE, " & _
                        " pstmeddetl.ITN_QOH, uom.UNC_ALIAS, " & _
                        " Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'Y','True','False') Approved, " & _
                        " Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'P','True','False') Pending, " & _
                        " Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'R','True','False') Rejected, " & _
                        " Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'D','True','False') Deffered , " & _
                        " initcap(pstparam.psc_desc) psc_desc " & _
                        " FROM strmedmast, STRMEDDETL, MEDDESC, MEDCATEGORY, pstmeddetl, uom , pstparam " & _
                        " WHERE strmedmast.SRC_SLNO = strmeddetl.SRC_SLNO " & _
                        " and uom.UN_CODE=meddesc.UN_CODE " & _
                        " and STRMEDDETL.IT_CODE= MEDDESC.IT_CODE " & _
                        " and MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE " & _
                        " and STRMEDDETL.IT_CODE=pstmeddetl.IT_CODE  " & _
                        " and pstmeddetl.ST_CODE(+) =strmedmast.ST_CODE   " & _
                        " AND STRMEDDETL.SRC_SLNO =?" & _
                        " and (Nvl(STRMEDDETL.SRD_DEPAUTH,'N') Not In( 'Y','R')) and Nvl(STRMEDDETL.SRN_CANQTY,0)= 0  " & _
                        " and pstparam.st_code = strmedmast.st_code " & _
                        " AND pstparam.st_code = ?  order by MEDDESC.ITC_DESC "
                ' Bound in text order: SRC_SLNO precedes st_code in the store query.
                cmdListofRequests.Parameters.AddWithValue("?", If(SrcSlno, ""))
                cmdListofRequests.Parameters.AddWithValue("?", If(StCode, ""))
            Else
                ' Pharmacy lines follow Srn_order and truncate both quantities, and SRN_CANQTY is
                ' not checked in this branch.
                SQL = "SELECT ROW_NUMBER( ) OVER (PARTITION BY 1 ORDER BY STRMEDDETL.Srn_order) SRLNO, " & _
                " STRMEDDETL.SRC_SLNO,STRMEDDETL.SR_NO,STRMEDDETL.IT_CODE," & _
                " trunc(STRMEDDETL.SRN_QOH,2) SRN_QOH , trunc(STRMEDDETL.SRN_QTY,2) SRN_QTY ,STRMEDDETL.SRN_REMARK, " & _
                " MEDCATEGORY.MCC_DESC,MEDDESC.ITC_DESC,MEDDESC.ITC_ALIAS,MEDDESC.IT_CODE,PHAMEDDETL.ITN_QOH," & _
                " uom.UNC_ALIAS, " & _
                " Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'Y','True','False') Approved, " & _
                " Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'P','True','False') Pending, " & _
                " Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'R','True','False') Rejected, " & _
                " Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'D','True','False') Deffered, " & _
                " initcap(pharmacy.phc_name) phc_name " & _
                " FROM strmedmast, STRMEDDETL, MEDDESC, MEDCATEGORY, pharmacy, PHAMEDDETL, " & _
                " uom   " & _
                "WHERE(strmedmast.SRC_SLNO = strmeddetl.SRC_SLNO And uom.UN_CODE = meddesc.UN_CODE)" & _
                " and STRMEDDETL.IT_CODE= MEDDESC.IT_CODE and MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE " & _
                " AND STRMEDDETL.IT_CODE=PHAMEDDETL.IT_CODE(+)" & _
                " AND pharmacy.ph_code = ? " & _
                " AND pharmacy.ou_code = PHAMEDDETL.ou_code " & _
                "  AND STRMEDDETL.SRC_SLNO =? " & _
                " and (Nvl(STRMEDDETL.SRD_DEPAUTH,'N') Not In( 'Y','R'))  " & _
                " and strmedmast.src_phacode = pharmacy.ph_code  " & _
                " order by STRMEDDETL.Srn_order "
                ' Here pharmacy.ph_code comes before SRC_SLNO in the text, so StCode is added
                ' first; swapping these two calls would bind each value to the other column.
                cmdListofRequests.Parameters.AddWithValue("?", If(StCode, ""))
                cmdListofRequests.Parameters.AddWithValue("?", If(SrcSlno, ""))
            End If

            cmdListofRequests.CommandText = SQL
            Using dr = cmdListofRequests.ExecuteReader
                dt.Load(dr)
            End Using

            cnOpen.Close()
            Return dt
        Catch exp As Exception
            cnAdmin.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & _
                            " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & _
                            Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            cmdListofRequests.Dispose()
            cnOpen.Dispose()
        End Try
    End Function

#End Region

End Class
