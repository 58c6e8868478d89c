' Saves and reads a discharge summary and the lab and radiology investigations attached to it,
' using positional OleDb parameters on an Oracle schema whose owner prefix comes from
' AppSettings.GetClinicalUser. SaveDischargeInvgst either inserts a new summary under a newly
' allocated serial number or updates an existing one. In the same transaction it marks the
' admission as discharged, then replaces all investigation rows for that serial. The two
' Get...DischargeInvestigation readers take that serial and collapse either the non-important
' ('N') or important ('Y') rows into one row of comma-joined values. GetIpDischargeSummaryDt looks
' up the summary header by admission and patient.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web

Partial Public Class IPDischargeDAL

    ''' <summary>
    ''' Adds value as the next positional parameter and returns the "?" placeholder to splice into
    ''' the SQL text. OleDb matches "?" by position, not by name, so BindParam calls must run in the
    ''' same order as their placeholders appear in the statement.
    ''' </summary>
    Private Function BindParam(ByVal cmd As OleDbCommand, ByVal value As Object) As String
        ' Turns Nothing into DBNull so that a missing DTO field is sent to the database as SQL
        ' NULL.
        If value Is Nothing Then value = DBNull.Value
        cmd.Parameters.AddWithValue("?", value)
        Return "?"
    End Function

    ''' <summary>
    ''' Returns True once everything has been committed, and False after any exception, which is
    ''' rolled back and logged. An empty mode creates a new summary; any other mode updates the
    ''' summary whose DSSlNo is given. In both cases the investigation rows for the serial are
    ''' deleted and rebuilt from _DischargeInvgstDtoList, so the list must hold the complete set; an
    ''' empty list leaves the summary with no investigations.
    ''' </summary>
    Public Function SaveDischargeInvgst(ByVal _DischargeInvgstDtoList As List(Of IPDischargeInvgstDto), ByVal _DischargeMast As DischargeDiagnosisMastDto, Optional ByVal mode As String = "") As Boolean
        Dim objAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim oTrans As OleDbTransaction

        Dim SqlString As String = ""
        Dim oDS As DataTable
        oDS = New DataTable
        Dim retVal As Boolean
        Try
            Dim dsslno As String = ""

            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sClinicalUser = objAppSettings.GetClinicalUser
            ' Every statement below runs in this one transaction, so the summary, the admission
            ' status and the investigation rows are committed together or not at all.
            oTrans = oConnection.BeginTransaction()

            oCommand.Transaction = oTrans
            If mode.Length <= 0 Then
                ' The exclusive table lock lasts until commit or rollback, so a concurrent save
                ' cannot read the same max(DS_SLNO) and allocate a duplicate serial.
                SqlString = " LOCK TABLE " + sClinicalUser + "dischargesummary IN EXCLUSIVE MODE "
                oCommand.CommandText = SqlString
                oCommand.ExecuteNonQuery()
                ' Allocates the next serial: with a current maximum of 41 this returns 42, and on
                ' an empty table nvl turns the NULL max into 0, giving 1.
                SqlString = " select nvl(max(DS_SLNO),0)+1 from   " + sClinicalUser + "dischargesummary "
                oCommand.CommandText = SqlString
                dsslno = CStr(oCommand.ExecuteScalar)

                Dim objDsMaster As DischargeDiagnosisMastDto
                objDsMaster = _DischargeMast
                ' The command object is reused for every statement, so stale positional parameters
                ' must be cleared before each new statement binds its own.
                oCommand.Parameters.Clear()
                SqlString = "  insert into  " + sClinicalUser + "dischargesummary(DS_SLNO,IPD_DATE,IPD_DISC,IP_NO,PT_NO,US_CODE,DO_CODE,DSC_MHCODE,EDT_DATE,CV_SLNO,TR_SLNO) "
                SqlString = SqlString + " values( "

                SqlString = SqlString + " " & dsslno & ", "
                ' Dates are inlined as text, not bound. The invariant-culture pattern renders
                ' 14:30:05 as "02:30:05 PM", and the Oracle 12-hour mask with an AM/PM marker
                ' reads it back as the same time.
                SqlString = SqlString + " to_date('" & objDsMaster.IPD_date.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), "
                SqlString = SqlString + " to_date('" & objDsMaster.IPD_disc.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh12:mi:ss AM'), "
                ' These parameters are bound in the same order as the placeholders in the VALUES
                ' list: IP_NO, PT_NO, US_CODE, DO_CODE, DSC_MHCODE, CV_SLNO, TR_SLNO.
                SqlString = SqlString + " " & BindParam(oCommand, objDsMaster.IPNO) & ", "
                SqlString = SqlString + " " & BindParam(oCommand, objDsMaster.PT_NO) & ", "
                SqlString = SqlString + " " & BindParam(oCommand, objDsMaster.US_CODE) & ", "
                SqlString = SqlString + " " & BindParam(oCommand, objDsMaster.DO_CODE) & ", "
                ' DSC_MHCODE is taken from the current web session's "HoCode", not from the DTO,
                ' so this method needs an active HttpContext with a session.
                SqlString = SqlString + " " & BindParam(oCommand, HttpContext.Current.Session("HoCode")) & ","
                ' EDT_DATE uses the database server clock (sysdate), not the client time.
                SqlString = SqlString + "sysdate," & BindParam(oCommand, objDsMaster.CvSlno) & "," & BindParam(oCommand, objDsMaster.TrSlno) & ""
                SqlString = SqlString + " )"

                oCommand.CommandText = SqlString
                oCommand.ExecuteNonQuery()

                oCommand.Parameters.Clear()
                SqlString = ""
                ' Only an admission still in status 'ADM' moves to 'DSP'. If the admission already
                ' has another status, zero rows are updated and no error is raised.
                SqlString = " update ipadmiss set IPC_CURSTATUS='DSP' where IP_NO=" & BindParam(oCommand, _DischargeMast.IPNO) & "  and IPC_CURSTATUS='ADM' "
                oCommand.CommandText = SqlString
                oCommand.ExecuteNonQuery()
            Else
                ' The update path rewrites the discharge time, IP_NO, PT_NO, US_CODE and DO_CODE,
                ' and refreshes EDT_DATE. IPD_DATE, DSC_MHCODE, CV_SLNO and TR_SLNO keep their
                ' stored values.
                Dim objUPDSMas As DischargeDiagnosisMastDto
                objUPDSMas = _DischargeMast
                oCommand.Parameters.Clear()
                SqlString = " UPDATE " + sClinicalUser + "dischargesummary SET"

                SqlString = SqlString + "       IPD_DISC = to_date('" & objUPDSMas.IPD_disc.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh12:mi:ss AM'), "
                SqlString = SqlString + "       IP_NO = " & BindParam(oCommand, objUPDSMas.IPNO) & ", "
                SqlString = SqlString + "       PT_NO = " & BindParam(oCommand, objUPDSMas.PT_NO) & ", "
                SqlString = SqlString + "       US_CODE = " & BindParam(oCommand, objUPDSMas.US_CODE) & ", "
                SqlString = SqlString + "       DO_CODE = " & BindParam(oCommand, objUPDSMas.DO_CODE) & ", "

                SqlString = SqlString + "       EDT_DATE=sysdate "
                ' The row is located by the caller-supplied DSSlNo. If no row matches, nothing is
                ' updated, but the investigation rows below are still rebuilt under that serial.
                SqlString = SqlString + " WHERE DS_SLNO = " & BindParam(oCommand, objUPDSMas.DSSlNo) & " "
                oCommand.CommandText = SqlString
                oCommand.ExecuteNonQuery()
                ' From here on both branches use dsslno as the key for the investigation tables.
                dsslno = _DischargeMast.DSSlNo


                oCommand.Parameters.Clear()
                SqlString = ""
                SqlString = " update ipadmiss set IPC_CURSTATUS='DSP' where IP_NO=" & BindParam(oCommand, _DischargeMast.IPNO) & "  and IPC_CURSTATUS='ADM' "
                oCommand.CommandText = SqlString
                oCommand.ExecuteNonQuery()
            End If

            ' Existing investigations are removed from both the lab and the radiology tables
            ' before the reinsert, so saving the same list twice does not duplicate rows.
            oCommand.Parameters.Clear()
            SqlString = " delete from " + sClinicalUser + "DISCHARGEINVGST where DS_SLNO = " & BindParam(oCommand, dsslno) & ""
            oCommand.CommandText = SqlString
            oCommand.ExecuteNonQuery()

            oCommand.Parameters.Clear()
            SqlString = " delete from " + sClinicalUser + "DISCHARGEINVGST_RAD where DS_SLNO = " & BindParam(oCommand, dsslno) & ""
            oCommand.CommandText = SqlString
            oCommand.ExecuteNonQuery()
            ' Each DTO is routed by TestType to one of the two tables; the match is exact and
            ' case-sensitive.
            For Each obj As IPDischargeInvgstDto In _DischargeInvgstDtoList

                Dim objDSInvgst As IPDischargeInvgstDto
                objDSInvgst = obj

                If objDSInvgst.TestType = "LAB" Then
                    oCommand.Parameters.Clear()
                    ' The lab insert binds 16 parameters plus the inlined collection date, in
                    ' column order. EDT_DATE is sysdate and US_CODE comes from the session's
                    ' "UserCode".
                    SqlString = "insert into " + sClinicalUser + "DISCHARGEINVGST(DS_SLNO, BMC_SLNO, BMC_CNT, PD_CODE, TSC_PDCODESUB ,TGN_NO, PDC_REPTYPE, PGC_DESC, PG_CODE,EDT_DATE,US_CODE,PGC_DESC_TESTGROUP,"
                    SqlString = SqlString + "PG_CODE_TESTGROUP,BMD_COLL,PDN_ORDER,DIC_MHCODE,DIC_IMPInvgst) values( "
                    SqlString = SqlString & "" & BindParam(oCommand, dsslno) & "," & BindParam(oCommand, objDSInvgst.BMC_SLNO) & "," & BindParam(oCommand, objDSInvgst.BMC_CNT) & "," & BindParam(oCommand, objDSInvgst.PD_CODE) & "," & BindParam(oCommand, objDSInvgst.TSC_PDCODESUB) & "," & "" & BindParam(oCommand, objDSInvgst.TGN_NO) & "," & BindParam(oCommand, objDSInvgst.PDC_REPTYPE) & "," & BindParam(oCommand, objDSInvgst.PGC_DESC) & "," & BindParam(oCommand, objDSInvgst.PG_CODE) & ",sysdate," & BindParam(oCommand, HttpContext.Current.Session("UserCode")) & ","
                    ' The collection time uses a 24-hour pattern on both sides, so 14:30:05 is
                    ' sent as "14:30:05" and parsed with hh24.
                    SqlString = SqlString & " " & BindParam(oCommand, objDSInvgst.PGC_DESC_TESTGROUP) & "," & BindParam(oCommand, objDSInvgst.PG_CODE_TESTGROUP) & ",to_date('" & objDSInvgst.BMD_COLL.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"

                    SqlString = SqlString & " " & BindParam(oCommand, objDSInvgst.PDN_ORDER) & "," & BindParam(oCommand, HttpContext.Current.Session("HoCode")) & "," & BindParam(oCommand, objDSInvgst.ImpIvstgn) & ")"
                ElseIf objDSInvgst.TestType = "RADIOLOGY" Then
                    oCommand.Parameters.Clear()
                    ' The radiology table has no BMC_CNT, TSC_PDCODESUB, TGN_NO, PDC_REPTYPE or
                    ' BMD_COLL columns. The DTO's BMD_COLL value is stored in SCAN_DATE instead.
                    SqlString = "insert into " + sClinicalUser + "DISCHARGEINVGST_RAD(DS_SLNO, BMC_SLNO, PD_CODE, PGC_DESC, PG_CODE,EDT_DATE,US_CODE,PGC_DESC_TESTGROUP,"
                    SqlString = SqlString + "PG_CODE_TESTGROUP,SCAN_DATE,PDN_ORDER,DIC_MHCODE,DIC_IMPINVGST) values( "
                    SqlString = SqlString & "" & BindParam(oCommand, dsslno) & "," & BindParam(oCommand, objDSInvgst.BMC_SLNO) & "," & BindParam(oCommand, objDSInvgst.PD_CODE) & "," & BindParam(oCommand, objDSInvgst.PGC_DESC) & "," & BindParam(oCommand, objDSInvgst.PG_CODE) & ",sysdate," & BindParam(oCommand, HttpContext.Current.Session("UserCode")) & ","
                    SqlString = SqlString & " " & BindParam(oCommand, objDSInvgst.PGC_DESC_TESTGROUP) & "," & BindParam(oCommand, objDSInvgst.PG_CODE_TESTGROUP) & ",to_date('" & objDSInvgst.BMD_COLL.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"

                    SqlString = SqlString & " " & BindParam(oCommand, objDSInvgst.PDN_ORDER) & "," & BindParam(oCommand, HttpContext.Current.Session("HoCode")) & "," & BindParam(oCommand, objDSInvgst.ImpIvstgn) & ")"
                Else
                    ' Any TestType other than "LAB" or "RADIOLOGY" is skipped without error, and
                    ' the shared execute below is not reached for it.
                    Continue For
                End If

                oCommand.CommandText = SqlString
                oCommand.ExecuteNonQuery()
            Next
            ' Committing also releases the exclusive lock taken on the insert path.
            oTrans.Commit()

            oConnection.Close()
            retVal = True


        Catch Ex As Exception
            ' oTrans is still Nothing if the failure happened before BeginTransaction, for example
            ' when the connection fails to open, so the rollback is guarded.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            retVal = False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()

        End Try
        ' retVal is True only after the commit; every exception path sets it to False.
        Return retVal
    End Function


    ''' <summary>
    ''' Returns at most one row holding comma-joined bmc_slno, bmc_cnt, pd_code, TSC_PDCODESUB and
    ''' DIC_IMPInvgst values for the non-important investigations of a serial. If nothing matches,
    ''' it returns an empty table with those five columns, and on any exception it returns Nothing.
    ''' A type other than "LAB" or "RADIOLOGY" leaves SqlString unset, so execution throws and the
    ''' caught path returns Nothing.
    ''' </summary>
    Public Function GetConvertedDischargeInvestigation(ByVal dsslno As Long, Optional ByVal type As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim oTrans As OleDbTransaction

        Dim SqlString As String
        Dim oDS As DataTable
        oDS = New DataTable
        Dim oDs2 As DataTable
        oDs2 = New DataTable

        Try
            sClinicalUser = objAppSettings.GetClinicalUser


            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            oTrans = oConnection.BeginTransaction()
            oCommand.Transaction = oTrans

            If type = "LAB" Then
                ' The aggregate has no GROUP BY, so it always yields exactly one row. wm_concat
                ' joins the matching values with commas, DBMS_LOB.SUBSTR keeps the first 3000
                ' characters of each list, and a NULL bmc_slno list becomes 'N'. Rows whose
                ' DIC_IMPInvgst is NULL count as 'N'.
                SqlString = "select  DBMS_LOB.SUBSTR(nvl(wm_concat(bmc_slno),'N'),3000,1) bmc_slno, DBMS_LOB.SUBSTR(wm_concat(nvl(DIC_IMPInvgst,'N')),3000,1) DIC_IMPInvgst,  DBMS_LOB.SUBSTR(wm_concat(bmc_cnt),3000,1) bmc_cnt, DBMS_LOB.SUBSTR(wm_concat(pd_code),3000,1) pd_code, DBMS_LOB.SUBSTR(wm_concat(TSC_PDCODESUB),3000,1) TSC_PDCODESUB from " & sClinicalUser + "DISCHARGEINVGST  where DS_SLNO=" & dsslno & " and nvl(DIC_IMPInvgst,'N')='N'"
            ElseIf type = "RADIOLOGY" Then
                ' The radiology table has no count or sub-code columns, so constant 0 values keep
                ' the result shape identical to the lab query.
                SqlString = "select   DBMS_LOB.SUBSTR(nvl(wm_concat(bmc_slno),'N'),3000,1) bmc_slno, DBMS_LOB.SUBSTR(wm_concat(nvl(DIC_IMPINVGST,'N')),3000,1) DIC_IMPInvgst,0 bmc_cnt, DBMS_LOB.SUBSTR(wm_concat(pd_code),3000,1) pd_code,0 TSC_PDCODESUB from " + sClinicalUser + "DISCHARGEINVGST_RAD  where DS_SLNO=" & dsslno & " and nvl(DIC_IMPInvgst,'N')='N' "
            End If

            oCommand.CommandText = SqlString
            Using DR_DSInvst As OleDbDataReader = oCommand.ExecuteReader
                oDS.Load(DR_DSInvst)
            End Using
            ' The output table is built with untyped string columns in a fixed order, independent
            ' of the column order the query returns.
            oDs2.Columns.Add("bmc_slno")
            oDs2.Columns.Add("bmc_cnt")
            oDs2.Columns.Add("pd_code")
            oDs2.Columns.Add("TSC_PDCODESUB")
            oDs2.Columns.Add("DIC_IMPInvgst")

            For Each dr As DataRow In oDS.Rows
                ' 'N' is the marker that nvl produces when no row matched, so an empty result
                ' gives an empty table rather than a row of blank lists.
                If dr("bmc_slno") <> "N" Then
                    Dim bmc_slno As String = dr("bmc_slno")
                    Dim bmc_cnt As String = Convert.ToString(dr("bmc_cnt"))
                    Dim pd_code As String = Convert.ToString(dr("pd_code"))
                    Dim TSC_PDCODESUB As String = Convert.ToString(dr("TSC_PDCODESUB"))
                    Dim DIC_IMPInvgst As String = Convert.ToString(dr("DIC_IMPInvgst"))

                    Dim dr2 As DataRow = oDs2.NewRow
                    ' Each comma becomes "','": for example "101,102,103" becomes
                    ' "101','102','103", which forms a quoted SQL value list once it is wrapped in
                    ' outer single quotes.
                    dr2("bmc_slno") = bmc_slno.Replace(",", "','")
                    dr2("bmc_cnt") = bmc_cnt.Replace(",", "','")
                    dr2("pd_code") = pd_code.Replace(",", "','")
                    dr2("TSC_PDCODESUB") = TSC_PDCODESUB.Replace(",", "','")
                    dr2("DIC_IMPInvgst") = DIC_IMPInvgst.Replace(",", "','")
                    oDs2.Rows.Add(dr2)
                End If
            Next

            oConnection.Close()
            Return oDs2


        Catch Ex As Exception
            ' Any failure, including an unknown type, is logged with the request URL and reported
            ' as Nothing, not as an empty table.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Works like GetConvertedDischargeInvestigation, returning the same five comma-joined columns,
    ''' but selects only the investigations flagged important ('Y'). The same rules apply to empty
    ''' results, exceptions and unknown types.
    ''' </summary>
    Public Function GetImpDischargeInvestigation(ByVal dsslno As Long, Optional ByVal type As String = "") As DataTable

        Dim objAppSettings As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCommand As New OleDb.OleDbCommand
        Dim oTrans As OleDb.OleDbTransaction

        Dim SqlString As String
        Dim oDS As DataTable
        oDS = New DataTable
        Dim oDs2 As DataTable
        oDs2 = New DataTable

        Dim oracleConnection As New System.Data.OracleClient.OracleConnection
        Dim oracleCommand As New System.Data.OracleClient.OracleCommand

        Try
            sClinicalUser = objAppSettings.GetClinicalUser


            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            oTrans = oConnection.BeginTransaction()
            oCommand.Transaction = oTrans

            If type = "LAB" Then
                ' This filter is the only difference from the non-important query: rows with a
                ' NULL flag are excluded here because nvl maps them to 'N'.
                SqlString = "select   DBMS_LOB.SUBSTR(nvl(wm_concat(bmc_slno),'N'),3000,1) bmc_slno, DBMS_LOB.SUBSTR(wm_concat(nvl(DIC_IMPInvgst,'N')),3000,1) DIC_IMPInvgst,  DBMS_LOB.SUBSTR(wm_concat(bmc_cnt),3000,1) bmc_cnt, DBMS_LOB.SUBSTR(wm_concat(pd_code),3000,1) pd_code, DBMS_LOB.SUBSTR(wm_concat(TSC_PDCODESUB),3000,1) TSC_PDCODESUB from " & sClinicalUser + "DISCHARGEINVGST  where DS_SLNO=" & dsslno & " and nvl(DIC_IMPInvgst,'N')='Y'"
            ElseIf type = "RADIOLOGY" Then
                SqlString = "select   DBMS_LOB.SUBSTR(nvl(wm_concat(bmc_slno),'N'),3000,1) bmc_slno, DBMS_LOB.SUBSTR(wm_concat(nvl(DIC_IMPINVGST,'N')),3000,1) DIC_IMPInvgst,0 bmc_cnt, DBMS_LOB.SUBSTR(wm_concat(pd_code),3000,1) pd_code,0 TSC_PDCODESUB from " + sClinicalUser + "DISCHARGEINVGST_RAD  where DS_SLNO=" & dsslno & " and nvl(DIC_IMPInvgst,'N')='Y' "
            End If

            oCommand.CommandText = SqlString
            Using DR_DSInvst As OleDb.OleDbDataReader = oCommand.ExecuteReader
                oDS.Load(DR_DSInvst)
            End Using
            oDs2.Columns.Add("bmc_slno")
            oDs2.Columns.Add("bmc_cnt")
            oDs2.Columns.Add("pd_code")
            oDs2.Columns.Add("TSC_PDCODESUB")
            oDs2.Columns.Add("DIC_IMPInvgst")

            For Each dr As DataRow In oDS.Rows
                ' Because the filter requires 'Y', the DIC_IMPInvgst list for a row that survives
                ' this check contains only Y values, such as "Y','Y".
                If dr("bmc_slno") <> "N" Then
                    Dim bmc_slno As String = dr("bmc_slno")
                    Dim bmc_cnt As String = Convert.ToString(dr("bmc_cnt"))
                    Dim pd_code As String = Convert.ToString(dr("pd_code"))
                    Dim TSC_PDCODESUB As String = Convert.ToString(dr("TSC_PDCODESUB"))
                    Dim DIC_IMPInvgst As String = Convert.ToString(dr("DIC_IMPInvgst"))

                    Dim dr2 As DataRow = oDs2.NewRow
                    dr2("bmc_slno") = bmc_slno.Replace(",", "','")
                    dr2("bmc_cnt") = bmc_cnt.Replace(",", "','")
                    dr2("pd_code") = pd_code.Replace(",", "','")
                    dr2("TSC_PDCODESUB") = TSC_PDCODESUB.Replace(",", "','")
                    dr2("DIC_IMPInvgst") = DIC_IMPInvgst.Replace(",", "','")
                    oDs2.Rows.Add(dr2)
                End If
            Next

            oConnection.Close()
            Return oDs2


        Catch Ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()

        End Try


    End Function


    ''' <summary>
    ''' Returns the summary header rows for one admission and patient, or Nothing on any exception.
    ''' DrSlno narrows the result to one serial when it is given. CVSlno and TrSlno behave
    ''' differently: when given, each must match; when blank, the stored value must be NULL.
    ''' </summary>
    Public Function GetIpDischargeSummaryDt(ByVal _ipNo As String, ByVal PtNo As String, Optional ByVal DrSlno As String = "", Optional ByVal CVSlno As String = "", Optional ByVal TrSlno As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCommand As New OleDb.OleDbCommand

        Dim SqlString As String
        Dim oDS As DataTable
        oDS = New DataTable
        Try
            sClinicalUser = objAppSettings.GetClinicalUser
            oConnection.ConnectionString = objAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection

            SqlString = " SELECT DISCHARGESUMMARY.DS_SLNO, "
            SqlString += "       DISCHARGESUMMARY.IPD_DATE, "
            SqlString += "       DISCHARGESUMMARY.IPD_DISC, "
            SqlString += "       DISCHARGESUMMARY.IP_NO, "
            SqlString += "       DISCHARGESUMMARY.PT_NO, "
            SqlString += "       DISCHARGESUMMARY.DO_CODE, "
            SqlString += "       DISCHARGESUMMARY.DSC_CLINICAL, "
            SqlString += "       DISCHARGESUMMARY.DSC_INVGST, "
            SqlString += "       DISCHARGESUMMARY.DSC_ADVICE as OthAdvice, "
            SqlString += "       DISCHARGESUMMARY.US_CODE, "
            SqlString += "       DISCHARGESUMMARY.REVIEWDATE "
            SqlString += "  FROM " + sClinicalUser + "DISCHARGESUMMARY "
            ' Placeholders are appended in the order IP_NO, PT_NO, then optional DS_SLNO, CV_SLNO
            ' and TR_SLNO, which matches the order of the BindParam calls.
            SqlString += "     WHERE  DISCHARGESUMMARY.IP_NO=" & BindParam(oCommand, _ipNo) & " "
            SqlString += "     AND  DISCHARGESUMMARY.PT_NO=" & BindParam(oCommand, PtNo) & " "

            ' Values made up only of spaces count as absent, because they are trimmed before the
            ' emptiness check.
            If Not String.IsNullOrEmpty(DrSlno.Trim) Then
                SqlString += "     AND  DISCHARGESUMMARY.DS_SLNO=" & BindParam(oCommand, DrSlno) & " "
            End If

            ' A blank CVSlno does not mean "any": it restricts the result to summaries with no
            ' CV_SLNO, so a summary saved with a CV_SLNO is found only when that value is passed.
            If Not String.IsNullOrEmpty(CVSlno.Trim) Then
                SqlString += " and  CV_SLNO=" & BindParam(oCommand, CVSlno) & ""
            Else
                SqlString += " and  CV_SLNO is null "
            End If

            ' TR_SLNO follows the same rule: an exact match when given, otherwise only rows where
            ' it is NULL.
            If Not String.IsNullOrEmpty(TrSlno.Trim) Then
                SqlString += " and TR_SLNO=" & BindParam(oCommand, TrSlno) & " "
            Else
                SqlString += " and  TR_SLNO is null"
            End If

            oCommand.CommandText = SqlString
            ' Loading the reader into the DataTable copies every row, so the connection can be
            ' closed before the table is returned.
            Using DR_DSMast As OleDbDataReader = oCommand.ExecuteReader()
                oDS.Load(DR_DSMast)
            End Using
            oConnection.Close()
            Return oDS
        Catch ex As Exception
            ' On failure the exception is logged with the request URL and Nothing is returned, so
            ' callers must tell a failure (Nothing) apart from an empty result table.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

End Class
