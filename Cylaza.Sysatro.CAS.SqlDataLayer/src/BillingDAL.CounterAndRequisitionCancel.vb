' Reads active counters, hospital rows and unbilled procedure requisitions, and cancels a
' requisition together with its unmarked detail lines. Each method opens its own OleDb connection
' from AppSettings and binds values to positional "?" markers. On any exception it logs through
' SaveTextToFile and returns Nothing, so callers must tell Nothing (failure) apart from an empty
' table or count. GetPatientBillAsDt is the one query that splices caller-supplied SQL text into
' its statement. BL_PendRequisitionCancel runs several statements on one command, clearing the
' parameters before each, and reads the user code from the web session.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class BillingDAL

    ''' <summary>
    ''' Returns active counters (CNC_STATUS 'Y') whose BCC_MHCODE equals the given code, sorted by
    ''' description.
    ''' </summary>
    Public Function GetCounter(ByVal MHoCode As String) As DataTable
        Dim dt As New DataTable
        Dim strSQLQuery As String = ""
        Dim objAppSettings As New AppSettings
        Dim Cn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim funCall As New ClassDbFunctions
        Try
            'open connect
            Cn.ConnectionString = objAppSettings.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn

            strSQLQuery = " select CN_CODE ,CNC_DESC,BCC_OPCNCODE  from Blcounter "
            strSQLQuery = strSQLQuery & "where CNC_STATUS ='Y' and BCC_MHCODE = ? order by  CNC_DESC"

            Cmd.CommandText = strSQLQuery
            ' A Nothing code is bound as "", which Oracle reads as NULL, so "= ?" matches no row
            ' and an empty table comes back.
            Cmd.Parameters.AddWithValue("?", If(MHoCode, ""))
            Using Dr = Cmd.ExecuteReader
                dt.Load(Dr)
            End Using
            Return dt
        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the MULTIHOSPITAL rows whose code equals HoCode. As in GetCounter, a Nothing code
    ''' yields an empty table.
    ''' </summary>
    Public Function GetHospital(ByVal HoCode As String) As DataTable
        Dim dt As New DataTable
        Dim strSQLQuery As String = ""
        Dim objAppSettings As New AppSettings
        Dim Cn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim funCall As New ClassDbFunctions
        Try
            'open connect
            Cn.ConnectionString = objAppSettings.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn

            strSQLQuery = " select MH_CODE ,MHC_DESC   from MULTIHOSPITAL where MH_CODE= ?   order by MHC_DESC"

            Cmd.CommandText = strSQLQuery
            Cmd.Parameters.AddWithValue("?", If(HoCode, ""))
            Using Dr = Cmd.ExecuteReader
                dt.Load(Dr)
            End Using
            Return dt
        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists procedure requisitions that are neither billed (BMC_SLNO null) nor cancelled, as one
    ''' UNION ALL of an outpatient half and an inpatient half. The outpatient half takes rows with
    ''' no IP_NO and reads the patient from PATIENT; the inpatient half joins IPADMISS by IP_NO.
    ''' sFilterConditions is appended to both halves, so it must begin with a connector such as AND
    ''' and use only columns valid in both. A Nothing filter makes ToUpper throw, and the method
    ''' returns Nothing.
    ''' </summary>
    Public Function GetPatientBillAsDt(ByVal sFilterConditions As String, ByVal chk As String) As DataTable

        Dim dt As New DataTable

        Dim sSQLQuery As String = ""
        Dim objAppSettings As New AppSettings()
        Dim sIpstatus As String = ""
        Dim sIPCondition As String = ""
        Dim sOPCondition As String = ""
        Dim Cn As New OleDbConnection()
        Dim Cmd As New OleDbCommand()
        Dim funCall As New ClassDbFunctions()

        Try
            ' Each half gets a constant predicate that is always true or always false. For "OP",
            ' 'O'='O' keeps the outpatient half and 'I'='O' empties the inpatient half. The match
            ' is case-sensitive, so "all" must be lowercase. Any other value leaves both
            ' conditions empty, which returns both halves, as "all" does.
            Select Case True
                Case chk = "OP"
                    sOPCondition = " AND 'O'='O' "
                    sIPCondition = " AND 'I'='O' "
                Case chk = "IP"
                    sOPCondition = " AND 'O'='I' "
                    sIPCondition = " AND 'I'='I' "
                Case chk = "all"
                    sOPCondition = " AND 'O'='O' "
                    sIPCondition = " AND 'I'='I' "

            End Select

            ' A trailing " AND" in any case is cut off, so a filter ending in "PT_NO = 'X' AND"
            ' becomes one ending in "PT_NO = 'X'" and stays valid SQL.
            If Right(sFilterConditions.ToUpper(), 4) = " AND" Then
                sFilterConditions = sFilterConditions.Substring(0, sFilterConditions.Length - 4)
            End If
            Cn.ConnectionString = objAppSettings.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn

            ' The outer SELECT wraps the union so that the ORDER BY sorts both halves together.
            sSQLQuery = " SELECT * FROM ("
            sSQLQuery &= "   SELECT '' PAC_REJECT, patient.PTC_PATIENTIMAGENAME as PtPhoto,patprocdreqmst.ou_CODE,patprocdreqmst.PT_NO,to_char(patprocdreqmst.pRD_DATE,'dd/mm/yyyy') PRD_DATE, INITCAP(OUTLET.OUC_DESC)OUC_DESC ,   "
            sSQLQuery &= "  patprocdreqmst.pR_SLNO pR_SLNO,initcap(patient.PTC_PTNAME) PTC_PTNAME,  ''ch,'N' typ,'' print,  nvl(PRC_PRIORITY,'L')PRC_PRIORITY,'OP' ptc_type,' ' pttype, "
            ' A requisition without an ordered time shows its request date in PRD_ORDERED_DATE
            ' instead.
            sSQLQuery &= "  patprocdreqmst.INS_SLNO, '' lb_CODE,initcap ((select sac_alias from salutation where salutation.sa_code  = doctor.sa_code) || ' ' || doctor.DOC_NAME ) DOC_NAME,DOCTOR.DO_CODE ,to_char(nvl(PRD_ORDERED_DATE,patprocdreqmst.pRD_DATE),'dd/mm/yyyy hh:mi:ss AM') PRD_ORDERED_DATE, "
            ' crtype is 'A' when INS_SLNO is null and 'R' for any other value except the literal
            ' 'A'.
            sSQLQuery &= "  SALUTATION.SAC_ALIAS ,patprocdreqmst.pk_code, nvl(patient.ptc_inhouse,'N')ptc_inhouse  ,(select INITCAP(OUTLET.OUC_DESC)  from outlet where OUTLET.OU_CODE (+)=PATPROCDREQMST.LB_CODE )outlets,packagemaster.pkc_desc,NVL(PATIENT.PTC_PTTYPE,'NO')PTC_PTTYPE,NULL paytype,DECODE( NVL(patprocdreqmst.ins_slno,'A'),'A','A','R') crtype FROM patprocdreqmst,patient,doctor,OUTLET,salutation,packagemaster "
            sSQLQuery &= "  WHERE   patprocdreqmst.BMC_SLNO IS NULL   AND patprocdreqmst.PT_NO = patient.PT_NO and  doctor.do_code = patprocdreqmst.do_code and OUTLET.OU_CODE (+)= patprocdreqmst.ou_CODE and PATIENT.SA_CODE = SALUTATION.SA_CODE and patprocdreqmst.PRC_CANCEL IS NULL AND  "
            sSQLQuery &= "  NVL(patprocdreqmst.IP_NO,'N')='N'  and nvl(PRC_CANCEL,'N')='N' AND  patprocdreqmst.pk_code = packagemaster.pk_code(+) "
            sSQLQuery &= sOPCondition
            sSQLQuery &= sFilterConditions
            ' UNION ALL matches columns by position and takes names from the first half, so the
            ' unnamed '', 'N' and '' here fill ch, typ and print. A column added to one half must
            ' be added at the same position in the other.
            sSQLQuery &= "  UNION ALL   SELECT '' PAC_REJECT, patient.PTC_PATIENTIMAGENAME as PtPhoto,patprocdreqmst.ou_CODE,IPADMISS.PT_NO,to_char(patprocdreqmst.pRD_DATE,'dd/mm/yyyy') PRD_DATE, INITCAP(OUTLET.OUC_DESC)OUC_DESC ,  "
            sSQLQuery &= "   patprocdreqmst.pR_SLNO pR_SLNO,initcap(IPADMISS.PTC_PTNAME) PTC_PTNAME,'','N','',  nvl(PRC_PRIORITY,'L') PRC_PRIORITY,  'IP' ptc_type,' ' pttype, "
            sSQLQuery &= "   patprocdreqmst.INS_SLNO,'' lb_CODE,   initcap((select sac_alias from salutation where salutation.sa_code  = doctor.sa_code) || ' ' || doctor.DOC_NAME ) DOC_NAME,DOCTOR.DO_CODE ,to_char(nvl(PRD_ORDERED_DATE,patprocdreqmst.pRD_DATE),'dd/mm/yyyy hh:mi:ss AM') PRD_ORDERED_DATE , "
            sSQLQuery &= "  SALUTATION.SAC_ALIAS ,patprocdreqmst.pk_code,nvl(patient.ptc_inhouse,'N')ptc_inhouse,(select INITCAP(OUTLET.OUC_DESC)  from outlet where OUTLET.OU_CODE (+)=PATPROCDREQMST.LB_CODE )outlets,packagemaster.pkc_desc ,NVL(PATIENT.PTC_PTTYPE,'NO')PTC_PTTYPE,NULL paytype,DECODE( NVL(patprocdreqmst.ins_slno,'A'),'A','A','R') crtype  FROM patprocdreqmst,IPADMISS,doctor,patient,OUTLET,salutation,packagemaster"
            sSQLQuery &= "   WHERE   ( patprocdreqmst.BMC_SLNO IS NULL) AND  patprocdreqmst.IP_NO = IPADMISS.IP_NO "
            sSQLQuery &= "and doctor.do_code = patprocdreqmst.do_code and  patient.pt_no = ipadmiss.pt_no and  OUTLET.OU_CODE(+) = patprocdreqmst.ou_CODE "
            sSQLQuery &= "and  PATIENT.SA_CODE = SALUTATION.SA_CODE  and   patprocdreqmst.pRC_CANCEL IS NULL  AND nvl(PRC_CANCEL,'N')='N' "
            sSQLQuery &= "AND  patprocdreqmst.pk_code  = packagemaster.pk_code(+)  "
            sSQLQuery &= sIPCondition
            sSQLQuery &= sFilterConditions
            ' Rows sort by priority, with a null priority read as 'L', then by order time, patient
            ' and request date. The two dates are parsed back from the text the inner queries
            ' built, because sorting that text directly would compare day before month.
            sSQLQuery &= " ) order by PRC_PRIORITY,TO_DATE(PRD_ORDERED_DATE,'dd/mm/yyyy hh:mi:ss AM') asc,PT_NO,TO_DATE(PRD_DATE,'dd/mm/yyyy') asc  "
            Cmd.CommandText = sSQLQuery
            Using dr = Cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Cn.Close()
            Return dt

        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Cancels a requisition header and then marks each of its unmarked detail lines as cancelled
    ''' for its unbilled balance.
    ''' </summary>
    Public Function BL_PendRequisitionCancel(ByVal pr_slno As String, ByVal status As String, Optional ByVal _CancelReason As String = "") As String

        Dim sRetVal As String
        Dim dr As DataRow
        Dim dt As New DataTable()

        Dim sSQlstring As String = ""
        Dim iPri_Cnt As Integer = 0
        Dim objAppSettings As New AppSettings()
        Dim Cn As New OleDbConnection()
        Dim Cmd As New OleDbCommand()
        Dim funCall As New ClassDbFunctions()

        Try
            Cn.ConnectionString = objAppSettings.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn

            sSQlstring = "Select 1 Cnt From Patprocdreqdet " & _
               "Where Patprocdreqdet.Pr_Slno = ? " & _
               "And Nvl(Patprocdreqdet.Prn_Billqty,0) > 0"
            Cmd.CommandText = sSQlstring
            Cmd.Parameters.AddWithValue("?", If(pr_slno, ""))
            ' ExecuteScalar returns 1 when any detail line has a billed quantity and Nothing when
            ' none does. Nothing converts to 0 for the Integer.
            iPri_Cnt = Cmd.ExecuteScalar()

            ' With no billed line the header is set to 'C'; otherwise it is set to 'Y'.
            If iPri_Cnt = 0 Then
                sSQlstring = " UPDATE PATPROCDREQMST SET PRC_CANCEL='C' "
                Cmd.Parameters.Clear()
                ' The reason marker precedes the WHERE marker, so its parameter must be added
                ' first. A blank reason leaves PRC_CANCELREASON unchanged. A reason passed
                ' explicitly as Nothing makes Trim throw, and the method returns Nothing.
                If _CancelReason.Trim().Length > 0 Then
                    sSQlstring &= " , PRC_CANCELREASON= ? "
                    Cmd.Parameters.AddWithValue("?", _CancelReason)
                End If
                sSQlstring &= "WHERE PR_SLNO= ? "
                Cmd.Parameters.AddWithValue("?", If(pr_slno, ""))
                Cmd.CommandText = sSQlstring
                sRetVal = Cmd.ExecuteNonQuery()
            Else
                sSQlstring = " UPDATE PATPROCDREQMST SET PRC_CANCEL='Y' "
                Cmd.Parameters.Clear()
                If _CancelReason.Trim().Length > 0 Then
                    sSQlstring &= " , PRC_CANCELREASON= ? "
                    Cmd.Parameters.AddWithValue("?", _CancelReason)
                End If
                sSQlstring &= "WHERE PR_SLNO= ? "
                Cmd.Parameters.AddWithValue("?", If(pr_slno, ""))
                Cmd.CommandText = sSQlstring
                sRetVal = Cmd.ExecuteNonQuery()
            End If

            ' BALANCEQTY is the unbilled quantity: PRN_QTY 5 with PRN_BILLQTY 2 gives 3, and a
            ' null PRN_QTY gives 0. Only lines whose PAC_MARK is null or 'N' are read.
            sSQlstring = " SELECT PATPROCDREQDET.PR_SLNO,PATPROCDREQDET.PD_CODE,NVL(PATPROCDREQDET.PRN_QTY-NVL(PATPROCDREQDET.PRN_BILLQTY,0),0) AS BALANCEQTY, "
            sSQlstring &= " PATPROCDREQDET.PAC_MARK, PATPROCDREQDET.PRN_CANCELQTY,PATPROCDREQDET.PRC_CANCELUSCODE FROM PATPROCDREQDET "
            sSQlstring &= " WHERE NVL( PATPROCDREQDET.PAC_MARK,'N')='N' AND PATPROCDREQDET.PR_SLNO = ? "
            Cmd.CommandText = sSQlstring
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("?", If(pr_slno, ""))
            Using dr1 = Cmd.ExecuteReader
                dt.Load(dr1)
            End Using

            Dim iRowCount As Integer = dt.Rows.Count
            If (iRowCount > 0) Then
                ' Each line read gets PAC_MARK 'Y' and its balance as the cancelled quantity.
                ' Parameters go in marker order: cancelled quantity, user code, serial number,
                ' product code.
                For Each dr In dt.Rows()
                    sSQlstring = " UPDATE PATPROCDREQDET SET PAC_MARK = 'Y', PRN_CANCELQTY = ?,  "
                    sSQlstring &= " PRC_CANCELUSCODE = ? WHERE "
                    sSQlstring &= " PR_SLNO = ? AND PD_CODE = ? "
                    Cmd.CommandText = sSQlstring
                    Cmd.Parameters.Clear()
                    Cmd.Parameters.AddWithValue("?", dr.Item("BALANCEQTY"))
                    ' The user code comes from the web session, so this needs a live request. A
                    ' missing value is bound as "".
                    Cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
                    Cmd.Parameters.AddWithValue("?", If(pr_slno, ""))
                    Cmd.Parameters.AddWithValue("?", dr.Item("PD_CODE"))
                    sRetVal = Cmd.ExecuteNonQuery()
                Next
            End If

            ' sRetVal holds, as text, the row count of the last statement run. That is the last
            ' detail update, or the header update when there was no unmarked detail line.
            Return sRetVal

        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function

End Class
