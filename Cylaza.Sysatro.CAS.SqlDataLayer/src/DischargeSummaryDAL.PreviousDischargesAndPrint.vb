' Data-access routines for inpatient discharge summaries on an Oracle database, each opening its
' own connection from AppSettings, running one or more SQL statements and returning a DataTable,
' Boolean or count. They cover a patient's past discharges, an active-employee lookup, linking a
' pending summary to a transfer record, discharge images, the print-copy counter and the
' department's summary template fields. Every method catches its own exceptions, logs them through
' AppSet.SaveTextToFile and returns Nothing, False or 0, so callers must treat those values as
' failure. The pair GetdischargePrintCount then UpdatedischargePrintCopy is meant to be called in
' that order, because the update stores the count it is given plus one.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Partial Public Class DischargeSummaryDAL

    ''' <summary>
    ''' Lists each discharge summary of a patient whose admission has a discharge date, newest
    ''' discharge first. The patient number is the only bound value. The DoCode argument does not
    ''' reach the query.
    ''' </summary>
    Public Function GetPreviousDischarges(ByVal PatientNo As String, Optional ByVal DoCode As String = "") As DataTable
        Dim AppSet As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dtDischDocs As New DataTable
        Dim sQry As String = ""
        Try
            ' sClinicalUser is written directly in front of the table names, so it must already
            ' carry any separator the names need. Only the tables written with it get the prefix;
            ' the others are named as they stand.
            sClinicalUser = AppSet.GetClinicalUser()
            cn.ConnectionString = AppSet.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sQry = " SELECT DISTINCT DISCHARGESUMMARY.IPD_DISC DischargeDate,DISCHARGESUMMARY.IP_NO,MULTIHOSPITAL.MHC_DESC,initcap(D.DOC_NAME) DOC_NAME, Dischargesummary.DO_CODE DO_CODE,"
            ' nvl falls back to 'Dr' when the doctor has no salutation row. The (+) on E.SA_CODE
            ' makes that join outer, so such doctors are still listed.
            sQry = sQry & " initcap(C.SPC_DESC) Speciality,nvl(E.SAC_ALIAS,'Dr') as SalutAlias,ipadmiss.IPD_DATE AdmitDate,IPADMISS.IPD_DISC DiscActualDate,DISCHARGESUMMARY.DS_SLNO, "
            sQry = sQry & " MULTIHOSPITAL.mh_code Mhcode FROM " & sClinicalUser & "DISCHARGESUMMARY,MULTIHOSPITAL,DOCTOR D,Speciality C,salutation E,IPADMISS "
            sQry = sQry & " Where DISCHARGESUMMARY.dsc_mhcode = MULTIHOSPITAL.mh_code AND DISCHARGESUMMARY.DO_CODE = D.DO_CODE "
            sQry = sQry & " AND D.SP_CODE=C.SP_CODE and D.SA_CODE=E.SA_CODE(+) AND DISCHARGESUMMARY.PT_NO=? "
            ' Appending "" turns a Nothing patient number into an empty string rather than a null
            ' parameter. OleDb binds "?" markers by position, and this is the only marker in the
            ' statement.
            cmd.Parameters.AddWithValue("?", PatientNo & "")
            ' Only admissions with a non-null IPD_DISC are kept, so a patient still admitted has
            ' no row here even if a summary exists.
            sQry = sQry & " AND Ipadmiss.IP_NO = DISCHARGESUMMARY.IP_NO AND Ipadmiss.PT_NO = DISCHARGESUMMARY.PT_NO AND ipadmiss.IPD_DISC is not null Order By ipadmiss.IPD_DISC DESC  "
            cmd.CommandText = sQry
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtDischDocs.Load(dr)
            End Using
            cn.Close()
            Return dtDischDocs
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up at most 49 active employees from the payroll database, optionally narrowed by a
    ''' name fragment and/or an exact employee code.
    ''' </summary>
    Public Function GetEmployeMaster(Optional ByVal Filter As String = "", Optional ByVal EmCode As String = "") As DataTable
        Dim AppSet As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Try
            cn.ConnectionString = AppSet.GetPayrollConnectionString()
            cn.Open()
            cmd.Connection = cn
            Dim sQry As String = ""
            sQry = " SELECT EM_CODE,EMC_NAME,employmast.DS_CODE DS_CODE,DSC_DESC,employmast.EMC_ALIAS FROM employmast,DesigMAST where "
            sQry = sQry & " employmast.DS_CODE=DesigMAST.DS_CODE(+) "
            ' VB compares Nothing equal to "", so a Nothing filter or code is skipped like an
            ' empty one. Parameters are added in the same order as their "?" markers, which
            ' positional OleDb binding depends on.
            If Filter <> "" Then
                sQry = sQry & " and EMC_NAME LIKE ?"
                ' The fragment is uppercased and wrapped in wildcards: "ram" becomes "%RAM%". It
                ' therefore matches names stored in upper case that contain RAM anywhere.
                cmd.Parameters.AddWithValue("?", "%" & Filter.ToUpper & "%")
            End If
            If EmCode <> "" Then
                sQry = sQry & " and EM_CODE =?"
                cmd.Parameters.AddWithValue("?", EmCode)
            End If
            ' A null EML_ACTIVE is read as 'F', so employees with no flag count as inactive and
            ' are left out.
            sQry = sQry & "  AND NVL(EMPLOYMAST.EML_ACTIVE,'F') <> 'F'"
            sQry = sQry & " ORDER BY  EMC_NAME ASC "
            ' ROWNUM is applied outside the ordered subquery, so the rows kept are the first 49 by
            ' name, not 49 arbitrary rows then sorted.
            sQry = "SELECT * FROM (" & sQry & ") WHERE ROWNUM < 50"
            cmd.CommandText = sQry
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Links a discharge summary that is still pending (both cv_slno and tr_slno null) to a
    ''' transfer serial number. It then refreshes the transfer's summary status and clears the
    ''' admission's status once nothing is pending. Returns True whenever no exception occurs, even
    ''' if no row matched.
    ''' </summary>
    Public Function UpdateTrslno(ByVal _Trslno As String, ByVal _IpNo As String, ByVal _Docode As String) As Boolean
        Dim AppSet As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As DataTable
        Dim sQry As String = ""
        Dim _DischSlno As Long
        Dim _PrevDocCode As String
        Dim _PrevTrSlno As String
        Dim bExist As Boolean = False
        Try
            sClinicalUser = AppSet.GetClinicalUser()
            cn.ConnectionString = AppSet.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            _DischSlno = 0
            ' For a String, "= Nothing" is also true for "", so this only turns Nothing into ""
            ' and lets the Trim below run without a null reference.
            If _Trslno = Nothing Then _Trslno = ""
            ' With a transfer number given, the pending summary of the calling doctor is stamped.
            ' With a blank one, the Else branch stamps the pending summary of a different doctor,
            ' using that doctor's transfer record.
            If _Trslno.Trim <> "" Then
                If _IpNo <> "" Then
                    dt = New DataTable
                    dt = GetDischargeSummary(_IpNo, "", _Trslno, _Docode)
                    If Not dt Is Nothing Then
                        ' The first row's Ds_slno, if GetDischargeSummary returns any row, narrows
                        ' the existence check below to that one summary. Zero means no narrowing.
                        If dt.Rows.Count > 0 Then _DischSlno = dt.Rows(0).Item("Ds_slno")
                    End If
                End If

                sQry = "Select ip_no from " & sClinicalUser & "dischargesummary where ip_no=? and cv_slno is null and tr_slno is null and do_code=?"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", _IpNo & "")
                cmd.Parameters.AddWithValue("?", _Docode & "")
                If _DischSlno <> 0 Then
                    ' The serial number is appended as a literal, so the two "?" parameters above
                    ' still line up with the only two markers.
                    sQry = sQry & " and ds_slno=" & _DischSlno & " "
                End If
                cmd.CommandText = sQry
                Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                    If dr.HasRows = True Then
                        bExist = True
                    End If
                End Using
                If bExist = True Then
                    ' The stamping update itself filters only on ip_no, pending state and doctor,
                    ' not on the serial number used in the check.
                    sQry = "update " & sClinicalUser & "dischargesummary set tr_slno=? where ip_no=? and cv_slno is null and tr_slno is null and do_code=?"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", _Trslno)
                    cmd.Parameters.AddWithValue("?", _IpNo & "")
                    cmd.Parameters.AddWithValue("?", _Docode & "")
                    cmd.CommandText = sQry
                    cmd.ExecuteNonQuery()
                    ' The status becomes 'A' when DSC_APPROVAL is 'Y'. Otherwise it is 'N' when
                    ' PREPAREDCODE is null or 'N', and 'P' for any other PREPAREDCODE. Example:
                    ' approval null and PREPAREDCODE 'X1' gives 'P'. The subquery finds the
                    ' summary by the tr_slno just written, so it must run after the update above.
                    sQry = "update transferdoc set TRC_DISSUMSTATUS =(select decode(nvl(DSC_APPROVAL,'N'),'Y','A',decode(nvl(PREPAREDCODE,'N'),'N','N','P'))DsStatus "
                    sQry = sQry & " from " & sClinicalUser & "dischargesummary where ip_no=? and tr_slno=?) where transferdoc.ip_no=? and transferdoc.tr_slno=? "
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", _IpNo & "")
                    cmd.Parameters.AddWithValue("?", _Trslno)
                    cmd.Parameters.AddWithValue("?", _IpNo & "")
                    cmd.Parameters.AddWithValue("?", _Trslno)
                    cmd.CommandText = sQry
                    cmd.ExecuteNonQuery()
                    'Update the DisSumm Status as Nothing if there is no pending dischsumm on IPADMISS
                    sQry = "update ipadmiss set ipC_DISSUMSTATUS ='' where ip_no=?  " & _
                            " and 1=(select  decode(nvl(max(ip_no),'N'),'N',1,2) from " & sClinicalUser & "dischargesummary where ip_no=?  and tr_slno is null and cv_slno is null)"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", _IpNo & "")
                    cmd.Parameters.AddWithValue("?", _IpNo & "")
                    cmd.CommandText = sQry
                    ' These statements run without a transaction, each on its own. An exception
                    ' after the first update leaves the earlier changes in place while the method
                    ' returns False.
                    cmd.ExecuteNonQuery()
                End If
            Else
                _PrevDocCode = ""
                _PrevTrSlno = ""
                ' ExecuteScalar gives the do_code of the first matching row, or Nothing when none.
                ' Appending "" turns Nothing into "", which the Trim test below treats as no other
                ' doctor pending.
                sQry = "Select do_code from " & sClinicalUser & "dischargesummary where ip_no=? and  do_code<>? and cv_slno is null and tr_slno is null"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", _IpNo & "")
                cmd.Parameters.AddWithValue("?", _Docode & "")
                cmd.CommandText = sQry
                _PrevDocCode = CStr(cmd.ExecuteScalar & "")
                If _PrevDocCode.Trim <> "" Then
                    ' Finds transfer records for this admission whose TR_CRDOCODE is the other
                    ' doctor found above.
                    sQry = "Select tr_slno,TR_NWDOCODE from transferdoc where ip_no=? and TR_CRDOCODE=? "
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", _IpNo & "")
                    cmd.Parameters.AddWithValue("?", _PrevDocCode)
                    cmd.CommandText = sQry
                    Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                        If dr.HasRows = True Then
                            bExist = True
                        End If
                        ' Each read overwrites _PrevTrSlno, so with several matching transfers the
                        ' last row read wins. The query has no ORDER BY, so which row that is
                        ' follows the database's return order.
                        While dr.Read
                            _PrevTrSlno = dr.GetString(0)
                        End While
                    End Using
                    If bExist = True Then
                        ' Same three-step sequence as the first branch, but for the other doctor's
                        ' pending summary and that doctor's transfer serial number.
                        sQry = "update " & sClinicalUser & "dischargesummary set tr_slno=? where ip_no=? and cv_slno is null and tr_slno is null and do_code=?"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", _PrevTrSlno & "")
                        cmd.Parameters.AddWithValue("?", _IpNo & "")
                        cmd.Parameters.AddWithValue("?", _PrevDocCode)
                        cmd.CommandText = sQry
                        cmd.ExecuteNonQuery()
                        sQry = "update transferdoc set TRC_DISSUMSTATUS =(select decode(nvl(DSC_APPROVAL,'N'),'Y','A',decode(nvl(PREPAREDCODE,'N'),'N','N','P'))DsStatus "
                        sQry = sQry & " from " & sClinicalUser & "dischargesummary where ip_no=? and tr_slno=?) where transferdoc.ip_no=? and transferdoc.tr_slno=? "
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", _IpNo & "")
                        cmd.Parameters.AddWithValue("?", _PrevTrSlno & "")
                        cmd.Parameters.AddWithValue("?", _IpNo & "")
                        cmd.Parameters.AddWithValue("?", _PrevTrSlno & "")
                        cmd.CommandText = sQry
                        cmd.ExecuteNonQuery()
                        sQry = "update ipadmiss set ipC_DISSUMSTATUS ='' where ip_no=?  " & _
                                    " and 1=(select  decode(nvl(max(ip_no),'N'),'N',1,2) from " & sClinicalUser & "dischargesummary where ip_no=?  and tr_slno is null and cv_slno is null)"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", _IpNo & "")
                        cmd.Parameters.AddWithValue("?", _IpNo & "")
                        cmd.CommandText = sQry
                        cmd.ExecuteNonQuery()
                    End If
                End If
            End If
            cn.Close()
            Return True
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the images for a discharge from two sources merged with UNION ALL. The first is EMR
    ''' entries whose data definition is flagged as a discharge image, tagged 'DYN'. The second is
    ''' uploaded discharge files of type IMAGE, tagged 'DS'. All rows are sorted by entry date,
    ''' newest first.
    ''' </summary>
    Public Function GetDischargeImages(ByVal ip_no As String, Optional ByVal CVSlno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal Docode As String = "") As DataTable
        Dim AppSet As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim sQuery As String = ""
        Dim dtImages As New DataTable
        Try
            con.ConnectionString = AppSet.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' Calling .Length on a Nothing argument below throws inside the Try, so the method
            ' logs the error and returns Nothing.
            sClinicalUser = AppSet.GetClinicalUser
            sQuery = " select emr_datamast.EDC_CONTROLDATA,IPCOMPLAINTEXAM.ICC_DATA,IPCOMPLAINTEXAM.ICD_ENTDATE,IPCOMPLAINTEXAM.OPN_KEY,emr_datamast.EDC_DESC, "
            sQuery = sQuery & " IPCOMPLAINTEXAM.EDN_TYPE, IPCOMPLAINTEXAM.EDN_SLNO,'DYN' ImageFrom,0 PHY_SLNO from " & sClinicalUser & "IPCOMPLAINTEXAM," & sClinicalUser & "emr_datamast where "
            sQuery = sQuery & " emr_datamast.edn_slno = IPCOMPLAINTEXAM.edn_slno "
            sQuery = sQuery & " and EDC_DISCHARGEIMAGE='Y' "
            If ip_no.Length > 0 Then
                sQuery = sQuery & " and IP_NO= ?"
                cmd.Parameters.AddWithValue("?", ip_no)
            End If
            ' An empty CVSlno or TrSlno does not drop the filter as an empty ip_no or Docode does.
            ' It requires the column to be null, so by default only rows outside any transfer or
            ' cv record are returned.
            If CVSlno.Length > 0 Then
                sQuery = sQuery & " and  CV_SLNO=?"
                cmd.Parameters.AddWithValue("?", CVSlno)
            Else
                sQuery = sQuery & " and  CV_SLNO is null"
            End If
            If TrSlno.Length > 0 Then
                sQuery = sQuery & " and TR_SLNO=? "
                cmd.Parameters.AddWithValue("?", TrSlno)
            Else
                sQuery = sQuery & " and  TR_SLNO is null"
            End If
            If Docode.Length > 0 Then
                sQuery = sQuery & " and  Do_Code= ?"
                cmd.Parameters.AddWithValue("?", Docode)
            End If
            ' The second SELECT aliases its columns to the first one's names and types so the
            ' union loads into one table schema. The ORDER BY at the end applies to the whole
            ' union.
            sQuery = sQuery & " union all"
            sQuery = sQuery & " SELECT DPC_FTPFILENAME EDC_CONTROLDATA,"
            sQuery = sQuery & "   DPC_FTPFILENAME ICC_DATA,"
            sQuery = sQuery & "   DPD_DOCDATE ICD_ENTDATE,"
            sQuery = sQuery & "   DISCHARGEPATIENTFILES.DS_SLNO OPN_KEY,"
            sQuery = sQuery & "   '' EDC_DESC,"
            sQuery = sQuery & "   0 EDN_TYPE,"
            sQuery = sQuery & "   0 EDN_SLNO,'DS' ImageFrom,nvl(DISCHARGEPATIENTFILES.PHY_SLNO,0) PHY_SLNO  "
            sQuery = sQuery & " FROM " & sClinicalUser & "DISCHARGEPATIENTFILES,"
            sQuery = sQuery & "   " & sClinicalUser & "dischargesummary"
            sQuery = sQuery & " WHERE dischargesummary.IP_NO = DISCHARGEPATIENTFILES.ip_no AND dischargesummary.DS_SLNO = DISCHARGEPATIENTFILES.DS_SLNO "
            sQuery = sQuery & " and upper(DPC_FILETYPE)='IMAGE' "
            ' Parameters for the second half are added again in marker order. Example: ip_no "IP1"
            ' with the rest empty binds ["IP1", "IP1"], one per half.
            If ip_no.Length > 0 Then
                sQuery = sQuery & " and DISCHARGEPATIENTFILES.IP_NO= ?"
                cmd.Parameters.AddWithValue("?", ip_no)
            End If
            If CVSlno.Length > 0 Then
                sQuery = sQuery & " and  CV_SLNO=?"
                cmd.Parameters.AddWithValue("?", CVSlno)
            Else
                sQuery = sQuery & " and  CV_SLNO is null"
            End If
            If TrSlno.Length > 0 Then
                sQuery = sQuery & " and TR_SLNO=? "
                cmd.Parameters.AddWithValue("?", TrSlno)
            Else
                sQuery = sQuery & " and  TR_SLNO is null"
            End If
            If Docode.Length > 0 Then
                sQuery = sQuery & " and DISCHARGEPATIENTFILES.Do_Code= ?"
                cmd.Parameters.AddWithValue("?", Docode)
            End If
            sQuery = sQuery & " ORDER BY ICD_ENTDATE DESC "
            cmd.CommandText = sQuery
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtImages.Load(dr)
            End Using

            con.Close()
            Return dtImages
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stores cnt + 1 as the summary's print-copy count. It writes the value given rather than
    ''' incrementing the column, so a caller normally passes the value just read by
    ''' GetdischargePrintCount: 2 is stored as 3.
    ''' </summary>
    Public Function UpdatedischargePrintCopy(ByVal Dsslno As String, ByVal cnt As Integer) As Boolean
        Dim trans As OleDb.OleDbTransaction
        Dim sQuery As String = ""
        Dim AppSet As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim classDb As New ClassDbFunctions

        Try
            sClinicalUser = AppSet.GetClinicalUser()
            cn.ConnectionString = AppSet.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' A transaction wraps the single update, and the Catch rolls it back when one was
            ' started. If the connection fails to open, trans stays Nothing and is skipped.
            trans = cn.BeginTransaction
            cmd.Transaction = trans
            sQuery = " update " & sClinicalUser & "dischargesummary set DSC_PRINTCOPY =" & cnt + 1 & "  where DS_SLNO = ? "
            cmd.Parameters.AddWithValue("?", Dsslno & "")
            cmd.CommandText = sQuery
            cmd.ExecuteNonQuery()
            trans.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the print-copy count of a summary. A null column, a missing row and a failure all
    ''' return 0, so 0 alone does not tell them apart.
    ''' </summary>
    Public Function GetdischargePrintCount(ByVal Dsslno As String) As Integer
        Dim sQuery As String = ""
        Dim AppSet As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim classDb As New ClassDbFunctions
        Dim IntCnt As String = ""

        Try
            sClinicalUser = AppSet.GetClinicalUser()
            cn.ConnectionString = AppSet.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sQuery = " Select nvl(DSC_PRINTCOPY,0) cnt from  " & sClinicalUser & "dischargesummary  where DS_SLNO = ? "
            cmd.Parameters.AddWithValue("?", Dsslno & "")
            cmd.CommandText = sQuery
            ' nvl turns a null column into 0. A missing row makes ExecuteScalar return Nothing,
            ' which becomes "" here, and Val("") is 0.
            IntCnt = cmd.ExecuteScalar & ""
            cn.Close()
            Return CInt(Val(IntCnt))
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the enabled summary fields configured for a department, joining the master template
    ''' to the department's report template. Where the department leaves an override empty, the
    ''' master value is used.
    ''' </summary>
    Public Function GetDischargeSummTemplate(ByVal DpCode As String, Optional nDtnSlno As Integer = 0) As DataTable
        Dim AppSet As New AppSettings
        ' This method uses System.Data.OracleClient and a separate connection string, so it binds
        ' by name (:DpCode) instead of by position like the OleDb methods.
        Dim cmd As New System.Data.OracleClient.OracleCommand
        Dim con As New System.Data.OracleClient.OracleConnection
        Dim sQuery As String = ""
        Dim dtTemplate As New DataTable
        Try
            con.ConnectionString = AppSet.GetConnectionStringForFunc
            con.Open()
            cmd.Connection = con
            sClinicalUser = AppSet.GetClinicalUser
            sQuery = " SELECT DisSummTemplate.DTN_SLNO AS SlNo, "
            sQuery = sQuery & "         DisSummTemplate.DTC_DESC, "
            sQuery = sQuery & "         DisSummTemplate.DTC_STATUS, "
            sQuery = sQuery & "         DisSummTemplate.DTC_DBCOLUMNNAME, "
            sQuery = sQuery & "         DisSummTemplate.DTD_EDDATE, "
            sQuery = sQuery & "         DisSummTemplate.DTC_DISPLAYDESC, "
            sQuery = sQuery & "         DisSummTemplate.DTC_USCODE, "
            ' The department's sort order wins unless it is null or 0. Example: department 0 and
            ' master 7 gives 7, while department 4 gives 4. The display description and report
            ' sort order below follow the same fallback.
            sQuery = sQuery & "         DECODE(NVL(DISSUMMREPORTTEMPLATE.DTN_SORTORDER,0),0, DisSummTemplate.DTN_SORTORDER,DISSUMMREPORTTEMPLATE.DTN_SORTORDER) DTN_SORTORDER,"
            sQuery = sQuery & "         DisSummTemplate.DTC_TEXTTYPE,"
            sQuery = sQuery & "         DisSummTemplate.DTC_CTRLTYPE,"
            sQuery = sQuery & "         DisSummTemplate.DTC_CUSTOM, "
            sQuery = sQuery & "         nvl(DISSUMMREPORTTEMPLATE.DTC_TEMPLATE,'N') As DTC_TEMPLATE, "
            sQuery = sQuery & "         decode(nvl(DISSUMMREPORTTEMPLATE.DTC_DISPLAYDESCRPT,'X'),'X', DisSummTemplate.DTC_DESC,DISSUMMREPORTTEMPLATE.DTC_DISPLAYDESCRPT) DTC_DISPLAYDESCRPT, "
            sQuery = sQuery & "         decode(nvl(DISSUMMREPORTTEMPLATE.DTN_SORTORDERRPT,0),0, DisSummTemplate.DTN_SORTORDER,DISSUMMREPORTTEMPLATE.DTN_SORTORDERRPT) DTN_SORTORDERRPT, "
            sQuery = sQuery & "         DISSUMMREPORTTEMPLATE.DTC_TYPE, "
            ' DataExist is the report template's DTC_DESC or 'N' when that is null. MAINTYPE
            ' defaults the master type to 'R' when unset.
            sQuery = sQuery & "         nvl( DISSUMMREPORTTEMPLATE.DTC_DESC,'N') DataExist,nvl(DisSummTemplate.DTC_TYPE,'R') MAINTYPE,nvl(DTC_SOURCE,'N') DTC_SOURCE, "
            sQuery = sQuery & "        nvl(DisSummTemplate.DTC_NEW,'N') DTC_NEW,DTC_PREDISDBCOULMNNAME,NVL(DISSUMMREPORTTEMPLATE.DTC_DEATHSUM,'N') DTC_DEATHSUM,dischargesummarytemplate.DTC_DESCRIPTION "
            sQuery = sQuery & "    FROM " & sClinicalUser & "DisSummTemplate," & sClinicalUser & "DISSUMMREPORTTEMPLATE," & sClinicalUser & "dischargesummarytemplate "
            sQuery = sQuery & "   WHERE  "
            sQuery = sQuery & "  DisSummTemplate.DTN_SLNO=DISSUMMREPORTTEMPLATE.DTN_SLNO  AND "
            sQuery = sQuery & "  DISSUMMREPORTTEMPLATE.DTC_DPCODE = :DpCode "
            cmd.Parameters.AddWithValue("DpCode", DpCode & "")
            sQuery = sQuery & " and DisSummTemplate.DTC_STATUS = 'Y' "
            sQuery = sQuery & " AND DISSUMMREPORTTEMPLATE.DTC_TYPE = 'E' "
            ' The (+) on both conditions keeps every template field even when no
            ' dischargesummarytemplate row has DTN_NO equal to nDtnSlno. In that case
            ' DTC_DESCRIPTION is null, and the default 0 selects rows with DTN_NO 0.
            sQuery = sQuery & " and DisSummTemplate.dtn_slno = dischargesummarytemplate.DTN_SLNO(+) and   dischargesummarytemplate.DTN_NO(+)=" & nDtnSlno & " "
            ' Rows come back in the master DTN_SORTORDER, not the returned DTN_SORTORDER column,
            ' which may carry the department override.
            sQuery = sQuery & " order by DisSummTemplate.DTN_SORTORDER"
            cmd.CommandText = sQuery
            Using dr As System.Data.OracleClient.OracleDataReader = cmd.ExecuteReader()
                dtTemplate.Load(dr)
            End Using
            con.Close()
            Return dtTemplate
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
End Class
