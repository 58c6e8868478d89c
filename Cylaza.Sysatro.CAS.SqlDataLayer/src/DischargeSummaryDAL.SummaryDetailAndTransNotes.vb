' Reads and writes discharge-summary data in an Oracle database over OLE DB.
' GetDischargeSummarydtl builds one paged query from admissions that have an approved summary, and
' can add transfer-doctor rows and cross-visit rows with UNION ALL. DischargeTransNotesDAL saves a
' transfer note header with its detail rows in one transaction: it either inserts under a new
' serial or finds an existing header and replaces its details. LoadVitals returns the latest
' vital-sign entry for an admission. Every method opens and disposes its own connection, logs any
' exception through AppSettings.SaveTextToFile and returns Nothing or False instead of rethrowing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Reflection.MethodBase
Imports System.Globalization
Imports System.Web
Partial Public Class DischargeSummaryDAL
    ''' <summary>
    ''' Binds values with positional "?" markers, which OLE DB matches by order alone, so every
    ''' AddWithValue call must come in the same order as its "?" in the finished text. This holds
    ''' across all three branches. Paging applies unless both ListCount and PageNumber are -1.
    ''' </summary>
    Public Function GetDischargeSummarydtl(ByVal PtNo As String, ByVal DoCode As String, ByVal DischargeFrom As Date, ByVal DischargeTo As Date, Optional ByVal showReferenceDisSumList As String = "N", Optional ByVal showTrnsDisSumList As String = "N", Optional ByVal MHCODE As String = "", Optional ByVal ListCount As Integer = -1, Optional ByVal PageNumber As Integer = -1) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _DataTable As DataTable
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim selCmd As String = ""
        Dim _DataReader As OleDbDataReader
        Dim orderby As String
        _DataTable = New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' The clinical-user text goes directly in front of dischargesummary in each FROM
            ' clause, with no separator added here.
            sClinicalUser = _AppSettings.GetClinicalUser()
            orderby = ""
            orderby &= " ipadmiss.IPD_DATE desc "
            selCmd = "Select * from ("
            ' Each branch of the UNION ALL must return the same columns in the same order. Here,
            ' missing dates become the sentinel 01/01/8000 23:59:59, and empty literals ('' is
            ' NULL in Oracle) fill CV_SLNO, cvc_close and tr_slno, which only the other branches
            ' supply. Any sex code other than M, F or T, including null, comes out as 'Other'.
            selCmd &= " SELECT row_number() over( order by " & orderby & " ) RowNumber, IPADMISS.IPD_DATE,IPADMISS.ip_no,INITCAP(DOCTOR.Doc_Name) Doc_Name,IPADMISS.DO_CODE,SPECIALITY.DP_CODE,decode(IPADMISS.ptc_sex,'M','Male','F','Female','T','Transgender','O','Other','Other') ptc_sex ,nvl(IPADMISS.ptn_yearage,0) ptn_yearage,nvl(IPADMISS.ptn_monthage,0) ptn_monthage ,nvl(IPADMISS.ptn_dayage,0) ptn_dayage ,"
            selCmd &= " BED.bdc_no,NURSTATION.nsc_alias ,IPADMISS.IPC_STATUS,NVL (IPADMISS.IPD_DISC, to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss'))  IPD_DISC,to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss') trd_date,'' CV_SLNO,'' cvc_close,'' tr_slno, NURSTATION.NSC_DESC Nsc_Desc,INITCAP(Patient.Ptc_ptname) Ptc_ptname,IPADMISS.PT_No ptno,nvl(Patient.PTD_DOB,to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss')) PTD_DOB,Patient.PTC_MOBILE, "
            ' A null status counts as 'N' and shows as Admitted, and any other status shows as
            ' Discharged. Disprepaid is 'Y' when a summary row with a non-zero DS_SLNO was joined.
            selCmd &= "Patient.PTC_PATIENTIMAGENAME PatientPhoto,decode(nvl(IPADMISS.IPC_STATUS,'N'),'N','Admitted','Discharged') Patstatus,decode(nvl(Ds_Slno,0),0,'N','Y') Disprepaid ,Dissum.DS_SLNO,INITCAP (salutation.sac_alias) sac_alias,"
            ' Sc_Status is 'I' when an insurance serial is present, otherwise 'S' when a scheme
            ' code is present, otherwise 'N'.
            selCmd &= " Case When Nvl(Ipadmiss.Ins_Slno,'N') <> 'N' Then 'I' Else Case When Nvl(Ipadmiss.Sc_Code,'N') <> 'N' Then 'S' Else 'N' End End Sc_Status,Nvl(Ipadmiss.Cu_Code,'N') Cu_Code "
            selCmd &= " , doctor.doc_qual,doctor.doc_mobile,doctor.doc_imagepath,doctor.DOC_ALIAS"
            selCmd &= " FROM IPADMISS,DOCTOR,SPECIALITY,BED,NURSTATION,salutation,Patient," & sClinicalUser & "dischargesummary Dissum WHERE "
            selCmd &= " IPADMISS.DO_CODE=DOCTOR.DO_CODE  AND  DOCTOR.SP_CODE=SPECIALITY.SP_CODE  and "
            selCmd &= " IPADMISS.Pt_no=Patient.Pt_no and  "
            selCmd &= " IPADMISS.bd_code=BED.bd_code and  BED.ns_code=NURSTATION.ns_code AND ipadmiss.sa_code = salutation.sa_code(+) "
            ' The single bound value is compared as one string, so PtNo can match only one patient
            ' number.
            If PtNo.Trim <> "" Then
                selCmd &= "  AND  IPADMISS.PT_NO in (?) "
                _OleDbCommand.Parameters.AddWithValue("?", PtNo)
            End If
            If DoCode.Trim <> "" Then
                selCmd &= " and IPADMISS.DO_CODE=?"
                _OleDbCommand.Parameters.AddWithValue("?", DoCode)
            End If
            If MHCODE.Trim <> "" Then
                selCmd &= " and IPADMISS.IPC_MHCODE=?"
                _OleDbCommand.Parameters.AddWithValue("?", MHCODE)
            End If
            ' The summary table is outer-joined on admission and doctor. Because dsc_approval =
            ' 'Y' has no (+), only admissions that have a matching approved summary survive in
            ' this branch.
            selCmd &= " And IPADMISS.ip_no=Dissum.ip_no(+) "
            selCmd &= "AND dissum.dsc_approval = 'Y'"
            selCmd &= " AND IPADMISS.DO_CODE = Dissum.do_code(+) "

            ' A null patient flag is treated as 'N', so only rows flagged 'N' or null are kept.
            selCmd &= " And NVL(IPADMISS.IPC_PTFLAG,'N') = 'N' "
            ' The (+) marks these conditions as belonging to the outer-joined side, so the matched
            ' summary must not be one tied to a transfer or to a cross visit.
            selCmd &= " and tr_slno(+) is null "
            selCmd &= " and cv_slno(+) is null "
            ' DateTime.MinValue turns the filter off. Otherwise the range runs from midnight on
            ' DischargeFrom to 23:59:59 on DischargeTo, formatted with the invariant culture so
            ' the text always fits the dd/MM/yyyy mask. Only this first branch is filtered by
            ' date.
            If DischargeFrom <> DateTime.MinValue Then
                selCmd &= " and IPADMISS.ipd_disc between to_date('" & DischargeFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                          " and  to_date('" & DischargeTo.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            ' Adds one row per transferdoc entry, with the receiving doctor (tr_crdocode) in the
            ' DO_CODE position. In this branch, sex codes other than M or F become null, ages are
            ' not defaulted to 0, and the status reads Transferred once trd_date is set.
            If showTrnsDisSumList = "Y" Then
                selCmd &= " UNION ALL "
                selCmd &= " SELECT row_number() over( order by " & orderby & " ) RowNumber, IPADMISS.IPD_DATE,transferdoc.ip_no,INITCAP(DOCTOR.Doc_Name) Doc_Name,transferdoc.tr_crdocode,SPECIALITY.DP_CODE,decode(IPADMISS.ptc_sex,'M','Male','F','Female') ptc_sex ,IPADMISS.ptn_yearage,IPADMISS.ptn_monthage,IPADMISS.ptn_dayage,BED.bdc_no,NURSTATION.nsc_alias , IPADMISS.IPC_STATUS,NVL (IPADMISS.IPD_DISC, to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss'))  IPD_DISC, nvl(trd_date,to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss')) trd_date,'' CV_SLNO,'' cvc_close,transferdoc.tr_slno tr_slno, NURSTATION.NSC_DESC Nsc_Desc,INITCAP(Patient.Ptc_ptname) Ptc_ptname,IPADMISS.PT_No ptno,nvl(Patient.PTD_DOB,to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss')) PTD_DOB,Patient.PTC_MOBILE,  " & _
            " Patient.PTC_PATIENTIMAGENAME PatientPhoto,decode(trd_date,NULL,'Admitted','Transferred') Patstatus,decode(nvl(Ds_Slno,0),0,'N','Y') Disprepaid ,Dissum.DS_SLNO,INITCAP (salutation.sac_alias) sac_alias, " & _
            " Case When Nvl(Ipadmiss.Ins_Slno,'N') <> 'N' Then 'I' Else Case When Nvl(Ipadmiss.Sc_Code,'N') <> 'N' Then 'S' Else 'N' End End Sc_Status,Nvl(Ipadmiss.Cu_Code,'N') Cu_Code  " & _
            " , doctor.doc_qual,doctor.doc_mobile,doctor.doc_imagepath,doctor.DOC_ALIAS " & _
            " FROM IPADMISS,DOCTOR,SPECIALITY,BED,NURSTATION,transferdoc,Patient,salutation," & sClinicalUser & "dischargesummary Dissum WHERE  transferdoc.tr_crdocode=DOCTOR.DO_CODE  AND  DOCTOR.SP_CODE=SPECIALITY.SP_CODE  and  IPADMISS.bd_code=BED.bd_code and  BED.ns_code=NURSTATION.ns_code and ipadmiss.ip_no = transferdoc.ip_no AND ipadmiss.sa_code = salutation.sa_code(+)  "
                selCmd &= " AND IPADMISS.Pt_no=Patient.Pt_no  "
                selCmd &= " And NVL(IPADMISS.IPC_PTFLAG,'N') = 'N' "
                ' These parameters follow those of the first branch, which keeps the overall
                ' binding order.
                If PtNo.Trim <> "" Then
                    selCmd &= "  AND  IPADMISS.PT_NO in (?) "
                    _OleDbCommand.Parameters.AddWithValue("?", PtNo)
                End If
                If DoCode.Trim <> "" Then
                    selCmd &= " and transferdoc.tr_crdocode=?"
                    _OleDbCommand.Parameters.AddWithValue("?", DoCode)
                End If
                If MHCODE.Trim <> "" Then
                    selCmd &= " and transferdoc.MH_CODE=?"
                    _OleDbCommand.Parameters.AddWithValue("?", MHCODE)
                Else
                    selCmd &= " and transferdoc.MH_CODE=?"
                    _OleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                End If
                ' The summary for a transfer row is matched through its transfer serial rather
                ' than through the admission.
                selCmd &= " AND transferdoc.tr_slno       =Dissum.tr_slno(+)"
                selCmd &= " and cv_slno is null "
            End If


            ' Adds one row per inpatient cross visit (cvc_IPOP = 'I') whose status is not 'C',
            ' with a null status read as 'P'. trd_date carries the visit date, and the status
            ' reads Closed once cvc_close holds anything other than 'N'.
            If showReferenceDisSumList = "Y" Then
                selCmd &= " UNION ALL "
                selCmd &= "SELECT row_number() over( order by " & orderby & " ) RowNumber, IPADMISS.IPD_DATE,PATCROSSVISIT.ip_no,INITCAP(DOCTOR.Doc_Name) Doc_Name,PATCROSSVISIT.DO_CODE,SPECIALITY.DP_CODE,decode(IPADMISS.ptc_sex,'M','Male','F','Female') ptc_sex ,IPADMISS.ptn_yearage,IPADMISS.ptn_monthage,IPADMISS.ptn_dayage,BED.bdc_no,NURSTATION.nsc_alias , IPADMISS.IPC_STATUS,NVL (IPADMISS.IPD_DISC, to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss'))  IPD_DISC, nvl(CV_DAte,to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss')) trd_date , PATCROSSVISIT.CV_SLNO,cvc_close,'' tr_slno, NURSTATION.NSC_DESC Nsc_Desc,INITCAP(Patient.Ptc_ptname) Ptc_ptname,IPADMISS.PT_No ptno,nvl(Patient.PTD_DOB,to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss')) PTD_DOB,Patient.PTC_MOBILE,  "
                selCmd &= " Patient.PTC_PATIENTIMAGENAME PatientPhoto,decode(nvl(cvc_close,'N'),'N','Admitted','Closed') Patstatus,decode(nvl(Ds_Slno,0),0,'N','Y') Disprepaid ,Dissum.DS_SLNO,INITCAP (salutation.sac_alias) sac_alias, "
                selCmd &= "Case When Nvl(Ipadmiss.Ins_Slno,'N') <> 'N' Then 'I' Else Case When Nvl(Ipadmiss.Sc_Code,'N') <> 'N' Then 'S' Else 'N' End End Sc_Status,Nvl(Ipadmiss.Cu_Code,'N') Cu_Code  "
                selCmd &= " , doctor.doc_qual,doctor.doc_mobile,doctor.doc_imagepath,doctor.DOC_ALIAS "
                selCmd &= " From IPADMISS, PATCROSSVISIT, Salutation,bed,DOCTOR,SPECIALITY,NURSTATION,Patient," & sClinicalUser & "dischargesummary Dissum "
                selCmd &= "  WHERE IPADMISS.IP_NO=PATCROSSVISIT.IP_NO AND "
                selCmd &= " IPADMISS.SA_CODE=SALUTATION.SA_CODE(+) AND "
                selCmd &= " IPADMISS.Pt_no=Patient.Pt_no AND "
                selCmd &= "  NVL(IPADMISS.IPC_PTFLAG,'N') = 'N' AND"
                selCmd &= " ipadmiss.bd_code=bed.bd_code and  BED.ns_code=NURSTATION.ns_code"
                selCmd &= " AND  nvl(PATCROSSVISIT.CV_STATUS,'P')!='C' "
                selCmd &= " and cvc_IPOP='I' "
                If PtNo.Trim <> "" Then
                    selCmd &= "  AND  IPADMISS.PT_NO in (?) "
                    _OleDbCommand.Parameters.AddWithValue("?", PtNo)
                End If
                ' The doctor and speciality come from the cross-visit doctor, not the admitting
                ' doctor.
                selCmd &= " and PATCROSSVISIT.DO_CODE=DOCTOR.DO_CODE  AND  DOCTOR.SP_CODE=SPECIALITY.SP_CODE  "
                If DoCode.Trim <> "" Then
                    selCmd &= " and PATCROSSVISIT.DO_CODE=?"
                    _OleDbCommand.Parameters.AddWithValue("?", DoCode)
                End If
                ' As in the transfer branch, an empty MHCODE falls back to the session "HoCode"
                ' value.
                If MHCODE.Trim <> "" Then
                    selCmd &= " and PATCROSSVISIT.CVC_MHCODE=?"
                    _OleDbCommand.Parameters.AddWithValue("?", MHCODE)
                Else
                    selCmd &= " and PATCROSSVISIT.CVC_MHCODE=?"
                    _OleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))

                End If
                ' The summary for a cross-visit row is matched through its cross-visit serial.
                selCmd &= " AND PATCROSSVISIT.CV_SLNO=Dissum.CV_SLNO(+) "
                selCmd &= " and tr_slno is null "

            End If
            ' Closes the derived table so the outer query can filter on the RowNumber alias.
            selCmd &= " )"
            If ListCount = -1 And PageNumber = -1 Then
                selCmd &= " "
            Else
                ' Each branch numbers its own rows from 1 by admission date, newest first, so the
                ' range is taken from every included branch. For example, PageNumber 3 with
                ' ListCount 10 gives RowNumber between 21 and 30.
                selCmd &= "  where " & " RowNumber between " & (PageNumber - 1) * ListCount + 1 & "  " & " and " & PageNumber * ListCount
            End If
            _OleDbCommand.CommandText = selCmd

            ' The Using block closes the reader once DataTable.Load has copied every row.
            _DataReader = _OleDbCommand.ExecuteReader()
            Using _DataReader
                _DataTable.Load(_DataReader)
            End Using

            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            Dim appSetting As AppSettings = _AppSettings
            appSetting.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function


End Class
''' <summary>
''' Maintains discharge transfer notes: a DisTransNote header with DisTransNoteDet detail rows keyed
''' by the same DNN_SLNO. It also reads the latest vital signs for an admission.
''' </summary>
Public Class DischargeTransNotesDAL
    Private sClinicalUser As String = ""
    ''' <summary>
    ''' Mode "N" inserts a new note. Any other value, including the default Nothing, takes the
    ''' update path. Returns True only after commit, and False after rollback and logging.
    ''' </summary>
    Public Function SaveEditDischargeTransNotes(ByVal _dischargeTransDto As DischargeTranNotesDto, Optional ByVal Mode As Char = Nothing) As Boolean
        Dim _AppSettings As New AppSettings

        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim selCmd As String = ""
        Dim Tran As OleDbTransaction
        Dim GetNO As Integer = 0
        Dim Cnt As Integer = 0
        Dim _DataTable As New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sClinicalUser = _AppSettings.GetClinicalUser()
            ' One transaction covers the lock, the header and every detail row, so a failure at
            ' any step leaves none of them saved.
            Tran = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = Tran
            If Mode = "N" Then
                ' The exclusive lock lasts until commit or rollback. This stops another save from
                ' reading the same maximum before this insert commits. For example, a current
                ' maximum of 41 gives 42, and an empty table gives NVL 0 and so 1.
                _OleDbCommand.CommandText = " lock table DisTransNote in exclusive mode "
                _OleDbCommand.ExecuteNonQuery()
                selCmd = " select nvl  ( max(DNN_SLNO),0) as cnt  from DisTransNote "
                _OleDbCommand.CommandText = selCmd
                GetNO = _OleDbCommand.ExecuteScalar + 1
                selCmd = " insert into DisTransNote (DNN_SLNO,IP_NO,DO_CODE,DNC_VITALENT,DND_ACTUALCHECKOUT,DND_EDDATE,DNC_USCODE) "
                With _dischargeTransDto
                    selCmd = " insert into DisTransNote (DNN_SLNO,IP_NO,DO_CODE,DNC_VITALENT,DND_ACTUALCHECKOUT,DND_EDDATE,DNC_USCODE) "
                    selCmd &= "values("
                    selCmd &= "" & GetNO & ","
                    selCmd &= "?,"
                    ' If(x, "") replaces a null string with an empty string before binding.
                    _OleDbCommand.Parameters.AddWithValue("?", If(.IP_NO, ""))
                    selCmd &= "?,"
                    _OleDbCommand.Parameters.AddWithValue("?", If(.DO_CODE, ""))
                    selCmd &= "?,"
                    _OleDbCommand.Parameters.AddWithValue("?", If(.VITALENT, ""))
                    ' A 24-hour time such as 14:05:09 becomes "02:05:09 PM", and Oracle's AM mask
                    ' element also accepts PM. The update path rebuilds this same text to find the
                    ' header, so the checkout time must match to the second.
                    selCmd &= " to_date('" & .ACTUALCHECKOUT.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),"
                    selCmd &= " sysdate,"
                    selCmd &= "?)"
                    _OleDbCommand.Parameters.AddWithValue("?", If(.US_CODE, ""))
                    _OleDbCommand.CommandText = selCmd
                    _OleDbCommand.ExecuteNonQuery()
                End With
                ' Skips details whose Values is empty. In VB, Nothing compares equal to "", so a
                ' null value is skipped too.
                For Each mydetDto As DischargeTranNoteDet In _dischargeTransDto.dischargeTranDetList
                    If mydetDto.Values <> "" Then
                        ' Clears the parameters left over from the header insert or the previous
                        ' detail, so only this row's three values are bound.
                        _OleDbCommand.Parameters.Clear()
                        selCmd = " insert into DisTransNoteDet (DNN_SLNO,PCN_SLNO,DNC_VERIFY,DNC_VALUES,DND_EDDATE,DNC_USCODE) "
                        selCmd &= "values("
                        selCmd &= "" & GetNO & ","
                        selCmd &= "" & mydetDto.PCN_SLNO & ","
                        selCmd &= "?,"
                        _OleDbCommand.Parameters.AddWithValue("?", If(mydetDto.Verify, ""))
                        selCmd &= " ?,"
                        _OleDbCommand.Parameters.AddWithValue("?", mydetDto.Values)
                        selCmd &= " sysdate,"
                        selCmd &= "?)"
                        _OleDbCommand.Parameters.AddWithValue("?", If(mydetDto.US_CODE, ""))
                        _OleDbCommand.CommandText = selCmd
                        _OleDbCommand.ExecuteNonQuery()
                    End If
                Next

            Else

                ' The update changes only the edit date and user. Its three parameters bind in
                ' text order: user, doctor, admission. VITALENT and the checkout time are left as
                ' stored.
                With _dischargeTransDto
                    selCmd = " update DisTransNote set "
                    selCmd &= "DND_EDDATE=sysdate,"
                    selCmd &= "DNC_USCODE=? "
                    _OleDbCommand.Parameters.AddWithValue("?", If(.US_CODE, ""))
                    selCmd &= "where  DO_CODE=?"
                    _OleDbCommand.Parameters.AddWithValue("?", If(.DO_CODE, ""))
                    selCmd &= " and IP_NO= ? and DND_ACTUALCHECKOUT=to_date('" & .ACTUALCHECKOUT.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM')"
                    _OleDbCommand.Parameters.AddWithValue("?", If(.IP_NO, ""))
                    _OleDbCommand.CommandText = selCmd
                    _OleDbCommand.ExecuteNonQuery()
                End With
                With _dischargeTransDto
                    _OleDbCommand.Parameters.Clear()
                    selCmd = " select DNN_SLNO from   DisTransNote "
                    selCmd &= " where  DO_CODE=?"
                    _OleDbCommand.Parameters.AddWithValue("?", If(.DO_CODE, ""))
                    selCmd &= " and IP_NO= ? and DND_ACTUALCHECKOUT=to_date('" & .ACTUALCHECKOUT.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM')"
                    _OleDbCommand.Parameters.AddWithValue("?", If(.IP_NO, ""))
                    _OleDbCommand.CommandText = selCmd
                    ' ExecuteScalar returns the first DNN_SLNO found, or Nothing when no header
                    ' matches. Nothing converts to 0, which raises the exception and rolls back
                    ' the transaction.
                    Cnt = _OleDbCommand.ExecuteScalar
                    If Cnt = 0 Then
                        Throw New InvalidOperationException("No discharge transfer note matches the doctor, admission and checkout time.")
                    End If

                End With
                _OleDbCommand.Parameters.Clear()
                ' Deletes every existing detail for the header, then inserts the non-empty ones
                ' again, so the saved detail set always equals the supplied list minus blank
                ' values.
                selCmd = "delete from DisTransNoteDet where DNN_SLNO=" & Cnt & ""
                _OleDbCommand.CommandText = selCmd
                _OleDbCommand.ExecuteNonQuery()
                For Each mydetDto As DischargeTranNoteDet In _dischargeTransDto.dischargeTranDetList
                    If mydetDto.Values <> "" Then
                        _OleDbCommand.Parameters.Clear()
                        selCmd = " insert into DisTransNoteDet (DNN_SLNO,PCN_SLNO,DNC_VERIFY,DNC_VALUES,DND_EDDATE,DNC_USCODE) "
                        selCmd &= "values("
                        selCmd &= "" & Cnt & ","
                        selCmd &= "" & mydetDto.PCN_SLNO & ","
                        selCmd &= "?,"
                        _OleDbCommand.Parameters.AddWithValue("?", If(mydetDto.Verify, ""))
                        selCmd &= " ?,"
                        _OleDbCommand.Parameters.AddWithValue("?", mydetDto.Values)
                        selCmd &= " sysdate,"
                        selCmd &= "?)"
                        _OleDbCommand.Parameters.AddWithValue("?", If(mydetDto.US_CODE, ""))
                        _OleDbCommand.CommandText = selCmd
                        _OleDbCommand.ExecuteNonQuery()
                    End If
                Next

            End If

            Tran.Commit()
            _OleDbConnection.Close()
            Return True
        Catch ex As Exception
            ' The check covers failures that happen before BeginTransaction has assigned Tran.
            If Tran IsNot Nothing Then Tran.Rollback()
            Dim appSetting As AppSettings = _AppSettings
            appSetting.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every vital-sign row recorded at the latest vtd_date for the admission, each row
    ''' carrying the name of the user who recorded it. Several rows come back if several share that
    ''' timestamp. A null ipno throws on .Length, which is caught and gives Nothing.
    ''' </summary>
    Public Function LoadVitals(ByVal ipno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _DataTable As New DataTable
        Dim selCmd As String = ""
        Dim sqlCmd As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            _OleDbCommand.Connection = _OleDbConnection
            selCmd = "select patvitalsigns.US_CODE,vtd_date,VT_SLNO,U.USC_NAME UserName,"
            selCmd &= "    NVL (VTN_TEMPRATURE, 0) Temperature,"
            ' Converts the stored Celsius value to Fahrenheit, rounded to 2 places. For example,
            ' 37 gives 37*9/5+32 = 98.6. A missing temperature becomes 0 and so 32.
            selCmd &= "  ROUND(((NVL(VTN_TEMPRATURE, 0) * 9 / 5) + 32), 2)"
            selCmd &= "        AS FarenHeat,"
            selCmd &= "      NVL (VTN_PULSE, 0) Pulse,"
            selCmd &= "     NVL (VTN_RESPIRATION, 0) Respiration,"
            selCmd &= "    NVL (VTN_SBP, 0) SBP,"
            selCmd &= "     NVL (VTN_DBP, 0) DBP,"
            selCmd &= "     NVL (VTN_SPO2, 0) SPO2,"
            selCmd &= "      NVL (VTN_PCO2, 0) PCO2,"
            selCmd &= "      NVL (VTN_AO2SN, 0) ETCO2,"
            selCmd &= "     NVL (VTN_BO2, 0) HCO3,"
            selCmd &= "     NVL (VTN_FHS, 0) FHS,"
            selCmd &= "     NVL (VTN_WEIGHT, 0) WEIGHT,"
            selCmd &= "     NVL (VTN_HEIGHT, 0) HEIGHT,"
            selCmd &= "     NVL (VTC_BOWELWASH, 0) BOWELWASH,"
            selCmd &= "     NVL (VTN_CVP, 0) CVP,"
            selCmd &= "     NVL (VTN_BMI , 0) BMI, "
            selCmd &= "     NVL (VTN_APGAR, 0) ApgarScore, "
            selCmd &= "     NVL (VTN_HC, 0) HeadCircum, "
            selCmd &= "     NVL (VTN_ABDOMGIRTH, 0) AbdominalGirth, "
            selCmd &= "     NVL (VTN_PH, 0) PH  from patvitalsigns, users U where   vtd_date=(select max(vtd_date) from patvitalsigns where "
            ' The same ipno is bound twice: first for the subquery's maximum date, then for the
            ' outer rows. Positional markers cannot be reused, so each needs its own parameter.
            If ipno.Length > 0 Then
                selCmd &= "ip_no=?)"
                _OleDbCommand.Parameters.AddWithValue("?", ipno)
            End If
            selCmd &= "And PATVITALSIGNS.US_CODE = U.US_CODE"
            ' Without this outer condition, rows from other admissions recorded at the same
            ' maximum timestamp would also be returned.
            If ipno.Length > 0 Then
                selCmd &= " AND PATVITALSIGNS.ip_no=? "
                _OleDbCommand.Parameters.AddWithValue("?", ipno)
            End If
            _OleDbCommand.CommandText = selCmd
            Using _DataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(_DataReader)
            End Using
            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            Dim appSetting As AppSettings = _AppSettings
            appSetting.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

End Class
