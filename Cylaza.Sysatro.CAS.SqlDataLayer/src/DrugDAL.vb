' Reads and writes inpatient medication records in an Oracle database over OleDb: schedules in
' PATDRUGSCHMAST, their daily clock times in PatDrugSchDetl, and individual dose rows in
' PATDRUGIVEN. InsertDrugScheduling turns each scheduled item into those rows. The list methods
' read them back by outlet, patient or named filter. MarkDrugToPatient,
' SaveDrugMarkForSingleEntry, StopDrugPrescription, StopDrugGiven and DeleteDrugPrescription
' change their state, each inside one transaction per call. Dose rows with PTC_SCHEDULEFROM 'D'
' come from InsertDrugScheduling's timeless mode, while rows with 'N' come from
' SaveDrugMarkForSingleEntry, and the single-entry readers tell the two apart by that column.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web


''' <summary>
''' Each method that queries builds SQL text, opens a fresh OleDbConnection from AppSettings, runs
''' it, and disposes the command and connection in Finally. Failures are not rethrown. They are
''' written through AppSettings.SaveTextToFile with the method name and the current request URL, and
''' the method then returns Nothing or False. That handler, like the Session reads in several
''' writers, goes through HttpContext.Current, so these methods need a live ASP.NET request.
''' </summary>
Public Class DrugDAL
    ''' <summary>
    ''' Prefix text placed directly in front of some table names (remarks, dosagemast,
    ''' IPMEDICINEPRESC, IPPATIENTCONSULT). Methods refresh it from AppSettings.GetClinicalUser
    ''' before building SQL. Because it is instance state, the dosagemast lookups inside
    ''' InsertDrugScheduling's dose loops depend on the value set by that method's own call to
    ''' CheckToGiveMedicineLastDate.
    ''' </summary>
    Private sClinicalUser As String = ""
    ''' <summary>
    ''' Builds the dose list for one nursing outlet from PATDRUGIVEN joined to the admission, bed,
    ''' ward, schedule and medicine tables, optionally narrowed to one patient and one named filter.
    ''' Rows are numbered in RowSlno and sorted by due time. The outlet condition is always added,
    ''' and Oracle treats '' as NULL, so an empty _outLet matches no rows.
    ''' </summary>
    Public Function GetDrugForPatietTodayList(Optional _outLet As String = "", Optional _IpNo As String = "",
                                            Optional _filter As String = "") As DataTable

        Dim oAppSettings As New AppSettings
        Dim oDataTable As DataTable
        ' The command and connection are created before Try so that Finally can dispose them even
        ' when reading settings or opening the connection fails.
        Dim sqlConn As New OleDb.OleDbConnection
        Dim sqlCmd As New OleDb.OleDbCommand
        Dim sSQL As String = ""
        oDataTable = New DataTable
        Try
            ' Read before the SQL is built because the remarks table name below is prefixed with
            ' it.
            sClinicalUser = oAppSettings.GetClinicalUser()
            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()
            ' ROW_NUMBER gives a 1-based display serial in due-time order. reqDate keeps the raw
            ' DATE for the final ORDER BY, while the TO_CHAR columns give the same moment as
            ' 12-hour and 24-hour text.
            sSQL = " SELECT ROW_NUMBER () OVER (ORDER BY PATDRUGIVEN.PTD_DATE ASC) AS RowSlno, "
            sSQL += "       PATDRUGIVEN.PDC_SLNO, "
            sSQL += "       PATDRUGIVEN.PTD_DATE reqDate, "
            sSQL += "       TO_CHAR (PATDRUGIVEN.PTD_DATE, 'dd/MM/yyyy hh12:mi:ss am') AS PTD_DATE, "
            sSQL += "       TO_CHAR (PATDRUGIVEN.PTD_DATE, 'dd/MM/yyyy hh24:mi:ss') AS PTD_DATE24HRS, "
            sSQL += "       TO_CHAR (PATDRUGIVEN.PTD_DATE, 'dd/MM/yyyy hh12:mi:ss am') AS PTD_DATETIME,"
            sSQL += "       PATDRUGIVEN.IP_NO, "
            sSQL += "       IPADMISS.PT_NO as PtNo, "
            ' The display name is the salutation alias with dots removed, then a period and space,
            ' then the patient name, all passed through INITCAP. For example, 'MR.' and 'ABC DEF'
            ' give 'Mr. Abc Def'.
            sSQL += "       INITCAP ( "
            sSQL += "             REPLACE (SALUTATION.SAC_ALIAS, '.', '') "
            sSQL += "          || '. ' "
            sSQL += "          || IPADMISS.PTC_PTNAME) "
            sSQL += "          PTC_PTNAME, "
            ' Catalogue and external medicines share one column set. IT_CODE falls back to the
            ' external EMN_CODE. ITC_DESC falls back to the external description followed by ' - '
            ' and the packing size, or the description alone when packing is null. medicinecode
            ' keeps the raw IT_CODE, which is null for external rows.
            sSQL += "       nvl(PATDRUGIVEN.IT_CODE,EXTMEDICINE.EMN_CODE) IT_CODE,PATDRUGIVEN.IT_CODE medicinecode, "
            sSQL += "       nvl(MEDDESC.ITC_DESC,EXTMEDICINE.EMC_MED_DESC || DECODE (EXTMEDICINE.EMC_PACKINGSIZE, NULL, '', ' - ' || EXTMEDICINE.EMC_PACKINGSIZE)) ITC_DESC , "
            sSQL += "       PATDRUGSCHMAST.PDN_DOSAGE, "
            sSQL += "       PATDRUGSCHMAST.PDC_STRENGTH AS strength, "
            sSQL += "       PATDRUGSCHMAST.PDC_UNCODE AS UomCode, "
            sSQL += "       UOM.UNC_DESC AS UomDesc, "
            sSQL += "       PATDRUGSCHMAST.OTHER_DESC AS frequency, "
            sSQL += "       PATDRUGIVEN.MR_CODE AS MrCode, "
            sSQL += "       MEDROUTE.MR_DESC AS MrRouteDesc, "
            sSQL += "       PATDRUGSCHMAST.PDN_RMCODE as RmCode, "
            sSQL += "       REMARKS.RMC_DESC AS RemarkDesc, "
            sSQL += "       PATDRUGSCHMAST.PDN_DAYS AS PeriodOfDays, "
            sSQL += "       PATDRUGSCHMAST.PDC_PERIODTYPE AS PeriodType, "
            ' Missing flags are reported as 'N' so callers can compare with 'Y' without null
            ' checks. The double-verification, controlled-drug and omit flags below follow the
            ' same rule.
            sSQL += "       NVL (PATDRUGIVEN.PTC_GIVEN, 'N') AS PTC_GIVEN, "
            sSQL += "       TO_CHAR (PATDRUGIVEN.PTD_GIVTIME, 'dd/MM/yyyy hh12:mi:ss am') AS GivenTime, "
            sSQL += "       TO_CHAR (PATDRUGIVEN.PTD_GIVTIME, 'dd/MM/yyyy hh24:mi:ss') AS GivenTime24, "
            sSQL += "       PATDRUGIVEN.PTC_GIVENBY, "
            sSQL += "       BED.BDC_NO, "
            sSQL += "       NURSTATION.OU_CODE, "
            sSQL += "       PATDRUGIVEN.PDC_SOS, "
            sSQL += "       PATDRUGIVEN.PTC_ONCEONLY, "
            ' The marked date uses 'hh' with 'am', so it is 12-hour text like PTD_DATE rather than
            ' 24-hour.
            sSQL += "       TO_CHAR (PATDRUGIVEN.PTD_MARKEDDATE, 'dd/MM/yyyy hh:mi:ss am') "
            sSQL += "          AS MrkdDate, "
            sSQL += "       NVL (MEDGENCOMB.CMC_DOUBLEVERIFICATION, 'N') AS DblVerifReqed, "
            sSQL += "       NVL (MEDGENCOMB.CMC_CONTROLLEDDRUG, 'N') AS ControlledDrug, "
            sSQL += "       NVL (PATDRUGIVEN.PTC_DOUBLEVERIFIED, 'N') AS DblVerifChk, "
            sSQL += "       PATDRUGIVEN.PTC_DOUBLEVERIFIEDUSER AS DblVerifUserCode, "
            ' One remark column serves both outcomes: the given remark when present, otherwise the
            ' rejection remark. This matches where MarkDrugToPatient stores each kind.
            sSQL += " NVL(PATDRUGIVEN.ptc_givenremarks,PATDRUGIVEN.PTC_REJECTEDREMARKS) as PtcGivenRemarks,TO_CHAR (PATDRUGIVEN.PTD_REJECTEDTIME, 'dd/MM/yyyy hh:mi:ss am') PTD_REJECTEDTIME,PTC_REJECTEDUSCODE,"
            sSQL += " NVL(PTC_OMIT,'N') PTC_OMIT,TO_CHAR (PATDRUGIVEN.PTD_OMITTIME, 'dd/MM/yyyy hh:mi:ss am') PTD_OMITTIME,PTC_OMITUSCODE,"
            sSQL += " MEDCATEGORY.MCC_DESC,MEDCATEGORY.MCC_ALIAS, "
            sSQL += " PATDRUGIVEN.EMN_CODE "
            sSQL += " FROM PATDRUGIVEN, "
            sSQL += "       ipadmiss, "
            sSQL += "       bed, "
            sSQL += "       NURSTATION, "
            sSQL += "       MEDDESC, "
            sSQL += "       MEDGENCOMB, "
            sSQL += "       SALUTATION, "
            sSQL += "       PATDRUGSCHMAST, "
            sSQL += "       medroute, "
            ' The remarks table is the only table in this query reached through the sClinicalUser
            ' prefix.
            sSQL += "       " & sClinicalUser & "remarks, "
            sSQL += "       EXTMEDICINE, "
            sSQL += "       uom,"
            sSQL += "      MEDCATEGORY "
            ' These are Oracle old-style joins, where (+) marks the optional side. A dose
            ' therefore still appears without a catalogue medicine, external medicine, generic,
            ' route, remark, unit or category row. The admission, salutation, bed and ward joins
            ' are inner, so a dose for a patient lacking any of those rows is dropped.
            sSQL += " WHERE     IPADMISS.IP_NO = PATDRUGIVEN.IP_NO "
            ' The schedule row matches by either catalogue or external code, together with serial
            ' and admission number. External medicines leave IT_CODE empty, so they can only match
            ' through EMN_CODE.
            sSQL += "       AND (PATDRUGSCHMAST.IT_CODE = PATDRUGIVEN.IT_CODE OR  PATDRUGSCHMAST.EMN_CODE = PATDRUGIVEN.EMN_CODE) "
            sSQL += "       AND PATDRUGSCHMAST.PDC_SLNO = PATDRUGIVEN.PDC_SLNO "
            sSQL += "       AND PATDRUGSCHMAST.IP_NO = PATDRUGIVEN.IP_NO "
            ' Stopped schedules, which StopDrugPrescription and StopDrugGiven mark 'S', drop out
            ' here because only a null or 'N' PDC_COMPLETED passes.
            sSQL += "       AND NVL (PATDRUGSCHMAST.PDC_COMPLETED, 'N') = 'N' "
            sSQL += "       AND IPADMISS.SA_CODE = SALUTATION.SA_CODE "
            sSQL += "       AND MEDDESC.IT_CODE(+) = PATDRUGIVEN.IT_CODE "
            sSQL += "       AND EXTMEDICINE.EMN_CODE(+) = PATDRUGIVEN.EMN_CODE "
            sSQL += "       AND MEDGENCOMB.CM_CODE(+) = MEDDESC.CM_CODE "
            sSQL += "       AND IPADMISS.BD_CODE = BED.BD_CODE "
            sSQL += "       AND BED.NS_CODE = NURSTATION.NS_CODE "
            sSQL += "       AND PATDRUGIVEN.MR_CODE=MEDROUTE.MR_CODE(+) "
            sSQL += "       AND PATDRUGSCHMAST.PDN_RMCODE=REMARKS.RM_CODE(+) "
            sSQL += "         AND PATDRUGSCHMAST.PDC_UNCODE = UOM.UN_CODE(+) "
            sSQL += "       AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE(+) "

            ' The patient filter is optional. Quotes in its value are doubled so the literal stays
            ' closed.
            If Not String.IsNullOrEmpty(_IpNo) Then sSQL += " AND PATDRUGIVEN.IP_NO='" + Replace(_IpNo, "'", "''") + "'"
            sSQL += " AND NURSTATION.OU_CODE='" + Replace(_outLet, "'", "''") + "'"
            ' One clock reading is shared by every filter branch so that all date bounds refer to
            ' the same day.
            Dim dt As DateTime = DateTime.Now

            ' Filter names are compared after trimming and upper-casing. An empty filter,
            ' 'ALLREQUEST' and any unknown name add no condition, so every dose in the outlet is
            ' returned whatever its state.
            If Not String.IsNullOrEmpty(_filter) Then
                ' ONETIME returns once-only doses not yet given and due up to 23:59:59 today, so
                ' overdue ones from earlier days are included.
                If _filter.Trim().ToUpper() = "ONETIME" Then
                    sSQL += " AND nvl(PATDRUGIVEN.PTC_GIVEN,'N')='N'"
                    sSQL += " AND nvl(PATDRUGIVEN.PTC_ONCEONLY,'N')='Y'"
                    ' The upper bound is today's date text followed by 23:59:59, so every dose due
                    ' today counts whatever the current time.
                    sSQL += " AND PATDRUGIVEN.PTD_DATE<=to_date('" & dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                ElseIf _filter.Trim().ToUpper() = "SOS" Then
                    ' SOS works like ONETIME but keys on PDC_SOS.
                    sSQL += " AND nvl(PATDRUGIVEN.PTC_GIVEN,'N')='N'"
                    sSQL += " AND nvl(PATDRUGIVEN.PDC_SOS,'N')='Y'"
                    sSQL += " AND PATDRUGIVEN.PTD_DATE<=to_date('" & dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                ElseIf _filter.Trim().ToUpper() = "PRESENT" Then
                    ' PRESENT is a four-hour window centred on now. At 10:30 it covers 08:30 to
                    ' 12:30, and only doses neither given nor omitted qualify.
                    Dim dtFromTime As DateTime = DateTime.Now
                    Dim dtToTime As DateTime = DateTime.Now
                    dtFromTime = dtFromTime.AddHours(-2)
                    dtToTime = dtToTime.AddHours(2)

                    sSQL += " AND nvl(PATDRUGIVEN.PTC_GIVEN,'N')='N' AND NVL(PTC_OMIT,'N')='N'"
                    ' Both bounds are formatted with InvariantCulture as 'dd/MM/yyyy hh:mm:ss tt',
                    ' so the AM/PM marker and separators match the Oracle mask 'dd/MM/yyyy
                    ' hh12:mi:ss am' whatever the thread culture. The same pairing recurs
                    ' throughout the class.
                    sSQL += " AND PATDRUGIVEN.PTD_DATE BETWEEN to_date('" & dtFromTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am') AND to_date('" & dtToTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am')"
                ElseIf _filter.Trim().ToUpper() = "PENDING" Then
                    ' PENDING covers all of today, from midnight to 23:59:59, and excludes given
                    ' and omitted doses. Unlike ONETIME or ALL, it leaves out earlier days.
                    sSQL += " AND nvl(PATDRUGIVEN.PTC_GIVEN,'N')='N' AND NVL(PTC_OMIT,'N')='N'"
                    sSQL += " AND PATDRUGIVEN.PTD_DATE between to_date('" & dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') AND to_date('" & dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                ElseIf _filter.Trim().ToUpper() = "HIGHRISK" Then
                    ' HIGHRISK keys on the generic's double-verification flag. External medicines
                    ' have no generic row, so the NVL makes them 'N' and they never qualify.
                    sSQL += " AND nvl(PATDRUGIVEN.PTC_GIVEN,'N')='N'"
                    sSQL += " AND nvl(MEDGENCOMB.CMC_DOUBLEVERIFICATION,'N')='Y'"
                    sSQL += " AND PATDRUGIVEN.PTD_DATE<=to_date('" & dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                ElseIf _filter.Trim().ToUpper() = "CONTROLLED" Then
                    ' CONTROLLED keys on the generic's controlled-drug flag and uses the same
                    ' end-of-today bound.
                    sSQL += " AND nvl(PATDRUGIVEN.PTC_GIVEN,'N')='N'"
                    sSQL += " AND nvl(MEDGENCOMB.CMC_CONTROLLEDDRUG,'N')='Y'"
                    sSQL += " AND PATDRUGIVEN.PTD_DATE<=to_date('" & dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                ElseIf _filter.Trim().ToUpper() = "ALL" Then
                    ' ALL returns every dose not yet given that is due by the end of today,
                    ' omitted ones included.
                    sSQL += " AND nvl(PATDRUGIVEN.PTC_GIVEN,'N')='N'"
                    sSQL += " AND PATDRUGIVEN.PTD_DATE<=to_date('" & dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                ElseIf _filter.Trim().ToUpper() = "ALLREQUEST" Then
                End If
            End If
            ' The sort uses the reqDate alias, which is the raw DATE rather than the formatted
            ' text, so the ordering is chronological.
            sSQL += " ORDER BY reqDate ASC"
            sqlCmd.Connection = sqlConn
            sqlCmd.CommandText = sSQL
            ' DataTable.Load takes the schema and all rows from the reader. Using closes the
            ' reader before Finally disposes the connection.
            Using oreader = sqlCmd.ExecuteReader
                oDataTable.Load(oreader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing rather than an empty table is how callers learn that the query
            ' failed.
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Applies a batch of nurse markings to existing PATDRUGIVEN rows, one UPDATE per DTO, inside
    ''' one transaction so that all or none take effect. Marked selects the new state: 'Y' given,
    ''' 'R' rejected, 'N' with a newly set Omit flag omitted, and anything else reset to not given.
    ''' An update that matches no row is not treated as an error.
    ''' </summary>
    Public Function MarkDrugToPatient(_DrugMrkingList As List(Of DrugMarkingDto)) As Boolean
        Dim oAppSetting As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim dbTrans As OleDb.OleDbTransaction
        Dim sqlCommand As New OleDb.OleDbCommand

        Try
            sqlConn.ConnectionString = oAppSetting.GetConnectionString
            sqlConn.Open()
            sqlCommand.Connection = sqlConn
            ' The transaction is attached to the shared command. OleDb refuses to run a command on
            ' a connection with a pending local transaction unless the command carries that
            ' transaction.
            dbTrans = sqlConn.BeginTransaction()
            sqlCommand.Transaction = dbTrans
            Dim sSql As String

            For Each _DrugMarking As DrugMarkingDto In _DrugMrkingList
                ' The SET list is assembled from clauses. Each state branch ends without a
                ' trailing comma so that the remark clause further down can begin with one.
                sSql = " UPDATE PATDRUGIVEN SET"
                ' Given sets the flag, the nurse-entered give time, the marked time, the user code
                ' and the display name.
                If _DrugMarking.Marked = "Y" Then
                    sSql += " PATDRUGIVEN.PTC_GIVEN='Y',"
                    sSql += " PATDRUGIVEN.PTD_GIVTIME=to_date('" & _DrugMarking.GivenTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"
                    ' The marked time comes from the web server clock, not the database's sysdate.
                    sSql += " PATDRUGIVEN.PTD_MARKEDDATE=to_date('" & System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"
                    sSql += " PATDRUGIVEN.PTC_GIVENUSCODE='" & _DrugMarking.UserCode & "',"
                    sSql += " PATDRUGIVEN.PTC_GIVENBY='" & _DrugMarking.MarkedUser & "'"

                    ' Double-verification columns are written only when the medicine requires it.
                    ' Otherwise any existing values stay as they are.
                    If _DrugMarking.DblVerifReq = "Y" Then
                        sSql += ", PATDRUGIVEN.PTC_DOUBLEVERIFIED='" & _DrugMarking.DblVerifChked & "',"
                        sSql += " PATDRUGIVEN.PTC_DOUBLEVERIFIEDUSER='" & _DrugMarking.DblVerifUserCode & "',"
                        sSql += " PATDRUGIVEN.PTD_DOUBLEVERIFIEDTIME=to_date('" & System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am')"
                    End If
                    ' Giving a dose clears any earlier omission, so a row is never left both given
                    ' and omitted.
                    sSql += " ,PATDRUGIVEN.PTC_OMIT='N',"
                    sSql += " PATDRUGIVEN.PTD_OMITTIME=NULL,"
                    sSql += " PATDRUGIVEN.PTC_OMITUSCODE=NULL"
                ElseIf _DrugMarking.Marked = "R" Then
                    ' Rejected sets PTC_GIVEN to 'R', stores the rejection time and user, and
                    ' clears the double-verification and omission fields. The list filters and
                    ' GetIfNotMedMarked then no longer treat the dose as pending.
                    sSql += " PATDRUGIVEN.PTC_GIVEN='R',"
                    sSql += " PATDRUGIVEN.PTD_REJECTEDTIME=to_date('" & System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"
                    sSql += " PATDRUGIVEN.PTC_REJECTEDUSCODE ='" & _DrugMarking.UserCode & "',"
                    sSql += " PATDRUGIVEN.PTC_DOUBLEVERIFIED=NULL,"
                    sSql += " PATDRUGIVEN.PTC_DOUBLEVERIFIEDUSER=NULL,"
                    sSql += " PATDRUGIVEN.PTD_DOUBLEVERIFIEDTIME=NULL,"
                    sSql += " PATDRUGIVEN.PTC_OMIT='N',"
                    sSql += " PATDRUGIVEN.PTD_OMITTIME=NULL,"
                    sSql += " PATDRUGIVEN.PTC_OMITUSCODE=NULL"

                ElseIf _DrugMarking.Marked = "N" And _DrugMarking.Omit = "Y" And _DrugMarking.OmitOld <> "Y" Then
                    ' Omitted applies only when the dose is not given and the omit flag is being
                    ' turned on now (OmitOld not 'Y'). Re-saving an already omitted row therefore
                    ' keeps its original omit time and user.
                    sSql += " PATDRUGIVEN.PTC_OMIT='Y',"
                    sSql += " PATDRUGIVEN.PTD_OMITTIME=to_date('" & System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"
                    sSql += " PATDRUGIVEN.PTC_OMITUSCODE ='" & _DrugMarking.UserCode & "',"
                    sSql += " PATDRUGIVEN.PTC_DOUBLEVERIFIED=NULL,"
                    sSql += " PATDRUGIVEN.PTC_DOUBLEVERIFIEDUSER=NULL,"
                    sSql += " PATDRUGIVEN.PTD_DOUBLEVERIFIEDTIME=NULL"

                Else
                    ' The fallback clears the given and verification fields. For example, Marked
                    ' 'N', Omit 'Y', OmitOld 'Y' lands here, and because Omit is 'Y' the stored
                    ' omit time and user survive. With Omit 'N' the omission is cleared as well.
                    sSql += " PATDRUGIVEN.PTC_GIVEN='N',"
                    sSql += " PATDRUGIVEN.PTD_GIVTIME=NULL,"
                    sSql += " PATDRUGIVEN.PTD_MARKEDDATE=NULL,"
                    sSql += " PATDRUGIVEN.PTC_DOUBLEVERIFIED=NULL,"
                    sSql += " PATDRUGIVEN.PTC_DOUBLEVERIFIEDUSER=NULL,"
                    sSql += " PATDRUGIVEN.PTD_DOUBLEVERIFIEDTIME=NULL"
                    If _DrugMarking.Omit <> "Y" Then
                        sSql += " ,PATDRUGIVEN.PTC_OMIT='N',"
                        sSql += " PATDRUGIVEN.PTD_OMITTIME=NULL,"
                        sSql += " PATDRUGIVEN.PTC_OMITUSCODE=NULL"
                    End If

                End If

                ' Remarks go to the rejection column for 'R' and to the given-remarks column
                ' otherwise, and a blank remark writes NULL. PtcGivenRemarks must not be Nothing,
                ' because Trim is called on it before the blank test.
                If _DrugMarking.Marked <> "R" Then

                    If Not String.IsNullOrEmpty(_DrugMarking.PtcGivenRemarks.Trim()) Then
                        sSql += " ,PATDRUGIVEN.PTC_GIVENREMARKS='" & _DrugMarking.PtcGivenRemarks.Replace("'", "''") & "'"
                    Else
                        sSql += " ,PATDRUGIVEN.PTC_GIVENREMARKS=NULL"
                    End If
                Else
                    If Not String.IsNullOrEmpty(_DrugMarking.PtcGivenRemarks.Trim()) Then
                        sSql += " ,PATDRUGIVEN.PTC_REJECTEDREMARKS='" & _DrugMarking.PtcGivenRemarks.Replace("'", "''") & "'"
                    Else
                        sSql += " ,PATDRUGIVEN.PTC_REJECTEDREMARKS=NULL"
                    End If
                End If
                ' When only the remark changed on a dose left not given, the current user is still
                ' recorded as the one who last touched the row.
                If _DrugMarking.RemarkChanged And _DrugMarking.Marked = "N" Then
                    sSql += " ,PATDRUGIVEN.PTC_GIVENUSCODE='" & _DrugMarking.UserCode & "'"
                    sSql += " ,PATDRUGIVEN.PTC_GIVENBY='" & _DrugMarking.MarkedUser & "'"
                End If
                ' The row key is admission number, due time, medicine and schedule serial. The due
                ' time is compared to the second, so the DTO must carry the exact PTD_DATE that
                ' the list returned.
                sSql += " WHERE PATDRUGIVEN.IP_NO='" & _DrugMarking.ipNo & "'"
                sSql += " AND PATDRUGIVEN.PTD_DATE=to_date('" & _DrugMarking.dateTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am')"

                ' A positive ExternalMedicineCode selects the row by EMN_CODE. Zero or less
                ' selects it by catalogue IT_CODE.
                If _DrugMarking.ExternalMedicineCode > 0 Then
                    sSql += " AND PATDRUGIVEN.EMN_CODE='" & _DrugMarking.ExternalMedicineCode & "'"
                Else
                    sSql += " AND PATDRUGIVEN.IT_CODE='" & _DrugMarking.itemCode & "'"
                End If

                sSql += " AND PATDRUGIVEN.PDC_SLNO='" & _DrugMarking.DrgMrkSlno & "'"
                sqlCommand.CommandText = sSql
                sqlCommand.ExecuteNonQuery()
            Next


            ' The commit comes only after every update ran. Any exception jumps to the handler,
            ' which rolls back the whole batch.
            dbTrans.Commit()
            Return True
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The transaction variable is still unset when the failure happened before
            ' BeginTransaction, hence the check before rolling back.
            If dbTrans IsNot Nothing Then dbTrans.Rollback()
            Return False
        Finally
            sqlCommand.Dispose()
            sqlConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Function to get the DoseFrequency List
    ''' </summary>
    ''' <param name="sFilter">Search Value - Filter value  for Fruquency list </param>
    ''' <returns> Return DataTable if Function Successfully Executed otherwise return nothing</returns>
    ''' <remarks></remarks>
    Public Function GetDosageFrequencyList(Optional sFilter As String = "") As DataTable
        ' Returns active dosage entries (DSC_Status 'Y') whose alias contains sFilter, compared in
        ' upper case, ordered by alias. An empty filter becomes LIKE '%%', which matches every
        ' non-null alias.
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim sqlCMD As New OleDb.OleDbCommand
        Dim sSQL As String = ""


        Try

            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            sqlCMD.Connection = sqlConn
            ' firstDose is the earliest of the frequency's clock times still ahead today,
            ' comparing times as HHMI numbers. At 13:45 (1345), times of 08:00, 14:00 and 20:00
            ' give '02:00 PM'. When no time remains today the value is NULL.
            sSQL = " Select DS_CODE,FM_CODE,DSC_DESC, DSC_ALIAS, QTY, DURATION, DURTYPE,"
            sSQL += "(SELECT TO_CHAR (min(FMN_TIME), 'hh:mi AM') FROM freqdetl WHERE TO_NUMBER (TO_CHAR (FMN_TIME, 'HH24MI')) >TO_NUMBER (TO_CHAR (sysdate, 'HH24MI')) and freqdetl.fm_code(+)=dosagemast.fm_code) firstDose "
            ' dosagemast is read through the sClinicalUser prefix, which is set just above after
            ' the connection opens.
            sSQL += " from " & sClinicalUser & "dosagemast where"
            ' Quotes in the filter are doubled before it is spliced into the LIKE pattern.
            sSQL += " upper(DSC_ALIAS) like '%" & sFilter.ToUpper().Replace("'", "''") & "%' and "
            sSQL += "   DSC_Status='Y' order by DSC_ALIAS "
            sqlCMD.CommandText = sSQL

            Using oreader = sqlCMD.ExecuteReader()
                oDataTable.Load(oreader)
            End Using

            sqlConn.Close()

            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCMD.Dispose()
            sqlConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Function to check can schedule drug to patient or not
    ''' </summary>
    ''' <param name="_inPatCode">It Keeps the value of Inpatient number of the patient </param>
    ''' <returns>Returns True | False  - True if medicine could be scheduled to patient otherwise returns false</returns>
    ''' <remarks></remarks>
    Public Function CanScheduleDrugToPatient(_inPatCode As String, strMedCode As String) As Boolean

        ' Counts dose rows for this patient and catalogue medicine that are due now or later and
        ' whose schedule is not completed. Any such row returns False, meaning an active future
        ' schedule already exists, and none returns True. A failure also returns False, so callers
        ' cannot tell an error from a clash.
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim sqlCMD As New OleDb.OleDbCommand
        Dim sSQL As String = ""

        Try

            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()
            ' The join ties dose rows to schedules by patient and medicine only, not by schedule
            ' serial.
            sSQL = "select count(*) as MedCount FROM PatDruGiven,PATDRUGSCHMAST "
            sSQL += " WHERE PatDruGiven.IP_NO='" + _inPatCode + "'"
            sSQL += " AND PatDruGiven.IT_CODE='" + strMedCode + "'"
            sSQL += " AND PatDruGiven.IP_NO=PATDRUGSCHMAST.IP_NO"
            sSQL += " AND PatDruGiven.IT_CODE=PATDRUGSCHMAST.IT_CODE"
            sSQL += " AND nvl(PATDRUGSCHMAST.PDC_COMPLETED,'N')='N'"
            sSQL += " AND PATDRUGIVEN.PTD_DATE >=sysdate"

            sqlCMD.Connection = sqlConn
            sqlCMD.CommandText = sSQL
            ' count(*) always yields one numeric value, which is converted implicitly to Integer.
            Dim iReturnVal As Integer = sqlCMD.ExecuteScalar()

            If iReturnVal > 0 Then
                Return False
            End If

            Return True
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCMD.Dispose()
            sqlConn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Function to Schedule Drug(Medicine) to patient
    ''' </summary>
    ''' <param name="_DrugScheduleMasterDto">It Keeps the value of DrugScheduleMasterDto class object </param>
    ''' <returns>Returns True | False  - True if Function successfully Executed otherwise return False</returns>
    ''' <remarks></remarks>
    Public Function InsertDrugScheduling(_DrugScheduleMasterDto As DrugScheduleMasterDto, Optional EnablePharmReq As String = "") As Boolean
        ' Saves one scheduling screen. For each item it may add a pharmacy request line; delete,
        ' approve, reject or verify the schedule master row, or create a new one; and then write
        ' the frequency times and generate dose rows. Everything runs in one transaction and is
        ' rolled back on any failure. Within an item the order matters: the master row and its
        ' PDC_SLNO must exist before the detail and dose inserts that reuse that serial.
        Dim oAppSetting As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim dbTrans As OleDb.OleDbTransaction
        Dim sqlCommand As New OleDb.OleDbCommand
        Dim oIpPrescriptionDAL As New IPPrescriptionDAL

        Dim oDoctorSettingsDto As New DoctorSettingsDto()
        Dim oSet As New SettingsDAL
        Dim oHospitalSettingsDto As New HospitalSettingsDto()
        Dim _dt As DataTable
        Dim BroughDrugCount As Integer = 0

        Try
            sqlConn.ConnectionString = oAppSetting.GetConnectionString()
            sqlConn.Open()

            sqlCommand.Connection = sqlConn

            dbTrans = sqlConn.BeginTransaction()
            sqlCommand.Transaction = dbTrans
            ' Doctor settings decide below whether a single timeless dose row is written
            ' (DrugMarkWithoutTime). Hospital settings decide whether the balance already held for
            ' the patient reduces the requested quantity.
            oDoctorSettingsDto = oSet.GetDoctorSettings(_DrugScheduleMasterDto.DO_CODE)
            oHospitalSettingsDto = oSet.GetHospitalSettings("")
            Dim _prescMedTempDtos As New List(Of DrugScheduleItem)
            ' Items with ExternalMedicineCode 0 are catalogue medicines. A request serial and
            ' header are produced only when at least one such item exists and the screen is not a
            ' brought-drug one.
            _prescMedTempDtos = _DrugScheduleMasterDto.DrugItem.Where(Function(_prescMedTemp) _prescMedTemp.ExternalMedicineCode = 0).Select(Function(_prescMedTemp) _prescMedTemp).ToList()


            Dim wdno As Integer
            Dim sql As String
            If Not _DrugScheduleMasterDto.BroughtDrug And _prescMedTempDtos.Count > 0 Then


                ' The request serial comes from the database function gen_med_req_slno, given the
                ' current year and the multi-hospital code. Selecting it from DUAL makes
                ' ExecuteScalar return that single value, stored on the DTO so that request lines
                ' and single-entry dose rows share it.
                wdno = DateTime.Now.Year
                sql = "SELECT gen_med_req_slno(" & wdno & ",'" & _DrugScheduleMasterDto.MultiHospitalCode & "') FROM DUAL"

                sqlCommand.CommandText = sql
                _DrugScheduleMasterDto.DR_SLNO = sqlCommand.ExecuteScalar()

                ' The request header is written only when EnablePharmReq is 'Y'. Without it,
                ' DR_SLNO is still generated and stamped on the timeless dose rows.
                If EnablePharmReq = "Y" Then
                    sql = " Insert into PATDRGREQMST"
                    sql += " (DR_SLNO,DRD_DATE,ip_no,DO_CODE,PT_NO,"
                    sql += "PH_CODE,ou_code,drc_priority,DRC_VERIFY,us_code,"
                    sql += "cv_slno,drc_Trslno,DRC_MHCODE,DRC_MODULE)values"
                    sql += "('" & _DrugScheduleMasterDto.DR_SLNO & "',"
                    ' The request date is the master DTO's ScheduleDate, written with the 12-hour
                    ' mask. Priority, verify flag, module and the two empty reference columns are
                    ' fixed values.
                    sql += "to_date('" & _DrugScheduleMasterDto.ScheduleDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh12:mi:ss am'),"
                    sql += "'" & _DrugScheduleMasterDto.IP_NO & "',"
                    sql += "'" & _DrugScheduleMasterDto.DO_CODE & "',"
                    sql += "'" & _DrugScheduleMasterDto.PT_NO & "',"
                    sql += "'" & _DrugScheduleMasterDto.PH_CODE & "',"
                    sql += "'" & _DrugScheduleMasterDto.OU_CODE & "',"
                    sql += "'L',"
                    sql += "'Y',"
                    sql += "'" & _DrugScheduleMasterDto.US_CODE & "',"
                    sql += "'',"
                    sql += "'',"
                    sql += "'" & _DrugScheduleMasterDto.MultiHospitalCode & "','DR')"
                    sqlCommand.CommandText = sql
                    sqlCommand.ExecuteNonQuery()
                End If

            End If
            ' The main loop visits every item, catalogue and external alike.
            For Each _prescMedTemp As DrugScheduleItem In _DrugScheduleMasterDto.DrugItem
                ' Reset for each item so that a balance found for one medicine never carries over
                ' to the next.
                BroughDrugCount = 0
                ' With the hospital quantity check on, BroughDrugCount holds the balance
                ' CheckBalnceMedQty reports for this patient and item. Otherwise it stays 0.
                If oHospitalSettingsDto.DrugScheduleQtyCheck = "Y" Then
                    BroughDrugCount = oIpPrescriptionDAL.CheckBalnceMedQty(_DrugScheduleMasterDto.IP_NO, _prescMedTemp.ItemCode)
                End If

                If EnablePharmReq = "Y" Then
                    If Not _prescMedTemp.BroughtDrug And _prescMedTempDtos.Count > 0 Then
                        ' A request line is added only when the total exceeds that balance, and
                        ' only for the shortfall. A total of 10 with a balance of 4 requests 6; a
                        ' total of 3 with a balance of 4 requests nothing. TotalToGive itself is
                        ' reduced, so the later master, approval and timeless dose inserts also
                        ' see the reduced total.
                        If Not _prescMedTemp.TotalToGive <= BroughDrugCount Then
                            _prescMedTemp.TotalToGive = _prescMedTemp.TotalToGive - BroughDrugCount
                            sql = " insert into PATDRGREQDET"
                            sql += "(DR_SLNO,IT_CODE,DRN_QTY,DOSAGE,REMARKS,DAYS,PERIOD_TYPE,DDC_MHCODE,DRC_MODULE,US_CODE,DRD_ENTDATE )"
                            sql += " values("
                            sql += "'" & _DrugScheduleMasterDto.DR_SLNO & "',"
                            sql += "'" & _prescMedTemp.ItemCode & "',"
                            sql += "'" & _prescMedTemp.TotalToGive & "',"
                            sql += "'" & Replace(_prescMedTemp.DosageDesc, "'", "''") & "',"
                            ' Remarks goes in through the single positional '?' parameter, typed
                            ' LongVarChar, so long text and quotes need no inline quoting.
                            ' Parameters is cleared first because the one command object is reused
                            ' for every statement in this method.
                            sql += "?,"
                            sql += "" & _prescMedTemp.DaysToGive & ","
                            sql += "'" & _prescMedTemp.PeriodType & "',"
                            sql += "'" & _DrugScheduleMasterDto.MultiHospitalCode & "',"
                            sql += " 'DR',"
                            ' The requesting user comes from Session 'UserCode', not from the
                            ' DTO's US_CODE used on the header.
                            sql += " '" & HttpContext.Current.Session("UserCode") & "',"
                            sql += " sysdate"
                            sql += " ) "
                            sqlCommand.CommandText = sql
                            Dim prm As OleDb.OleDbParameter
                            prm = New OleDb.OleDbParameter("", OleDb.OleDbType.LongVarChar)
                            prm.Value = _prescMedTemp.Remarks
                            sqlCommand.Parameters.Clear()
                            sqlCommand.Parameters.Add(prm)
                            sqlCommand.ExecuteNonQuery()
                        End If
                    End If
                End If

                ' An item flagged cancelled ('C') that already has a schedule serial loses its
                ' master row, selected by external or catalogue code like the other master
                ' statements.
                If Not _prescMedTemp.PDC_SLNO = "" And _prescMedTemp.Itemcancel = "C" Then

                    sql = "delete from PatDrugSchMast where PatDrugSchMast.ip_no='" & _DrugScheduleMasterDto.IP_NO & "' "
                    If _prescMedTemp.ExternalMedicineCode > 0 Then
                        sql += " and EMN_CODE=" & _prescMedTemp.ExternalMedicineCode & " "
                    Else
                        sql += " and it_code='" & _prescMedTemp.ItemCode & "' "
                    End If
                    sql += " And Pdc_slno='" & _prescMedTemp.PDC_SLNO & "'"
                    sqlCommand.CommandText = sql
                    sqlCommand.ExecuteNonQuery()
                End If
                ' For any existing item that is not rejected, the old frequency times are deleted
                ' because this call always inserts them again below. Without this step a re-save
                ' would duplicate PatDrugSchDetl rows.
                If Not _prescMedTemp.PDC_SLNO = "" And _prescMedTemp.Reject = "N" Then
                    sql = "delete from PatDrugSchDetl where PatDrugSchDetl.ip_no='" & _DrugScheduleMasterDto.IP_NO & "' "
                    sql += " And Pdc_slno='" & _prescMedTemp.PDC_SLNO & "'"
                    sqlCommand.CommandText = sql
                    sqlCommand.ExecuteNonQuery()
                End If

                ' Approval rewrites the existing master row with the screen's dosing values and
                ' sets PDC_DRUGAPPROVAL to 'C' with the user and server time, keeping the same
                ' PDC_SLNO.
                If _DrugScheduleMasterDto.DrugScheduleApprove = "Y" And _prescMedTemp.Reject = "N" Then
                    sql = "update PatDrugSchMast set PDC_DRUGAPPROVAL='C',"
                    sql += "PDC_DRUGAPPROVALUSCODE='" & _DrugScheduleMasterDto.US_CODE & "', "
                    sql += "PDD_DRUGAPPROVALDATE=sysdate, "
                    sql += "FM_CODE='" & _prescMedTemp.FreqCode & "', "
                    sql += "PDN_DOSAGE='" & _prescMedTemp.Qty & "',"
                    sql += "PDN_QTY= " & _prescMedTemp.TotalToGive & ","
                    sql += "PDN_DAYS= " & _prescMedTemp.DaysToGive & ","
                    sql += "OTHER_DESC='" & Replace(_prescMedTemp.DosageDesc, "'", "''") & "',"
                    sql += "PDC_UNCODE='" & _prescMedTemp.MedUomCode & "',"
                    sql += "PDC_STRENGTH='" & _prescMedTemp.MedStrength.Replace("'", "''") & "',"
                    sql += "PDN_RMCODE='" & _prescMedTemp.RemarksCode & "',"
                    sql += "PDC_PERIODTYPE='" & _prescMedTemp.PeriodType & "',"
                    ' Val turns an empty or non-numeric DosageMastDSCode into 0 so that the
                    ' unquoted DS_CODE literal stays valid.
                    sql += "MR_CODE=" & _prescMedTemp.MR_CODE & ",DS_CODE=" & Val(_prescMedTemp.DosageMastDSCode) & " "
                    sql += " where PatDrugSchMast.ip_no='" & _DrugScheduleMasterDto.IP_NO & "' "
                    If _prescMedTemp.ExternalMedicineCode > 0 Then
                        sql += " and EMN_CODE=" & _prescMedTemp.ExternalMedicineCode & " "
                    Else
                        sql += " and it_code='" & _prescMedTemp.ItemCode & "' "
                    End If
                    sql += " And Pdc_slno='" & _prescMedTemp.PDC_SLNO & "'"
                    sqlCommand.CommandText = sql
                    sqlCommand.ExecuteNonQuery()
                Else

                    ' A rejected item only records the rejection on its master row. Continue For
                    ' skips the frequency and dose inserts, so rejected items never generate
                    ' doses.
                    If _prescMedTemp.Reject = "Y" Then
                        sql = "update PatDrugSchMast set PDC_REJECT='Y',"
                        sql += "PDC_REJECTUSCODE='" & _DrugScheduleMasterDto.US_CODE & "', "
                        sql += "PDD_REJECTDATE=sysdate, "
                        sql += "PDC_REJECTREMARKS='" & Replace(_prescMedTemp.RejectRemarks, "'", "''") & "' "
                        sql += " where PatDrugSchMast.ip_no='" & _DrugScheduleMasterDto.IP_NO & "' "
                        If _prescMedTemp.ExternalMedicineCode > 0 Then
                            sql += " and EMN_CODE=" & _prescMedTemp.ExternalMedicineCode & " "
                        Else
                            sql += " and it_code='" & _prescMedTemp.ItemCode & "' "
                        End If
                        sql += " And Pdc_slno='" & _prescMedTemp.PDC_SLNO & "'"
                        sqlCommand.CommandText = sql
                        sqlCommand.ExecuteNonQuery()
                        Continue For
                    Else
                        ' In verify mode an existing master row is only flagged, and no new master
                        ' row is created.
                        If _DrugScheduleMasterDto.DrugScheduleVerify = "Y" Then
                            If _prescMedTemp.Reject = "Y" Then
                                sql = "update PatDrugSchMast set PDC_REJECT='Y',"
                                sql += "PDC_REJECTUSCODE='" & _DrugScheduleMasterDto.US_CODE & "', "
                                sql += "PDD_REJECTDATE=sysdate, "
                                sql += "PDC_REJECTREMARKS='" & Replace(_prescMedTemp.RejectRemarks, "'", "''") & "' "
                                sql += " where PatDrugSchMast.ip_no='" & _DrugScheduleMasterDto.IP_NO & "'"
                                If _prescMedTemp.ExternalMedicineCode > 0 Then
                                    sql += " and EMN_CODE=" & _prescMedTemp.ExternalMedicineCode & " "
                                Else
                                    sql += " and it_code='" & _prescMedTemp.ItemCode & "' "
                                End If
                                sql += " And Pdc_slno='" & _prescMedTemp.PDC_SLNO & "'"
                                sqlCommand.CommandText = sql
                                sqlCommand.ExecuteNonQuery()
                            Else
                                ' Marks the master row verified by the current user at server
                                ' time.
                                sql = "update PatDrugSchMast set PDC_Verify='Y',"
                                sql += "PDC_VERIFYUSCODE='" & _DrugScheduleMasterDto.US_CODE & "', "
                                sql += "PDD_VERIFYDATE=sysdate "
                                sql += " where PatDrugSchMast.ip_no='" & _DrugScheduleMasterDto.IP_NO & "' "
                                If _prescMedTemp.ExternalMedicineCode > 0 Then
                                    sql += " and EMN_CODE=" & _prescMedTemp.ExternalMedicineCode & " "
                                Else
                                    sql += " and it_code='" & _prescMedTemp.ItemCode & "' "
                                End If
                                sql += " And Pdc_slno='" & _prescMedTemp.PDC_SLNO & "'"
                                sqlCommand.CommandText = sql
                                sqlCommand.ExecuteNonQuery()
                            End If
                        Else
                            ' For a new schedule, the next serial is one more than the patient's
                            ' highest PDC_SLNO, padded with Format '000#'. With no rows, nvl
                            ' yields '0' and the first serial becomes '0001'; after '0012' the
                            ' next is '0013'.
                            sql = "select nvl(max(PDC_SLNO),'0') from PatDrugSchMast where PatDrugSchMast.ip_no='" & _DrugScheduleMasterDto.IP_NO & "'"
                            sqlCommand.CommandText = sql
                            ' The value is stored straight into the item, so the detail and dose
                            ' inserts later in this same pass use the serial chosen here.
                            _prescMedTemp.PDC_SLNO = sqlCommand.ExecuteScalar()
                            If String.IsNullOrEmpty(_prescMedTemp.PDC_SLNO.Trim()) Then
                                _prescMedTemp.PDC_SLNO = "0001"
                            Else
                                _prescMedTemp.PDC_SLNO = Format(Val(_prescMedTemp.PDC_SLNO) + 1, "000#")
                            End If

                            ' Creates the master row, with PDD_DATE set to the item's
                            ' ScheduleTime. PDC_BROUGHTDRUG mirrors BroughtDrug. PDC_DRUGAPPROVAL
                            ' is 'Y' only for a brought drug when brought-drug scheduling is 'N',
                            ' which is the state GetBroghtDrugApprovalList lists.
                            sql = "INSERT into PatDrugSchMast"
                            sql += "(IP_NO, PDC_SLNO, PDD_DATE, IT_CODE, FM_CODE, "
                            sql += "PDN_DOSAGE, PDN_QTY, PDN_DAYS, OTHER_DESC, DO_CODE,"
                            sql += "PDC_MHCODE,PDC_UNCODE,PDC_STRENGTH,PDN_RMCODE,PDC_PERIODTYPE,PDC_BROUGHTDRUG,US_CODE,PDC_DRUGAPPROVAL,MR_CODE,DS_CODE,EMN_CODE,pdc_docode) values("
                            sql += "'" & _DrugScheduleMasterDto.IP_NO & "',"
                            sql += "'" & _prescMedTemp.PDC_SLNO & "',"
                            sql += "to_date('" & _prescMedTemp.ScheduleTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh12:mi:ss am'),"
                            sql += "'" & _prescMedTemp.ItemCode & "',"
                            sql += "'" & _prescMedTemp.FreqCode & "', "
                            sql += "'" & _prescMedTemp.Qty & "',"
                            sql += "" & _prescMedTemp.TotalToGive & ","
                            sql += "" & _prescMedTemp.DaysToGive & ","
                            sql += "'" & Replace(_prescMedTemp.DosageDesc, "'", "''") & "',"
                            sql += "'" & _DrugScheduleMasterDto.DO_CODE & "',"
                            sql += "'" & _DrugScheduleMasterDto.MultiHospitalCode & "',"
                            sql += "'" & _prescMedTemp.MedUomCode & "',"
                            sql += "'" & _prescMedTemp.MedStrength.Replace("'", "''") & "',"
                            sql += "'" & _prescMedTemp.RemarksCode & "',"
                            sql += "'" & _prescMedTemp.PeriodType & "',"

                            If _prescMedTemp.BroughtDrug Then
                                sql += "'Y',"
                            Else
                                sql += "'N',"
                            End If
                            sql += "'" & _DrugScheduleMasterDto.US_CODE & "','" & IIf(_DrugScheduleMasterDto.EnableBroughtDrugSchedule = "N" And _prescMedTemp.BroughtDrug = True, "Y", "N") & "',"
                            ' A zero external code is written as '' so that EMN_CODE stays empty
                            ' for catalogue items. pdc_docode takes the referring doctor from the
                            ' master DTO.
                            sql += "" & _prescMedTemp.MR_CODE & "," & Val(_prescMedTemp.DosageMastDSCode) & "," & IIf(_prescMedTemp.ExternalMedicineCode = 0, "''", _prescMedTemp.ExternalMedicineCode) & ",'" & _DrugScheduleMasterDto.refDocode & "')"
                            sqlCommand.CommandText = sql
                            sqlCommand.ExecuteNonQuery()
                        End If
                    End If

                End If

                ' The patient's latest existing dose time for this medicine decides whether the
                ' new doses continue from it.
                _dt = New DataTable
                Dim isCalculate As Boolean = False
                Dim objdbfunction As New ClassDbFunctions
                ' CheckToGiveMedicineLastDate runs on its own connection and also refreshes
                ' sClinicalUser, which the dosagemast lookups inside the dose loops rely on. Its
                ' MAX query always returns one row, DBNull when the medicine has no doses, so
                ' Rows(0) exists.
                _dt = CheckToGiveMedicineLastDate(_DrugScheduleMasterDto.IP_NO, _prescMedTemp.ItemCode, "N")
                Dim lastScheduleDate As DateTime

                'to calculate daywise interval for stat dont go first part for calculate drug
                If Not IsDBNull(_dt.Rows(0)("LastScheduleDate")) And Not _prescMedTemp.DosageDesc.ToUpper = "STAT" Then
                    lastScheduleDate = _dt.Rows(0)("LastScheduleDate")
                    If lastScheduleDate > _prescMedTemp.ScheduleTime Then
                        isCalculate = True
                    End If
                End If
                ' calculateStartDay limits timeless mode to one dose row per item, written on the
                ' first frequency time.
                Dim calculateStartDay = True


                ' One pass per frequency clock time: each time gets a PatDrugSchDetl row and then
                ' its dose rows.
                For Each _prescMedTempFrequencyTime As DateTime In _prescMedTemp.FreqTime
                    sql = "INSERT into PatDrugSchDetl"
                    sql += "(IP_NO, PDC_SLNO, FM_CODE,FMN_TIME,PDN_DOSAGE,IMN_SLNO)"
                    sql += " values("
                    sql += "'" & _DrugScheduleMasterDto.IP_NO & "', "
                    sql += "'" & _prescMedTemp.PDC_SLNO & "', "
                    sql += "'" & _prescMedTemp.FreqCode & "',"
                    sql += " to_date('" & _prescMedTempFrequencyTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh12:mi:ss am'),"
                    sql += "" & _prescMedTemp.Qty & ","
                    ' IMN_SLNO is always 1 for these detail rows, and the detail row is written
                    ' even when no dose rows follow.
                    sql += "1)"
                    sqlCommand.CommandText = sql
                    sqlCommand.ExecuteNonQuery()

                    ' Dose rows are generated only for items that are not cancelled and that are
                    ' either not brought by the patient, approved in this call, or allowed by
                    ' brought-drug scheduling. A brought drug still awaiting approval therefore
                    ' gets clock times but no doses.
                    If Not _prescMedTemp.Itemcancel = "C" And (_prescMedTemp.BroughtDrug = False Or _DrugScheduleMasterDto.DrugScheduleApprove = "Y" Or _DrugScheduleMasterDto.EnableBroughtDrugSchedule = "Y") Then
                        ' Timeless mode writes one PATDRUGIVEN row at the item's ScheduleTime.
                        ' That row carries the whole requested quantity (PTN_REQQTY), multi-dose
                        ' serial 1, request serial DR_SLNO and PTC_SCHEDULEFROM 'D', the rows
                        ' GetPatDrugGivenDoctorSingleEntry lists.
                        If oDoctorSettingsDto.DrugMarkWithoutTime = "True" Then
                            If calculateStartDay = True Then
                                sql = "INSERT into PatDruGiven"
                                sql += "(IP_NO, PDC_SLNO, PTD_DATE,PDN_DOSAGE,IT_CODE,"
                                sql += "DO_CODE,PTC_EXTERNALMED,PTC_ONCEONLY,PDC_SOS,"
                                sql += "PDC_DOSAGE,MR_CODE,PGC_MHCODE,PDN_MULTIDOSESLNO,PDC_DRSLNO,ptc_schedulefrom,PTN_REQQTY,EMN_CODE) "
                                sql += "values("
                                sql += "'" & _DrugScheduleMasterDto.IP_NO & "',"
                                sql += "'" & _prescMedTemp.PDC_SLNO & "',"
                                sql += " to_date('" & _prescMedTemp.ScheduleTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh12:mi:ss am'),"
                                sql += " '" & _prescMedTemp.Qty & "',"
                                sql += "'" & _prescMedTemp.ItemCode & "', "
                                sql += "'" & _DrugScheduleMasterDto.DO_CODE & "',"
                                If _prescMedTemp.ExtrnMed = True Then
                                    sql += "'Y',"
                                Else
                                    sql += "'N',"
                                End If
                                If _prescMedTemp.OnceOnly = True Then
                                    sql += "'Y',"
                                Else
                                    sql += "'N',"
                                End If
                                If _prescMedTemp.PDC_SOS = True Then
                                    sql += "'Y',"
                                Else
                                    sql += "'N',"
                                End If
                                sql += "'" & Replace(_prescMedTemp.DosageDesc, "'", "''") & "',"
                                sql += "" & _prescMedTemp.MR_CODE & ","
                                sql += "'" & _DrugScheduleMasterDto.MultiHospitalCode & "',"
                                sql += "1,"
                                sql += "'" & _DrugScheduleMasterDto.DR_SLNO & "',"

                                sql += "'D',"
                                sql += "" & _prescMedTemp.TotalToGive & ","
                                sql += "" & IIf(_prescMedTemp.ExternalMedicineCode = 0, "''", _prescMedTemp.ExternalMedicineCode) & ")"
                                sqlCommand.CommandText = sql
                                sqlCommand.ExecuteNonQuery()
                                ' Cleared after the first insert so that the remaining frequency
                                ' times add no further timeless rows.
                                calculateStartDay = False
                            End If

                        ElseIf isCalculate = True Then

                            Dim GetLastscheduleDate As DateTime
                            Dim GetNewStartDate As DateTime
                            ' ConvertToDate receives the day of the last existing dose joined to
                            ' this slot's clock time, parsed with the same 12-hour mask. For
                            ' example, a last dose on day D at 20:00 and an 08:00 slot give day D
                            ' at 08:00.
                            objdbfunction.ConvertToDate(lastScheduleDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " " + _prescMedTempFrequencyTime.ToString("hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture), GetLastscheduleDate, "dd/MM/yyyy hh:mm:ss tt")
                            GetNewStartDate = lastScheduleDate

                            ' One dose row per day index of the course: DaysToGive 5 gives a = 0
                            ' to 4, and 0 days gives none.
                            For a As Integer = 0 To _prescMedTemp.DaysToGive - 1

                                sql = "INSERT into PatDruGiven"
                                sql += "(IP_NO, PDC_SLNO, PTD_DATE,PDN_DOSAGE,IT_CODE,"
                                sql += "DO_CODE,PTC_EXTERNALMED,PTC_ONCEONLY,PDC_SOS,"
                                sql += "PDC_DOSAGE,MR_CODE,PGC_MHCODE,EMN_CODE) "
                                sql += "values("
                                sql += "'" & _DrugScheduleMasterDto.IP_NO & "',"
                                sql += "'" & _prescMedTemp.PDC_SLNO & "',"
                                Dim intervalDifference As Double
                                Dim periodicType As String = ""
                                Dim periodicTypeValue As Double = 0
                                Dim nextScheduleDay As Integer = 0
                                ' The interval comes from the dosage entry, with DURATION
                                ' defaulting to 1 and DURTYPE to 'D'. The lookup reuses the shared
                                ' command, which is safe here because the INSERT text is kept in
                                ' sql and assigned to the command only afterwards.
                                Dim sqlfrequency As String = " Select QTY,nvl(DURATION,1) DURATION,nvl(DURTYPE,'D') DURTYPE from " & sClinicalUser & "dosagemast where DS_CODE=" & _prescMedTemp.DosageMastDSCode
                                sqlCommand.CommandText = sqlfrequency
                                Using reader = sqlCommand.ExecuteReader

                                    If reader.HasRows Then

                                        reader.Read()
                                        ' Column 1 is DURATION and column 2 is DURTYPE, while QTY
                                        ' in column 0 is not used. With no dosagemast row both
                                        ' stay at 0 and '', so the daily rule below applies.
                                        periodicTypeValue = reader.GetValue(1)
                                        periodicType = reader.GetValue(2)
                                    End If
                                End Using
                                ' Dosages repeating less than daily spread their doses. The hours
                                ' are DURATION times 1, 24, 168, 720 or 8760 for DURTYPE H, D, W,
                                ' M or Y, rounded up to whole days. DURATION 3 with 'D' gives 72
                                ' hours, or 3 days, so index 2 falls 6 days after the first; 'H'
                                ' with 36 gives 2 days. Index 0 always uses the daily rule.
                                If periodicTypeValue > 1 And a > 0 Then

                                    Select Case periodicType
                                        Case "H"
                                            intervalDifference = periodicTypeValue
                                        Case "D"
                                            intervalDifference = periodicTypeValue * 24
                                        Case "W"
                                            intervalDifference = periodicTypeValue * 24 * 7
                                        Case "M"
                                            intervalDifference = periodicTypeValue * 24 * 30
                                        Case "Y"
                                            intervalDifference = periodicTypeValue * 24 * 365

                                    End Select

                                    ' An unrecognised DURTYPE leaves intervalDifference at 0,
                                    ' which gives 0 days, so every such dose lands on the first
                                    ' day.
                                    nextScheduleDay = Math.Ceiling(intervalDifference / 24)

                                    sql += " to_date(' " & GetLastscheduleDate.AddDays(a * nextScheduleDay).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/mm/yyyy hh12:mi:ss am'),"

                                Else
                                    ' Daily rule when continuing from the last dose: if this slot
                                    ' on the last dose's day is earlier than that dose, the series
                                    ' starts a day later. With a last dose at 20:00, an 08:00 slot
                                    ' gives the next day at 08:00 plus a days, and a 22:00 slot
                                    ' gives the same day plus a.
                                    Dim diffInMiliSeconds As Double = (GetLastscheduleDate - lastScheduleDate).TotalSeconds
                                    If diffInMiliSeconds < 0 Then
                                        sql += " to_date(' " & GetLastscheduleDate.AddDays(a + 1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/mm/yyyy hh12:mi:ss am'),"
                                    Else
                                        sql += " to_date(' " & GetLastscheduleDate.AddDays(a).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/mm/yyyy hh12:mi:ss am'),"
                                    End If

                                End If

                                ' Per-day dose rows store DoseQty, not the item Qty used by the
                                ' timeless row and the frequency details.
                                sql += " '" & _prescMedTemp.DoseQty & "',"
                                sql += "'" & _prescMedTemp.ItemCode & "', "
                                sql += "'" & _DrugScheduleMasterDto.DO_CODE & "',"
                                If _prescMedTemp.ExtrnMed = True Then
                                    sql += "'Y',"
                                Else
                                    sql += "'N',"
                                End If
                                If _prescMedTemp.OnceOnly = True Then
                                    sql += "'Y',"
                                Else
                                    sql += "'N',"
                                End If
                                If _prescMedTemp.PDC_SOS = True Then
                                    sql += "'Y',"
                                Else
                                    sql += "'N',"
                                End If
                                sql += "'" & Replace(_prescMedTemp.DosageDesc, "'", "''") & "',"
                                sql += "" & _prescMedTemp.MR_CODE & ","
                                sql += "'" & _DrugScheduleMasterDto.MultiHospitalCode & "',"
                                ' External code 0 again becomes '' so that EMN_CODE stays empty
                                ' for catalogue items.
                                sql += "" & IIf(_prescMedTemp.ExternalMedicineCode = 0, "''", _prescMedTemp.ExternalMedicineCode) & ")"
                                sqlCommand.CommandText = sql
                                sqlCommand.ExecuteNonQuery()
                            Next


                        Else
                            ' For a fresh schedule, doses are laid out from this frequency time
                            ' itself rather than from the last existing dose.
                            For a As Integer = 0 To _prescMedTemp.DaysToGive - 1

                                sql = "INSERT into PatDruGiven"
                                sql += "(IP_NO, PDC_SLNO, PTD_DATE,PDN_DOSAGE,IT_CODE,"
                                sql += "DO_CODE,PTC_EXTERNALMED,PTC_ONCEONLY,PDC_SOS,"
                                sql += "PDC_DOSAGE,MR_CODE,PGC_MHCODE,EMN_CODE) "
                                sql += "values("
                                sql += "'" & _DrugScheduleMasterDto.IP_NO & "',"
                                sql += "'" & _prescMedTemp.PDC_SLNO & "',"

                                Dim intervalDifference As Double
                                Dim periodicType As String = ""
                                Dim periodicTypeValue As Double = 0
                                Dim nextScheduleDay As Integer = 0
                                Dim sqlfrequency As String = " Select QTY,nvl(DURATION,1) DURATION,nvl(DURTYPE,'D') DURTYPE from " & sClinicalUser & "dosagemast where DS_CODE=" & _prescMedTemp.DosageMastDSCode
                                sqlCommand.CommandText = sqlfrequency
                                Using reader = sqlCommand.ExecuteReader

                                    If reader.HasRows Then

                                        reader.Read()
                                        periodicTypeValue = reader.GetValue(1)
                                        periodicType = reader.GetValue(2)
                                    End If
                                End Using
                                If periodicTypeValue > 1 And a > 0 Then

                                    Select Case periodicType
                                        Case "H"
                                            intervalDifference = periodicTypeValue
                                        Case "D"
                                            intervalDifference = periodicTypeValue * 24
                                        Case "W"
                                            intervalDifference = periodicTypeValue * 24 * 7
                                        Case "M"
                                            intervalDifference = periodicTypeValue * 24 * 30
                                        Case "Y"
                                            intervalDifference = periodicTypeValue * 24 * 365

                                    End Select

                                    nextScheduleDay = Math.Ceiling(intervalDifference / 24)

                                    sql += " to_date(' " & _prescMedTempFrequencyTime.AddDays(a * nextScheduleDay).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/mm/yyyy hh12:mi:ss am'),"

                                Else
                                    ' If the slot's timestamp is before the item's start time, the
                                    ' course begins a day later. With a 14:00 start on the same
                                    ' day, an 08:00 slot first falls tomorrow at 08:00 and a 20:00
                                    ' slot today at 20:00, each then one day apart.
                                    Dim diffInMiliSeconds As Double = (_prescMedTempFrequencyTime - (_prescMedTemp.ScheduleTime)).TotalSeconds
                                    If diffInMiliSeconds < 0 Then
                                        sql += " to_date(' " & _prescMedTempFrequencyTime.AddDays(a + 1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/mm/yyyy hh12:mi:ss am'),"
                                    Else
                                        sql += " to_date(' " & _prescMedTempFrequencyTime.AddDays(a).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/mm/yyyy hh12:mi:ss am'),"
                                    End If
                                End If


                                sql += " '" & _prescMedTemp.DoseQty & "',"
                                sql += "'" & _prescMedTemp.ItemCode & "', "
                                sql += "'" & _DrugScheduleMasterDto.DO_CODE & "',"
                                If _prescMedTemp.ExtrnMed = True Then
                                    sql += "'Y',"
                                Else
                                    sql += "'N',"
                                End If
                                If _prescMedTemp.OnceOnly = True Then
                                    sql += "'Y',"
                                Else
                                    sql += "'N',"
                                End If
                                If _prescMedTemp.PDC_SOS = True Then
                                    sql += "'Y',"
                                Else
                                    sql += "'N',"
                                End If
                                sql += "'" & Replace(_prescMedTemp.DosageDesc, "'", "''") & "',"
                                sql += "" & _prescMedTemp.MR_CODE & ","
                                sql += "'" & _DrugScheduleMasterDto.MultiHospitalCode & "',"
                                sql += "" & IIf(_prescMedTemp.ExternalMedicineCode = 0, "''", _prescMedTemp.ExternalMedicineCode) & ")"
                                sqlCommand.CommandText = sql
                                sqlCommand.ExecuteNonQuery()
                            Next
                        End If
                    End If
                Next

            Next
            ' The commit comes only after every item has succeeded. The handler rolls back all
            ' request, schedule, detail and dose rows of this call together.
            dbTrans.Commit()
            Return True
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If dbTrans IsNot Nothing Then dbTrans.Rollback()
            Return False
        Finally
            sqlCommand.Dispose()
            sqlConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Function to Get Dose Time for selectedItem (Medince)
    ''' </summary>
    ''' <param name="_FreqCode">It Keeps the value of Frequency code i.e : fm_code </param>
    ''' <returns>Returns DataTable if function successfully executed othrewise return nothing</returns>
    ''' <remarks></remarks>
    Public Function GetDosageTimeSplit(Optional _FreqCode As String = "") As DataTable

        ' Returns the clock times of one frequency code with their descriptions, as 12-hour text
        ' sorted by time of day. An empty code matches nothing because Oracle compares '' as NULL.
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim sqlCMD As New OleDb.OleDbCommand
        Dim sSQL As String = ""

        Try
            sClinicalUser = oAppSettings.GetClinicalUser()
            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()
            sqlCMD.Connection = sqlConn
            sSQL = "select FREQDETL.FMC_DESC , to_char(FREQDETL.FMN_TIME, 'hh12:mi am') as FMN_TIME "
            sSQL += " from freqdetl"
            sSQL += " where freqdetl.FM_CODE='" & _FreqCode & "'"
            sSQL += " order by to_date(FMN_TIME,'hh:mi AM')"
            sqlCMD.CommandText = sSQL


            Using oreader As OleDb.OleDbDataReader = sqlCMD.ExecuteReader
                oDataTable.Load(oreader)
            End Using

            Return oDataTable

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCMD.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the working frequency times that InsertTempDosageTime keeps in TMPFREQDETL for one
    ''' code, optionally narrowed to one item. Times come back as 12-hour text, and without an ORDER
    ''' BY the row order is not guaranteed.
    ''' </summary>
    Public Function GetTempDosageTime(Optional _FreqCode As String = "", Optional _ItemCode As String = "") As DataTable

        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim sqlCMD As New OleDb.OleDbCommand
        Dim sSQL As String = ""

        Try
            sClinicalUser = oAppSettings.GetClinicalUser()
            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()

            sqlCMD.Connection = sqlConn
            sSQL = "select TMPFREQDETL.FMC_DESC , to_char(TMPFREQDETL.FMN_TIME, 'hh12:mi am') as FMN_TIME ,FM_CODE,IT_CODE"
            sSQL += " from TMPFREQDETL"
            sSQL += " where TMPFREQDETL.FM_CODE='" & _FreqCode & "'"
            If _ItemCode <> "" Then
                sSQL += " and  IT_CODE='" & _ItemCode & "'"
            End If

            sqlCMD.CommandText = sSQL




            Using oreader As OleDb.OleDbDataReader = sqlCMD.ExecuteReader
                oDataTable.Load(oreader)
            End Using

            Return oDataTable

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCMD.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the working times for a frequency. When FMCode is given, all its TMPFREQDETL rows
    ''' for every item are deleted first, and then each list entry is inserted, all in one
    ''' transaction. With an empty FMCode nothing is deleted and the entries are simply added.
    ''' </summary>
    Public Function InsertTempDosageTime(_ipFreqDetl As List(Of IPFreqDetl), Optional FMCode As String = "") As Boolean
        Dim oAppSetting As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim dbTrans As OleDb.OleDbTransaction
        Dim sqlCommand As New OleDb.OleDbCommand

        Try
            sqlConn.ConnectionString = oAppSetting.GetConnectionString()
            sqlConn.Open()
            sqlCommand.Connection = sqlConn
            dbTrans = sqlConn.BeginTransaction()
            sqlCommand.Transaction = dbTrans
            Dim sSql As String
            If FMCode.Length > 0 Then
                sSql = "delete  from TMPFREQDETL where FM_CODE='" & FMCode & "'"
                sqlCommand.CommandText = sSql
                sqlCommand.ExecuteNonQuery()
            End If
            For Each _ipFreqDetl1 As IPFreqDetl In _ipFreqDetl
                ' FMN_TIME is stored as today's date plus the entry's clock text, so FMNTime must
                ' look like '08:00:00 AM' to satisfy the 'hh12:mi:ss am' mask. Only the time part
                ' is read back later.
                sSql = "insert into TMPFREQDETL(FM_CODE,FMN_TIME,FMC_DESC,IT_CODE) values( "
                sSql += "'" & _ipFreqDetl1.FMCode & "' ,"
                sSql += "to_date('" & System.DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & _ipFreqDetl1.FMNTime & "','dd/MM/yyyy hh12:mi:ss am'),"
                sSql += "'" & _ipFreqDetl1.FMCDesc & "' ,"
                sSql += "'" & _ipFreqDetl1.ITCode & "' "
                sSql += ")"
                sqlCommand.CommandText = sSql
                sqlCommand.ExecuteNonQuery()
            Next

            dbTrans.Commit()
            Return True
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCommand.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Function to get The Prescribed DrugList of the Patient
    ''' </summary>
    ''' <param name="_inPatCode">It Keeps the value of Inpatient number of the patient </param>
    ''' <returns>Returns DataTable if function successfully executed othrewise return nothing</returns>
    ''' <remarks></remarks>
    Public Function GetPreviousDayPrescribedDrugList(_inPatCode As String, Optional strMedCode As String = "", Optional strPatDrugSchMastSlno As String = "", Optional strSchedureDate As String = "", Optional ExtMedicine As String = "N") As DataTable


        ' Lists the patient's schedules created before today (PDD_DATE earlier than midnight).
        ' Each row carries its first and last dose time, approval and rejection flags, the
        ' scheduler's name and a readable period type. Dose rows are outer-joined, and DISTINCT
        ' collapses the one row per dose back to one row per schedule.
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim sqlCMD As New OleDb.OleDbCommand
        Dim sSQL As String = ""


        Try
            sClinicalUser = oAppSettings.GetClinicalUser()
            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()
            sqlCMD.Connection = sqlConn
            sSQL = "SELECT "
            sSQL += "distinct nvl(PATDRUGSCHMAST.IT_CODE,PATDRUGSCHMAST.EMN_CODE) IT_CODE, PATDRUGSCHMAST.PDC_SLNO,"
            sSQL += "nvl(MEDDESC.ITC_DESC,EXTMEDICINE.EMC_MED_DESC || DECODE (EXTMEDICINE.EMC_PACKINGSIZE, NULL, '', ' - ' || EXTMEDICINE.EMC_PACKINGSIZE)) ITC_DESC,PATDRUGSCHMAST.PDC_BROUGHTDRUG,nvl(MEDGENCOMB.CM_CODE,EXTMEDICINE.EMC_GEN_CODE) CM_CODE , MEDGENCOMB.CMC_DESC,"
            sSQL += "PATDRUGSCHMAST.OTHER_DESC,to_char(PATDRUGSCHMAST.PDD_DATE,'dd/MM/yyyy') as PDD_DATE_TIME,"
            sSQL += "PATDRUGSCHMAST.PDN_DAYS, PATDRUGSCHMAST.PDN_QTY, PATDRUGSCHMAST.PDN_GIVQTY,nvl(PATDRUGSCHMAST.PDC_COMPLETED,'N') as PDC_COMPLETED,"
            ' Start and end are the MIN and MAX dose times of the same schedule in 12-hour text.
            ' They match on IT_CODE, so for external medicines they come back NULL.
            sSQL += " (SELECT to_char(MIN(patdrugiven.ptd_date),'dd/MM/yyyy hh:mi:ss am') FROM patdrugiven WHERE patdrugiven.ip_no=PATDRUGSCHMAST.ip_no AND patdrugiven.IT_CODE=PATDRUGSCHMAST.IT_CODE AND patdrugiven.PDC_SLNO=PATDRUGSCHMAST.PDC_SLNO ) as ScheduleStartDate,"
            sSQL += " (SELECT to_char(MAX(patdrugiven.ptd_date),'dd/MM/yyyy hh:mi:ss am') FROM patdrugiven WHERE patdrugiven.ip_no=PATDRUGSCHMAST.ip_no AND patdrugiven.IT_CODE=PATDRUGSCHMAST.IT_CODE AND patdrugiven.PDC_SLNO=PATDRUGSCHMAST.PDC_SLNO ) as ScheduleEndDate,"
            ' PTC_GIVENBY is always empty here, unlike in GetDrugScheduledToday, which fills it.
            sSQL += " '' PTC_GIVENBY,(select usc_name from users where us_code=PATDRUGSCHMAST.us_code) ScheduledBy,nvl(PDC_DRUGAPPROVAL,'N') approved,nvl(PDC_REJECT,'N') rejected, "
            sSQL += "         NVL (PATDRUGSCHMAST.PDC_PERIODTYPE, 'D') PeriodType, "
            ' DECODE maps the period code to a word, and any other or null code reads 'Days', in
            ' line with PeriodType defaulting to 'D'.
            sSQL += "         DECODE (PATDRUGSCHMAST.PDC_PERIODTYPE, "
            sSQL += "                 'H', 'Hours', "
            sSQL += "                 'D', 'Days', "
            sSQL += "                 'W', 'Weeks', "
            sSQL += "                 'M', 'Months', "
            sSQL += "                 'Y', 'Years', "
            sSQL += "                 'T', 'To be continued', "
            sSQL += "                 'Days') "
            sSQL += "            PeriodTypeDesc,EXTMEDICINE.EMN_CODE "
            sSQL += " FROM PatDruGiven, PATDRUGSCHMAST, Medgencomb, meddesc,EXTMEDICINE"
            sSQL += " WHERE PATDRUGSCHMAST.PDD_DATE <to_date('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            sSQL += " AND PATDRUGSCHMAST.IP_NO='" + _inPatCode + "'"
            sSQL += " AND PATDRUGSCHMAST.PDC_SLNO=PATDRUGIVEN.PDC_SLNO(+)"
            sSQL += " AND PATDRUGSCHMAST.IT_CODE=PATDRUGIVEN.IT_CODE(+)"
            sSQL += " AND  PATDRUGIVEN.IP_NO(+)=PATDRUGSCHMAST.IP_NO"
            sSQL += " AND MEDDESC.IT_CODE(+)=PATDRUGSCHMAST.IT_CODE"
            sSQL += " AND EXTMEDICINE.EMN_CODE(+)=PATDRUGSCHMAST.EMN_CODE"
            sSQL += " AND MEDDESC.CM_CODE=MEDGENCOMB.CM_CODE(+)"

            ' The optional medicine filter is on the dose table's EMN_CODE or IT_CODE, chosen by
            ' ExtMedicine.
            If Not String.IsNullOrEmpty(strMedCode) Then
                If ExtMedicine = "Y" Then
                    sSQL += " AND PatDruGiven.EMN_CODE='" + strMedCode + "'"
                Else
                    sSQL += " AND PatDruGiven.IT_CODE='" + strMedCode + "'"
                End If
            End If
            If Not String.IsNullOrEmpty(strPatDrugSchMastSlno) Then sSQL += " AND PATDRUGSCHMAST.PDC_SLNO='" + strPatDrugSchMastSlno + "'"
            ' strSchedureDate must be dd/MM/yyyy text because it is compared with to_char of the
            ' schedule date.
            If Not String.IsNullOrEmpty(strSchedureDate) Then sSQL += " AND to_char(PATDRUGSCHMAST.PDD_DATE,'dd/MM/yyyy')='" + strSchedureDate + "'"
            sSQL += " ORDER BY PATDRUGSCHMAST.PDC_SLNO ASC"

            sqlCMD.CommandText = sSQL

            Using oreader As OleDbDataReader = sqlCMD.ExecuteReader()
                oDataTable.Load(oreader)
            End Using

            Return oDataTable

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCMD.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Function to get the Medicine Schedule for the patient
    ''' </summary>
    ''' <param name="_inPatCode">It Keeps the value of Inpatient number of the patient </param>
    ''' <returns>Returns DataTable if function successfully executed othrewise return nothing</returns>
    ''' <remarks></remarks>
    Public Function RetreieveMedSchedule(_inPatCode As String, Optional strMedCode As String = "", Optional strPatDrugSchMastSlno As String = "", Optional strSchedureDate As String = "", Optional ExtMedicine As String = "N") As DataTable


        ' Returns every PATDRUGSCHMAST column for the patient, optionally narrowed by medicine,
        ' serial and schedule day given as dd/MM/yyyy text. IP_NO goes through the OleDb
        ' parameter, and OleDb binds '?' markers by position, so it must remain the only marker in
        ' the text.
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim sqlCMD As New OleDb.OleDbCommand
        Dim sSQL As String = ""


        Try
            sClinicalUser = oAppSettings.GetClinicalUser()
            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()
            sqlCMD.Connection = sqlConn
            sSQL = "SELECT * FROM PATDRUGSCHMAST WHERE PATDRUGSCHMAST.IP_NO=?"
            sqlCMD.Parameters.AddWithValue("?", _inPatCode)
            If Not String.IsNullOrEmpty(strMedCode) Then
                If ExtMedicine = "Y" Then
                    sSQL += " AND PATDRUGSCHMAST.EMN_CODE='" + strMedCode + "'"
                Else
                    sSQL += " AND PATDRUGSCHMAST.IT_CODE='" + strMedCode + "'"
                End If
            End If
            If Not String.IsNullOrEmpty(strPatDrugSchMastSlno) Then sSQL += " AND PATDRUGSCHMAST.PDC_SLNO='" + strPatDrugSchMastSlno + "'"
            If Not String.IsNullOrEmpty(strSchedureDate) Then sSQL += " AND to_char(PATDRUGSCHMAST.PDD_DATE,'dd/MM/yyyy')='" + strSchedureDate + "'"

            sqlCMD.CommandText = sSQL

            Using oreader As OleDbDataReader = sqlCMD.ExecuteReader()
                oDataTable.Load(oreader)
            End Using

            Return oDataTable

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCMD.Dispose()
            sqlConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Function to Stop the Drug Prescribed to the Patient
    ''' </summary>
    ''' <param name="_inPatCode">It Keeps the value of Inpatient number of the patient </param>
    ''' <param name="strMedCode">It Keeps the value of Medicine Code i.e : IT_CODE from Meddesc table </param>
    ''' <param name="strPatDrugSchMastSlno">It Keeps the value of  Physician Prescribed Drug Sequence number from Patdrugschmast table</param>
    ''' <param name="strSchedureDate"> It Keeps the value of Schedule Date of the drug to the patient </param>
    ''' <returns>Returns True | False  - True if Stop Drug Prescription executed successfuly otherwise returns false</returns>
    ''' <remarks></remarks>
    Public Function StopDrugPrescription(_inPatCode As String, strMedCode As String, strPatDrugSchMastSlno As String, strSchedureDate As String, Optional ExtMedicine As String = "N", Optional sStopReason As String = "") As Boolean
        ' Discontinues one schedule. Future dose rows not yet given are deleted, past and given
        ' rows are kept, and the master row is marked PDC_COMPLETED 'S' with server time, reason
        ' and the session's user. Both steps share one transaction. Once the schedule is 'S', it
        ' drops out of every list here that requires PDC_COMPLETED null or 'N'.
        Dim oAppSetting As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim dbTrans As OleDb.OleDbTransaction
        Dim sqlCommand As New OleDb.OleDbCommand

        Try

            sqlConn.ConnectionString = oAppSetting.GetConnectionString
            sqlConn.Open()
            sqlCommand.Connection = sqlConn
            dbTrans = sqlConn.BeginTransaction()
            sqlCommand.Transaction = dbTrans
            Dim sSql As String
            ' Quotes in the key values are doubled because the values are spliced into the SQL
            ' text.
            _inPatCode = Replace(_inPatCode, "'", "''")
            strMedCode = Replace(strMedCode, "'", "''")
            strPatDrugSchMastSlno = Replace(strPatDrugSchMastSlno, "'", "''")

            sSql = "DELETE FROM PatDruGiven "
            sSql += " WHERE IP_NO='" + _inPatCode + "'"
            sSql += " AND PDC_SLNO='" + strPatDrugSchMastSlno + "'"
            If ExtMedicine = "Y" Then
                sSql += " AND EMN_CODE='" + strMedCode + "'"
            Else
                sSql += " AND IT_CODE='" + strMedCode + "'"
            End If

            ' Only doses due after the current server time are removed. Stopping at 14:00
            ' therefore keeps today's ungiven 08:00 dose.
            sSql += " AND PTD_DATE > sysdate"
            sSql += " AND nvl(PATDRUGIVEN.PTC_GIVEN,'N')='N'"
            sqlCommand.CommandText = sSql
            sqlCommand.ExecuteNonQuery()

            sSql = "UPDATE PATDRUGSCHMAST"
            sSql += " SET PATDRUGSCHMAST.PDC_COMPLETED='S',"
            ' The stop reason has its quotes doubled, and the discontinuing user is read from
            ' Session 'UserCode'.
            sSql += " PDD_PROCESS=sysdate,PDC_DISCONTREASON='" & Replace(sStopReason, "'", "''") & "',PDC_DISCONTUSCODE='" & HttpContext.Current.Session("UserCode") & "' "
            sSql += " WHERE PATDRUGSCHMAST.IP_NO='" + _inPatCode + "'"
            sSql += " AND PATDRUGSCHMAST.PDC_SLNO='" + strPatDrugSchMastSlno + "'"
            If ExtMedicine = "Y" Then
                sSql += " AND PATDRUGSCHMAST.EMN_CODE='" + strMedCode + "'"
            Else
                sSql += " AND PATDRUGSCHMAST.IT_CODE='" + strMedCode + "'"
            End If

            sqlCommand.CommandText = sSql
            sqlCommand.ExecuteNonQuery()

            dbTrans.Commit()
            Return True
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If dbTrans IsNot Nothing Then dbTrans.Rollback()
            Return False
        Finally
            sqlCommand.Dispose()
            sqlConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns True when no dose of this schedule item has been given ('Y') or rejected ('R'), and
    ''' False as soon as one such row exists. Errors also return False.
    ''' </summary>
    Public Function GetIfNotMedMarked(_inPatCode As String, strMedCode As String, _PDC_SLNO As String, Optional ExtMedicine As String = "N") As Boolean
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim sqlCMD As New OleDb.OleDbCommand
        Dim sSQL As String = ""

        Try

            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()

            sSQL = "select count(*) as MedCount FROM PatDruGiven "
            sSQL += " WHERE PatDruGiven.IP_NO='" + _inPatCode + "'"
            If ExtMedicine = "Y" Then
                sSQL += " AND PatDruGiven.EMN_CODE='" + strMedCode + "'"
            Else
                sSQL += " AND PatDruGiven.IT_CODE='" + strMedCode + "'"
            End If

            sSQL += " AND PatDruGiven.PDC_SLNO='" + _PDC_SLNO + "'"
            sSQL += " AND (PatDruGiven.PTC_GIVEN='Y' or PatDruGiven.PTC_GIVEN='R')"
            sqlCMD.Connection = sqlConn
            sqlCMD.CommandText = sSQL
            Dim iReturnVal As Integer = sqlCMD.ExecuteScalar()

            If iReturnVal > 0 Then
                Return False
            End If

            Return True
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            sqlCMD.Dispose()
            sqlConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Function to delete the Drug Schedule
    ''' </summary>
    ''' <param name="_inPatCode">It Keeps the value of Inpatient number of the patient </param>
    ''' <param name="strMedCode">It Keeps the value of Medicine Code i.e : IT_CODE from Meddesc table </param>
    ''' <param name="strPatDrugSchMastSlno">It Keeps the value of  Physician Prescribed Drug Sequence number from Patdrugschmast table</param>
    ''' <param name="strSchedureDate"> It Keeps the value of Schedule Date of the drug to the patient </param>
    ''' <returns>Returns True | False  - True if delete operation executed successfuly otherwise returns false</returns>
    ''' <remarks></remarks>
    Public Function DeleteDrugPrescription(_inPatCode As String, Optional strMedCode As String = "", Optional strPatDrugSchMastSlno As String = "", Optional strSchedureDate As String = "", Optional ExtMedicine As String = "N") As Boolean
        ' Removes a schedule entirely, but only if none of its doses has PTC_GIVEN 'Y'. Otherwise
        ' nothing is deleted and True is still returned, so True means the call ran rather than
        ' that rows went. Doses, frequency details and then the master row are deleted inside one
        ' transaction.
        Dim oAppSetting As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim dbTrans As OleDb.OleDbTransaction
        Dim sqlCommand As New OleDb.OleDbCommand
        Dim sSql As String
        Dim intCount = 0
        Try


            sqlConn.ConnectionString = oAppSetting.GetConnectionString
            sqlConn.Open()
            sqlCommand.Connection = sqlConn
            dbTrans = sqlConn.BeginTransaction()
            sqlCommand.Transaction = dbTrans


            _inPatCode = Replace(_inPatCode, "'", "''")
            strMedCode = Replace(strMedCode, "'", "''")
            strPatDrugSchMastSlno = Replace(strPatDrugSchMastSlno, "'", "''")
            sSql = "select count(pdc_slno) from PatDruGiven "
            sSql += " WHERE IP_NO='" + _inPatCode + "'"
            sSql += " AND PDC_SLNO='" + strPatDrugSchMastSlno + "'"
            If ExtMedicine = "Y" Then
                sSql += " AND EMN_CODE='" + strMedCode + "'"
            Else
                sSql += " AND IT_CODE='" + strMedCode + "'"
            End If

            ' Only 'Y' counts as given in this check, so rejected ('R') doses do not block the
            ' deletion.
            sSql += " AND nvl(PATDRUGIVEN.PTC_GIVEN,'N')='Y'"
            sqlCommand.CommandText = sSql

            intCount = sqlCommand.ExecuteScalar()
            If intCount = 0 Then
                sSql = "DELETE FROM PatDruGiven "
                sSql += " WHERE IP_NO='" + _inPatCode + "'"
                sSql += " AND PDC_SLNO='" + strPatDrugSchMastSlno + "'"
                If ExtMedicine = "Y" Then
                    sSql += " AND EMN_CODE='" + strMedCode + "'"
                Else
                    sSql += " AND IT_CODE='" + strMedCode + "'"
                End If

                ' This delete removes only ungiven doses, null or 'N'.
                sSql += " AND nvl(PATDRUGIVEN.PTC_GIVEN,'N')='N'"
                sqlCommand.CommandText = sSql
                sqlCommand.ExecuteNonQuery()

                ' Frequency details are keyed by serial and admission only, because they carry no
                ' medicine code.
                sSql = "DELETE FROM PatDrugSchDetl "
                sSql += " WHERE PDC_SLNO='" + strPatDrugSchMastSlno + "'"
                sSql += " AND IP_NO='" + _inPatCode + "'"
                sqlCommand.CommandText = sSql
                sqlCommand.ExecuteNonQuery()

                ' The master row goes last, after everything keyed to its serial.
                sSql = "DELETE FROM PATDRUGSCHMAST"
                sSql += " WHERE PATDRUGSCHMAST.IP_NO='" + _inPatCode + "'"
                sSql += " AND PATDRUGSCHMAST.PDC_SLNO='" + strPatDrugSchMastSlno + "'"
                If ExtMedicine = "Y" Then
                    sSql += " AND PATDRUGSCHMAST.EMN_CODE='" + strMedCode + "'"
                Else
                    sSql += " AND PATDRUGSCHMAST.IT_CODE='" + strMedCode + "'"
                End If

                sqlCommand.CommandText = sSql
                sqlCommand.ExecuteNonQuery()

            End If

            dbTrans.Commit()
            Return True
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If dbTrans IsNot Nothing Then dbTrans.Rollback()
            Return False
        Finally
            sqlCommand.Dispose()
            sqlConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Function to get Medicine Information
    ''' </summary>
    ''' <param name="StrMedCode">It Keeps the value of Medicine Code i.e : IT_CODE from Meddesc table </param>
    ''' <returns> Returns DataTable if function successfully executed othrewise return nothing</returns>
    ''' <remarks></remarks>
    Public Function GetMedicineInfo(StrMedCode As String, Optional Extmedicine As String = "N") As DataTable
        ' Returns one medicine's description and generic under the same column names whether it
        ' comes from the catalogue or from the external list, so callers can read either alike.
        ' External rows report ITC_MEDICINE 'Y' and an empty CATAGORY. The catalogue join to
        ' Medgencomb is inner, so a catalogue item without a generic row returns no rows.
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim oSqlCmd As New OleDb.OleDbCommand

        Dim sSql As String = ""
        Try
            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            oSqlCmd.Connection = sqlConn

            If Extmedicine = "Y" Then

                sSql = "SELECT"
                sSql += " EXTMEDICINE.EMN_CODE IT_CODE,"
                sSql += " EXTMEDICINE.EMC_MED_DESC || DECODE (EXTMEDICINE.EMC_PACKINGSIZE, NULL, '', ' - ' || EXTMEDICINE.EMC_PACKINGSIZE) ITC_DESC,"
                sSql += " 'Y' ITC_MEDICINE,"
                sSql += " EXTMEDICINE.EMC_GEN_CODE CM_CODE,"
                sSql += " EMC_GENERIC_DESC CMC_DESC,"
                sSql += " '' CATAGORY"
                sSql += " FROM EXTMEDICINE"
                sSql += " WHERE EXTMEDICINE.EMN_CODE='" + StrMedCode + "'"
            Else
                sSql = "SELECT"
                sSql += " meddesc.IT_CODE,"
                sSql += " meddesc.ITC_DESC,"
                sSql += " meddesc.ITC_MEDICINE,"
                sSql += " Medgencomb.CM_CODE,"
                sSql += " Medgencomb.CMC_DESC,"
                sSql += " meddesc.ITC_CAT_TYPE As CATAGORY"
                sSql += " FROM meddesc,Medgencomb"
                sSql += " WHERE meddesc.IT_CODE='" + StrMedCode + "'"
                sSql += " AND meddesc.CM_CODE=Medgencomb.CM_CODE"
            End If


            oSqlCmd.CommandText = sSql
            Using oreader As OleDb.OleDbDataReader = oSqlCmd.ExecuteReader
                oDataTable.Load(oreader)
            End Using

            sqlConn.Close()
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oSqlCmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the patient's schedules created today and not completed, with catalogue or external
    ''' names and generics, first and last dose times and approval state, ordered by serial.
    ''' </summary>
    Public Function GetDrugScheduledToday(_ipno As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As DataTable
        Dim oSqlCmd As New OleDb.OleDbCommand

        Dim sSql As String = ""

        oDataTable = New DataTable
        Try
            sClinicalUser = oAppSettings.GetClinicalUser()
            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()
            oSqlCmd.Connection = sqlConn
            sSql = "SELECT "
            sSql += "nvl(PATDRUGSCHMAST.IT_CODE,PATDRUGSCHMAST.EMN_CODE) IT_CODE , PATDRUGSCHMAST.PDC_SLNO,"
            sSql += "nvl(MEDDESC.ITC_DESC,EMC_MED_DESC || DECODE (EMC_PACKINGSIZE, NULL, '', ' - ' || EMC_PACKINGSIZE)) ITC_DESC ,PATDRUGSCHMAST.PDC_BROUGHTDRUG,nvl(MEDGENCOMB.CM_CODE,EXTMEDICINE.EMC_GEN_CODE) CM_CODE, nvl(MEDGENCOMB.CMC_DESC,EMC_GENERIC_DESC) CMC_DESC ,"
            sSql += "PATDRUGSCHMAST.OTHER_DESC,to_char(PATDRUGSCHMAST.PDD_DATE,'dd/MM/yyyy') as PDD_DATE_TIME,"
            sSql += "PATDRUGSCHMAST.PDN_DAYS, PATDRUGSCHMAST.PDN_QTY, PATDRUGSCHMAST.PDN_GIVQTY,nvl(PATDRUGSCHMAST.PDC_COMPLETED,'N') as PDC_COMPLETED,"
            ' Dose rows are matched with nvl(IT_CODE, schedule EMN_CODE) on both sides. An
            ' external schedule, whose IT_CODE is empty, therefore still finds doses of the same
            ' serial that have no IT_CODE.
            sSql += " (SELECT to_char(MIN(patdrugiven.ptd_date),'dd/MM/yyyy hh24:mi:ss') FROM patdrugiven WHERE patdrugiven.ip_no=PATDRUGSCHMAST.ip_no  AND nvl(patdrugiven.IT_CODE,PATDRUGSCHMAST.EMN_CODE) =nvl(PATDRUGSCHMAST.IT_CODE,PATDRUGSCHMAST.EMN_CODE) AND patdrugiven.PDC_SLNO=PATDRUGSCHMAST.PDC_SLNO ) as ScheduleStartDate,"
            sSql += " (SELECT to_char(MAX(patdrugiven.ptd_date),'dd/MM/yyyy hh24:mi:ss') FROM patdrugiven WHERE patdrugiven.ip_no=PATDRUGSCHMAST.ip_no  AND nvl(patdrugiven.IT_CODE,PATDRUGSCHMAST.EMN_CODE) =nvl(PATDRUGSCHMAST.IT_CODE,PATDRUGSCHMAST.EMN_CODE) AND patdrugiven.PDC_SLNO=PATDRUGSCHMAST.PDC_SLNO ) as ScheduleEndDate,"
            ' PTC_GIVENBY is the greatest giver name among the item's doses, matched on IT_CODE
            ' only.
            sSql += " (SELECT max(PTC_GIVENBY) FROM patdrugiven WHERE patdrugiven.ip_no=PATDRUGSCHMAST.ip_no AND patdrugiven.IT_CODE=PATDRUGSCHMAST.IT_CODE AND patdrugiven.PDC_SLNO=PATDRUGSCHMAST.PDC_SLNO ) as PTC_GIVENBY,"
            sSql += " (select usc_name from users where us_code=PATDRUGSCHMAST.us_code) ScheduledBy,nvl(PDC_DRUGAPPROVAL,'N') approved,nvl(PDC_REJECT,'N') rejected, "
            sSql += "         NVL (PATDRUGSCHMAST.PDC_PERIODTYPE, 'D') PeriodType, "
            sSql += "         DECODE (PATDRUGSCHMAST.PDC_PERIODTYPE, "
            sSql += "                 'H', 'Hours', "
            sSql += "                 'D', 'Days', "
            sSql += "                 'W', 'Weeks', "
            sSql += "                 'M', 'Months', "
            sSql += "                 'Y', 'Years', "
            sSql += "                 'T', 'To be continued', "
            sSql += "                 'Days') "
            sSql += "            PeriodTypeDesc,EXTMEDICINE.EMN_CODE "
            sSql += " FROM PATDRUGSCHMAST, Medgencomb, meddesc,EXTMEDICINE"
            ' Today is compared as dd/MM/yyyy text against to_char of PDD_DATE with the same mask.
            sSql += " WHERE to_char(PATDRUGSCHMAST.PDD_DATE,'DD/MM/YYYY')='" + DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "'"
            sSql += " AND PATDRUGSCHMAST.IP_NO='" + _ipno + "'"
            sSql += " AND MEDDESC.IT_CODE(+)=PATDRUGSCHMAST.IT_CODE"
            sSql += " AND PATDRUGSCHMAST.EMN_CODE=EXTMEDICINE.EMN_CODE(+)"
            sSql += " AND MEDDESC.CM_CODE=MEDGENCOMB.CM_CODE(+)"
            sSql += " AND nvl(PATDRUGSCHMAST.PDC_COMPLETED,'N')='N'"
            sSql += " ORDER BY PATDRUGSCHMAST.PDC_SLNO"
            oSqlCmd.CommandText = sSql

            Using oreader As OleDbDataReader = oSqlCmd.ExecuteReader()
                oDataTable.Load(oreader)
            End Using

            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oSqlCmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Function to Check Nurse Restriction time to Mark Drug
    ''' </summary>
    ''' <param name="_HoCode">It Keep the value of Hospital code </param>
    ''' <returns>Return the restriction time of Nurse in Hours</returns>
    ''' <remarks></remarks>
    Public Function CheckNursesTimeToMarkDrug(_HoCode As String) As String
        ' Returns the hospital's nurse marking limit in hours as text, '0' when the column is
        ' null. With no matching hospital row, ExecuteScalar gives Nothing, which is returned as
        ' is.
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim oSqlCmd As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Try
            sClinicalUser = oAppSettings.GetClinicalUser()
            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()
            oSqlCmd.Connection = sqlConn
            sSql = "SELECT nvl(HON_NURSEBKEDTINHRS,'0') FROM HOSPITAL WHERE HO_CODE='" + _HoCode + "'"
            oSqlCmd.CommandText = sSql
            Dim iReturnVal As String = oSqlCmd.ExecuteScalar()
            Return iReturnVal
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oSqlCmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Function to get the User Permission for double verification 
    ''' </summary>
    ''' <param name="_UserCode">It Keeps the user code</param>
    ''' <returns> Returns True | False - True if user permission is true</returns>
    ''' <remarks></remarks>
    Public Function ChkUserPermission(_UserCode As String) As Boolean
        ' Returns True when the user has a rights row for the web menu entry DRUGDOUBLEAUTH with a
        ' non-null NADD, whatever that value is. No row, a null NADD or an error gives False.
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim oSqlCmd As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Try
            sClinicalUser = oAppSettings.GetClinicalUser()


            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()
            oSqlCmd.Connection = sqlConn
            ' The central-hospital flag selects the rights model. Without a WHERE clause,
            ' ExecuteScalar takes the first column of the first HOSPITAL row it reads.
            ' Convert.ToString turns a null result into an empty string, which selects the plain
            ' model.
            sSql = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            oSqlCmd.CommandText = sSql
            Dim uModel As Object = Convert.ToString(oSqlCmd.ExecuteScalar)


            sSql = " SELECT WEBRIGHTS.NADD, "
            sSql += "       WEBRIGHTS.NEDIT, "
            sSql += "       WEBRIGHTS.NDELETE, "
            sSql += "       WEBRIGHTS.US_CODE, "
            sSql += "       USERS.USC_NAME, "
            sSql += "       WEBMENU.CMENU_UNIQUEID, "
            sSql += "       WEBMENU.NSUBMENU_NAME "
            sSql += " from users ,webrights ,webmenu  "
            ' With 'Y', group rights come from userclinics for the clinic held in Session
            ' 'hoCode'. Otherwise they come from the user's own grp_key.
            If uModel = "Y" Then
                sSql += " ,userclinics  "
            End If
            sSql += " where "
            If uModel = "Y" Then
                sSql += " userclinics.grp_key = webrights.grp_key"
                sSql += " and userclinics.US_CODE= users.US_CODE "
                sSql += " and userclinics.MH_CODE='" & HttpContext.Current.Session("hoCode") & "' "
            Else
                sSql += " users.grp_key = webrights.grp_key"
            End If

            sSql += " and webrights.cmodule=webmenu.cmodule"
            sSql += " and webrights.nsubmenu_id=webmenu.nsubmenu_id"
            sSql += " and  webmenu.CMENU_UNIQUEID='DRUGDOUBLEAUTH'"
            sSql += " and USERS.US_CODE='" + Replace(_UserCode, "'", "''") + "' "

            oSqlCmd.CommandText = sSql
            Using oreader As OleDb.OleDbDataReader = oSqlCmd.ExecuteReader
                oDataTable.Load(oreader)
            End Using
            If oDataTable.Rows.Count > 0 Then
                If Not IsDBNull(oDataTable.Rows(0).Item("NADD")) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oSqlCmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    'Check the Medicine Request is billed or not
    Public Function CheckIfMedicineRequestIsBilled() As Boolean


    End Function


    'Check To given last date
    Public Function CheckToGiveMedicineLastDate(ipNo As String, MedCode As String, Optional ExtMedicine As String = "N") As DataTable
        ' Returns a one-row table whose column LastScheduleDate holds the latest PTD_DATE of any
        ' dose for this patient and medicine across all schedules. MAX without GROUP BY always
        ' yields exactly one row, DBNull when no dose exists, which is what InsertDrugScheduling
        ' tests.
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oSqlCmd As New OleDb.OleDbCommand
        Dim oDatatable As New DataTable
        Dim sSql As String = ""

        Try
            sClinicalUser = oAppSettings.GetClinicalUser()
            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()
            oSqlCmd.Connection = sqlConn
            sSql = " SELECT MAX(PATDRUGIVEN.PTD_DATE) as LastScheduleDate "
            sSql += "  FROM PATDRUGIVEN "
            sSql += " WHERE PATDRUGIVEN.IP_NO = '" & ipNo & "' "
            If ExtMedicine = "Y" Then
                sSql += "AND  PATDRUGIVEN.EMN_CODE='" & MedCode & "' "
            Else
                sSql += "AND  PATDRUGIVEN.IT_CODE='" & MedCode & "' "
            End If

            oSqlCmd.CommandText = sSql
            Using oreader As OleDb.OleDbDataReader = oSqlCmd.ExecuteReader
                oDatatable.Load(oreader)
            End Using

            Return oDatatable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oSqlCmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Function to get Drug List given Today by Doctor
    ''' </summary>
    ''' <param name="_outLet">It Keeps the value of the Outlet</param>
    ''' <param name="_IpNo">It Keeps the value of the Inpatient number</param>
    ''' <param name="_filter">It Keeps the filter value</param>
    ''' <returns>Returns DataTable if the function successfully Executed</returns>
    ''' <remarks></remarks>
    Public Function GetPatDrugGivenDoctorSingleEntry(Optional _outLet As String = "", Optional _IpNo As String = "",
                                                     Optional _filter As String = "") As DataTable

        ' Lists the timeless 'D' dose rows for an outlet, with patient, medicine, request and stop
        ' or finish details. These are the rows InsertDrugScheduling writes in DrugMarkWithoutTime
        ' mode.
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim sqlCMD As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Try


            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()

            sSql = " SELECT  "
            ' RowSlno numbers rows by dose time while the final sort is by schedule date, so the
            ' numbering and the row order can differ.
            sSql += " ROW_NUMBER() OVER(ORDER BY  PG.PTD_DATE ASC) as RowSlno,"
            sSql += " PATDRUGSCHMAST.PDC_SLNO,"
            sSql += " PG.PDN_MultiDoseSlno,"
            sSql += " PG.PTD_DATE reqDate,"
            sSql += " to_char(PG.PTD_DATE,'dd/MM/yyyy hh12:mi:ss am') as PTD_DATE,"
            sSql += " to_char(PG.PTD_DATE,'dd/MM/yyyy hh12:mi:ss am') as PTD_DATETIME,"
            sSql += " PG.IP_NO,initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || IPADMISS.PTC_PTNAME) PTC_PTNAME,"
            sSql += " nvl(PG.IT_CODE,PG.EMN_CODE) IT_CODE ,PG.IT_CODE MedicineCode, "
            sSql += " nvl(MEDDESC.ITC_DESC,EXTMEDICINE.EMC_MED_DESC || DECODE (EXTMEDICINE.EMC_PACKINGSIZE, NULL, '', ' - ' || EXTMEDICINE.EMC_PACKINGSIZE)) ITC_DESC,"
            sSql += " PG.PDC_DOSAGE,"
            sSql += " PG.PDN_DOSAGE,"
            sSql += " PG.PTN_OPNKEY as OpnKey,"
            sSql += " nvl(PG.PTC_GIVEN,'N') as PTC_GIVEN,"
            sSql += " to_char(PG.PTD_GIVTIME,'dd/MM/yyyy hh:mi:ss am') as GivenTime,"
            sSql += " PG.PTC_GIVENBY,"
            sSql += " PG.DO_CODE as DoCode,"
            sSql += " BED.BDC_NO,"
            sSql += " NURSTATION.OU_CODE,"
            sSql += " PG.PDC_SOS,"
            sSql += " PG.PTC_ONCEONLY,"
            sSql += " to_char(PG.PTD_MARKEDDATE,'dd/MM/yyyy hh:mi:ss am') as MrkdDate,"
            sSql += " nvl(MEDGENCOMB.CMC_DOUBLEVERIFICATION,'N') as DblVerifReqed,"
            sSql += " nvl(PG.PTC_DOUBLEVERIFIED,'N') as DblVerifChk,"
            sSql += " PG.PTC_DOUBLEVERIFIEDUSER as DblVerifUserCode,"
            sSql += " PG.PTN_REQQTY as PtReqQty,"
            sSql += " PG.PDC_DRSLNO as PdcDrSlno,"
            sSql += " to_char(PG.PTC_STOPPEDDATE,'dd/MM/yyyy hh:mi:ss am') as StopTime,"
            sSql += " to_char(PG.PTC_NURSEFINISHDATE,'dd/MM/yyyy hh:mi:ss am') as FinishTime,"
            ' MarkCount counts the 'N' rows SaveDrugMarkForSingleEntry added with the same
            ' schedule, item and multi-dose serial. It matches on IT_CODE, so it is 0 for external
            ' medicines.
            sSql += " (SELECT count(*) FROM PATDRUGIVEN WHERE PDC_SLNO=PG.PDC_SLNO AND IT_CODE=PG.IT_CODE AND IP_NO=PG.IP_NO AND ptc_schedulefrom='N' and PDN_MultiDoseSlno=PG.PDN_MultiDoseSlno) as MarkCount,"
            sSql += " PG.PTC_SCHEDULEFROM as PTScheduleFrm,"
            sSql += " MEDCATEGORY.MCC_DESC,MEDCATEGORY.MCC_ALIAS category,EXTMEDICINE.EMN_CODE,nvl(PG.PTC_OMIT,'N') OMIT,PG.PTC_GIVENREMARKS GIVENREMARKS,to_char(PG.PTD_OMITTIME,'dd/MM/yyyy hh:mi:ss am') as omittedTime, "
            sSql += " to_char(PATDRUGSCHMAST.PDD_DATE,'dd/MM/yyyy hh12:mi:ss am') as PDD_DATE "
            sSql += " FROM PATDRUGIVEN PG, ipadmiss, bed, NURSTATION, MEDDESC, MEDGENCOMB ,SALUTATION, PATDRUGSCHMAST,MEDCATEGORY,EXTMEDICINE "
            sSql += " WHERE IPADMISS.IP_NO = PG.IP_NO"
            ' The schedule matches by catalogue or external code, as in GetDrugForPatietTodayList,
            ' and only uncompleted schedules pass.
            sSql += " AND (PATDRUGSCHMAST.IT_CODE = PG.IT_CODE or PATDRUGSCHMAST.EMN_CODE = PG.EMN_CODE) "
            sSql += " AND PATDRUGSCHMAST.PDC_SLNO= PG.PDC_SLNO"
            sSql += " AND PATDRUGSCHMAST.IP_NO=PG.IP_NO"
            sSql += " AND nvl(PATDRUGSCHMAST.PDC_COMPLETED,'N')='N' "
            sSql += " AND IPADMISS.SA_CODE = SALUTATION.SA_CODE "
            sSql += " AND MEDDESC.IT_CODE(+)=PG.IT_CODE "
            sSql += " AND EXTMEDICINE.EMN_CODE(+)=PG.EMN_CODE "
            sSql += " AND MEDGENCOMB.CM_CODE(+)=MEDDESC.CM_CODE "
            sSql += " AND IPADMISS.BD_CODE=BED.BD_CODE "
            sSql += " AND BED.NS_CODE=NURSTATION.NS_CODE"
            sSql += " AND PG.PTC_SCHEDULEFROM='D'"
            sSql += "  AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE(+)"
            If Not String.IsNullOrEmpty(_IpNo) Then sSql = sSql + " AND PG.IP_NO='" + Replace(_IpNo, "'", "''") + "'"
            sSql += " AND NURSTATION.OU_CODE='" + Replace(_outLet, "'", "''") + "'"
            Dim dt As DateTime = DateTime.Now

            ' ONETIME, SOS and HIGHRISK keep rows not finished or finished today. PRESENT keeps
            ' rows neither stopped nor finished, and COMPLETE keeps rows finished on any day. Any
            ' other non-empty value applies the finished-today rule alone, and an empty filter
            ' adds no state condition.
            If Not String.IsNullOrEmpty(_filter) Then

                If _filter.Trim().ToUpper() = "ONETIME" Then
                    sSql += " AND nvl(PG.PTC_ONCEONLY,'N')='Y'"
                    ' Finished today runs from trunc(SYSDATE) to 23:59:59 of the server's date, so
                    ' a row finished yesterday is hidden.
                    sSql += " AND (PG.PTC_NURSEFINISHDATE IS NULL OR PG.PTC_NURSEFINISHDATE between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss'))"
                ElseIf _filter.Trim().ToUpper() = "SOS" Then
                    sSql += " AND nvl(PG.PDC_SOS,'N')='Y'"
                    sSql += " AND (PG.PTC_NURSEFINISHDATE IS NULL OR PG.PTC_NURSEFINISHDATE between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss'))"
                ElseIf _filter.Trim().ToUpper() = "PRESENT" Then
                    sSql += " AND PG.PTC_STOPPEDDATE IS NULL AND PG.PTC_NURSEFINISHDATE IS NULL"

                ElseIf _filter.Trim().ToUpper() = "HIGHRISK" Then

                    sSql += " AND nvl(MEDGENCOMB.CMC_DOUBLEVERIFICATION,'N')='Y'"
                    sSql += " AND (PG.PTC_NURSEFINISHDATE IS NULL OR PG.PTC_NURSEFINISHDATE between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss'))"
                ElseIf _filter.Trim().ToUpper() = "COMPLETE" Then
                    sSql += " AND PG.PTC_NURSEFINISHDATE IS NOT NULL "

                Else
                    sSql += " AND (PG.PTC_NURSEFINISHDATE IS NULL OR PG.PTC_NURSEFINISHDATE between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss'))"
                End If

            End If
            sSql += " ORDER BY PATDRUGSCHMAST.PDD_DATE ASC"
            sqlCMD.Connection = sqlConn
            sqlCMD.CommandText = sSql
            Using oReaderNew As OleDbDataReader = sqlCMD.ExecuteReader()
                oDataTable.Load(oReaderNew)
            End Using

            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCMD.Dispose()
            sqlConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' <para>Function to get Drug List given by Nurse using single Entry</para>
    ''' </summary>
    ''' <param name="_outLet">It Keeps the value of the Outlet</param>
    ''' <param name="_IpNo">It Keeps the value of Patient's In patient Number</param>
    ''' <param name="ItemCode">It Keeps the value of Itemcode</param>
    ''' <param name="_DrgMastSlNo">It Keeps the value of Drug Mast Sl.No from Patdrugschmst Table</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPatDrugGivenNurseSingleEntry(_outLet As String, _IpNo As String, ItemCode As String, _DrgMastSlNo As String, _PtdDate As DateTime, Optional _multiDoseSlno As String = "", Optional ExtMedicine As String = "N") As DataTable
        ' Returns the 'N' rows recorded against one single-entry order, for one patient, outlet,
        ' medicine and schedule serial, oldest first. Rows can optionally be limited to one
        ' multi-dose serial.
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim sqlCMD As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Try

            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()

            sSql = " SELECT  "
            sSql += " ROW_NUMBER() OVER(ORDER BY  PG.PTD_DATE ASC) as RowSlno,"
            sSql += " PG.PDC_SLNO,"
            sSql += " PG.PTD_DATE reqDate,"
            sSql += " to_char(PG.PTD_DATE,'dd/MM/yyyy hh12:mi:ss am') as PTD_DATE,"
            sSql += " to_char(PG.PTD_DATE,'dd/MM/yyyy hh12:mi:ss am') as PTD_DATETIME,"
            sSql += " PG.IP_NO,initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || IPADMISS.PTC_PTNAME) PTC_PTNAME,"
            sSql += " nvl(PG.IT_CODE,PG.EMN_CODE) IT_CODE ,PG.IT_CODE MedicineCode , "
            sSql += " nvl(MEDDESC.ITC_DESC,EXTMEDICINE.EMC_MED_DESC || DECODE (EXTMEDICINE.EMC_PACKINGSIZE, NULL, '', ' - ' || EXTMEDICINE.EMC_PACKINGSIZE)) ITC_DESC,"
            sSql += " PG.PDC_DOSAGE,"
            sSql += " PG.PDN_DOSAGE,"
            sSql += " PG.PTN_OPNKEY as OpnKey,"
            sSql += " nvl(PG.PTC_GIVEN,'N') as PTC_GIVEN,"
            sSql += " to_char(PG.PTD_GIVTIME,'dd/MM/yyyy hh:mi:ss am') as GivenTime,"
            sSql += " PG.PTC_GIVENBY,"
            sSql += " PG.DO_CODE as DoCode,"
            sSql += " BED.BDC_NO,"
            sSql += " NURSTATION.OU_CODE,"
            sSql += " PG.PDC_SOS,"
            sSql += " PG.PTC_ONCEONLY,"
            sSql += " to_char(PG.PTD_MARKEDDATE,'dd/MM/yyyy hh:mi:ss am') as MrkdDate,"
            sSql += " nvl(MEDGENCOMB.CMC_DOUBLEVERIFICATION,'N') as DblVerifReqed,"
            sSql += " nvl(PG.PTC_DOUBLEVERIFIED,'N') as DblVerifChk,"
            sSql += " PG.PTC_DOUBLEVERIFIEDUSER as DblVerifUserCode,"
            sSql += " PG.PTN_REQQTY as PtReqQty,"
            sSql += " to_char(PG.PTC_STOPPEDDATE,'dd/MM/yyyy hh:mi:ss am') as StopTime,"
            sSql += " PG.PDN_MultiDoseSlno as PDN_MultiDoseSlno,"
            sSql += " PG.PTC_SCHEDULEFROM as PTScheduleFrm,"
            ' DECODE reports the nullable test-dose flag as 'False' for null or 'N' and 'True' for
            ' any other value.
            sSql += " DECODE(NVL(PG.PTC_TESTDOSE,'N'),'N','False','True') IsTestDose,"
            sSql += " PG.PTC_TESTDOSEREMARK TestRemark,EXTMEDICINE.EMN_CODE,nvl(PG.PTC_OMIT,'N') OMIT,PG.PTC_GIVENREMARKS GIVENREMARKS,to_char(PG.PTD_OMITTIME,'dd/MM/yyyy hh:mi:ss am') as omittedTime  "
            sSql += " FROM PATDRUGIVEN PG, ipadmiss, bed, NURSTATION, MEDDESC, MEDGENCOMB ,SALUTATION, PATDRUGSCHMAST,EXTMEDICINE"
            sSql += " WHERE IPADMISS.IP_NO = PG.IP_NO"
            sSql += " AND ( PATDRUGSCHMAST.IT_CODE = PG.IT_CODE or PATDRUGSCHMAST.EMN_CODE = PG.EMN_CODE ) "
            sSql += " AND PATDRUGSCHMAST.PDC_SLNO= PG.PDC_SLNO"
            sSql += " AND PATDRUGSCHMAST.IP_NO=PG.IP_NO"
            sSql += " AND nvl(PATDRUGSCHMAST.PDC_COMPLETED,'N')='N' "
            sSql += " AND IPADMISS.SA_CODE = SALUTATION.SA_CODE "
            sSql += " AND MEDDESC.IT_CODE(+)=PG.IT_CODE "
            sSql += " AND EXTMEDICINE.EMN_CODE(+)=PG.EMN_CODE "
            sSql += " AND MEDGENCOMB.CM_CODE(+)=MEDDESC.CM_CODE "
            sSql += " AND IPADMISS.BD_CODE=BED.BD_CODE "
            sSql += " AND BED.NS_CODE=NURSTATION.NS_CODE"
            ' Only 'N' rows, the ones SaveDrugMarkForSingleEntry inserts, are returned.
            sSql += " AND PG.PTC_SCHEDULEFROM='N'"
            sSql += " AND PG.IP_NO='" + Replace(_IpNo, "'", "''") + "'"
            sSql += " AND NURSTATION.OU_CODE='" + Replace(_outLet, "'", "''") + "'"
            If ExtMedicine = "Y" Then
                sSql += " AND PG.EMN_CODE='" + ItemCode + "'"
            Else
                sSql += " AND PG.IT_CODE='" + ItemCode + "'"
            End If
            sSql += " AND PG.PDC_SLNO='" + _DrgMastSlNo + "'"
            ' Without a multi-dose serial, rows of every serial for this schedule item come back.
            If Not String.IsNullOrEmpty(_multiDoseSlno) Then
                sSql += " AND PG.PDN_MultiDoseSlno='" + _multiDoseSlno + "'"
            End If

            sSql += " ORDER BY PG.PTD_DATE ASC"
            sqlCMD.Connection = sqlConn
            sqlCMD.CommandText = sSql

            Using oreaderNurse As OleDbDataReader = sqlCMD.ExecuteReader()
                oDataTable.Load(oreaderNurse)
            End Using

            Return oDataTable

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCMD.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Function To Save Doctor and Nurse Drug given from Single Entry
    ''' </summary>
    ''' <param name="_PatDrugGivenDtoList">It keeps the value of PatDrugGivenDto List</param>
    ''' <returns>Returns True | False  - Returns true if function successfully executed othrwise false</returns>
    ''' <remarks></remarks>
    Public Function SaveDrugMarkForSingleEntry(_PatDrugGivenDtoList As List(Of PatDrugGivenDto)) As Boolean
        ' Inserts one PATDRUGIVEN row per DTO, each already marked given (PTC_GIVEN 'Y') with
        ' PTC_SCHEDULEFROM 'N', in one transaction. PTD_DATE takes PtdGivTime and PTD_MARKEDDATE
        ' takes server time. These are the rows GetPatDrugGivenNurseSingleEntry reads and
        ' MarkCount counts.
        Dim oAppSetting As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim dbTrans As OleDb.OleDbTransaction
        Dim sqlCommand As New OleDb.OleDbCommand
        Dim sSql As String
        Dim ipNo As String
        Dim pdcSlno As String
        Dim itCode As String
        Dim multiDoseSlno As String
        Try


            sqlConn.ConnectionString = oAppSetting.GetConnectionString
            sqlConn.Open()
            sqlCommand.Connection = sqlConn
            dbTrans = sqlConn.BeginTransaction()
            sqlCommand.Transaction = dbTrans
            For Each _PatDrugGivenDto As PatDrugGivenDto In _PatDrugGivenDtoList
                sSql = "INSERT INTO PATDRUGIVEN (IP_NO,PDC_SLNO,PDN_DOSAGE,PDC_DOSAGE,"
                sSql += "IT_CODE,DO_CODE,PDC_SOS,PTC_ONCEONLY,"
                sSql += "PTN_OPNKEY,PTD_DATE,PDC_DRSLNO"
                sSql += ",PGC_MHCODE,PTN_REQQTY,ptc_schedulefrom,PTC_GIVEN,PTD_GIVTIME,PTC_GIVENUSCODE,PTC_GIVENBY,PTC_DOUBLEVERIFIED"
                ' Double-verification column names and values are appended under the same 'Y'
                ' test. Changing one without the other would shift every later value against its
                ' column.
                If _PatDrugGivenDto.PtcDoubleVerified = "Y" Then
                    sSql += ",PTC_DOUBLEVERIFIEDUSER,PTD_DOUBLEVERIFIEDTIME"
                End If
                ' The VALUES list must follow the column order written above, including the
                ' optional pair.
                sSql += ",PTD_MARKEDDATE,PDN_MultiDoseSlno,PTC_TESTDOSE,PTC_TESTDOSEREMARK,EMN_CODE,PTC_GIVENREMARKS,PTC_OMIT, PTD_OMITTIME, PTC_OMITUSCODE) VALUES('" & _PatDrugGivenDto.IpNo
                sSql += "','" & _PatDrugGivenDto.PdcSlNo & "', "
                sSql += " " & _PatDrugGivenDto.PdnDosage & ",'" & _PatDrugGivenDto.PdcDosage & "','" & _PatDrugGivenDto.ItCode & "',"
                sSql += " '" & _PatDrugGivenDto.DoCode & "','" & _PatDrugGivenDto.PdcSOS & "','" & _PatDrugGivenDto.PtcOnceOnly & "',"
                ' Val makes the open key and requested quantity numeric, 0 when they are empty or
                ' not numeric.
                sSql += "" & Val(_PatDrugGivenDto.PtnOpnKey) & ","
                sSql += " to_date('" & _PatDrugGivenDto.PtdGivTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh12:mi:ss am')"
                sSql += ",'" & _PatDrugGivenDto.PdcDrSlno & "'"
                sSql += ",'" & _PatDrugGivenDto.MultiHospitalCode & "',"
                sSql += "" & Val(_PatDrugGivenDto.PtnReqQty) & ", 'N'"
                sSql += ",'Y'"
                ' An omitted dose still gets PTC_GIVEN 'Y' but a null give time. The same
                ' PtdGivTime is then stored as the omit time.
                If (_PatDrugGivenDto.sOmit = "Y") Then
                    sSql += ",null"
                Else
                    sSql += ",to_date('" & _PatDrugGivenDto.PtdGivTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh12:mi:ss am')"
                End If
                sSql += ",'" & _PatDrugGivenDto.UserCode & "'"
                sSql += ",'" & _PatDrugGivenDto.PtcGivenBy & "'"
                sSql += ",'" & _PatDrugGivenDto.PtcDoubleVerified & "'"
                If _PatDrugGivenDto.PtcDoubleVerified = "Y" Then
                    sSql += ",'" & _PatDrugGivenDto.PtcDoubleVerifiedUser & "'"
                    sSql += ",sysdate"
                End If

                ' A test dose stores 'Y' with its remark, quotes doubled. Otherwise the row gets
                ' 'N' and an empty remark.
                sSql += ",sysdate,'" & _PatDrugGivenDto.MultiDoseSlno & "',"
                If _PatDrugGivenDto.IsTestDose Then
                    sSql += "'Y','" & Replace(_PatDrugGivenDto.TestDoseRemark, "'", "''") & "'"
                Else
                    sSql += "'N',''"
                End If
                ' External code 0 becomes '' so that EMN_CODE stays empty for catalogue items.
                sSql += "," & IIf(_PatDrugGivenDto.ExternalMedicineCode = 0, "''", _PatDrugGivenDto.ExternalMedicineCode) & ""
                sSql += ",'" & Replace(_PatDrugGivenDto.GivenRemarks, "'", "''") & "'"
                If (_PatDrugGivenDto.sOmit = "Y") Then
                    ' The omitting user comes from Session 'UserCode' rather than from the DTO's
                    ' UserCode.
                    sSql += ",'" + _PatDrugGivenDto.sOmit + "',to_date('" + _PatDrugGivenDto.PtdGivTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/mm/yyyy hh12:mi:ss am'),'" & HttpContext.Current.Session("UserCode") & "' "
                Else
                    sSql += ",'" & _PatDrugGivenDto.sOmit & "',null,'' "
                End If
                sSql += ")"
                sqlCommand.CommandText = sSql
                sqlCommand.ExecuteNonQuery()
                ipNo = _PatDrugGivenDto.IpNo
                pdcSlno = _PatDrugGivenDto.PdcSlNo
                itCode = _PatDrugGivenDto.ItCode
                multiDoseSlno = _PatDrugGivenDto.MultiDoseSlno
            Next

            dbTrans.Commit()

            Return True

        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCommand.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finishes a single-entry order in one transaction. It stamps PTC_NURSEFINISHDATE on the
    ''' matching 'D' row, marks the schedule PDC_COMPLETED 'S' with a fixed reason and the session
    ''' user, and closes the prescription row in the prefixed IPMEDICINEPRESC table. Once the
    ''' schedule is 'S', GetPatDrugGivenDoctorSingleEntry no longer lists it.
    ''' </summary>
    Public Function StopDrugGiven(IpNo As String, PdcCode As String, ItemCode As String, _multiDoseSlno As String, Optional ExtMedicine As String = "N", Optional PtNo As String = "", Optional Docode As String = "", Optional ItemSlno As Integer = 0) As Boolean
        Dim oAppSetting As New AppSettings
        Dim objIPPrescriptionDAL As New IPPrescriptionDAL
        Dim sqlConn As New OleDb.OleDbConnection
        Dim sqlCommand As New OleDb.OleDbCommand
        Dim dbTrans As OleDb.OleDbTransaction = Nothing

        Try
            sClinicalUser = oAppSetting.GetClinicalUser()
            sqlConn.ConnectionString = oAppSetting.GetConnectionString
            sqlConn.Open()
            sqlCommand.Connection = sqlConn
            dbTrans = sqlConn.BeginTransaction()
            sqlCommand.Transaction = dbTrans
            Dim sSql As String
            IpNo = Replace(IpNo, "'", "''")
            PdcCode = Replace(PdcCode, "'", "''")
            ItemCode = Replace(ItemCode, "'", "''")
            sSql = "UPDATE patdrugiven SET PTC_NURSEFINISHDATE=sysdate "
            sSql += " where PDC_SLNO='" & PdcCode & "'"
            sSql += " and IP_NO='" & IpNo & "'"
            If ExtMedicine = "Y" Then
                sSql += " and EMN_CODE='" & ItemCode & "'"
            Else
                sSql += " and IT_CODE='" & ItemCode & "'"
            End If
            ' Only the 'D' row of this multi-dose serial is stamped, and the 'N' rows are left as
            ' recorded.
            sSql += " and PDN_MULTIDOSESLNO='" & _multiDoseSlno & "'"
            sSql += " and PTC_SCHEDULEFROM='D'"
            sqlCommand.CommandText = sSql
            sqlCommand.ExecuteNonQuery()

            sSql = "UPDATE PATDRUGSCHMAST"
            sSql += " SET PATDRUGSCHMAST.PDC_COMPLETED='S',"
            ' The reason text 'Finished From Nurse' is the same for the schedule and the
            ' prescription row.
            sSql += " PDD_PROCESS=sysdate,PDC_DISCONTREASON='Finished From Nurse',PDC_DISCONTUSCODE='" & HttpContext.Current.Session("UserCode") & "' "
            sSql += " WHERE PATDRUGSCHMAST.IP_NO='" + IpNo + "'"
            sSql += " AND PATDRUGSCHMAST.PDC_SLNO='" + PdcCode + "'"
            If ExtMedicine = "Y" Then
                sSql += " AND PATDRUGSCHMAST.EMN_CODE=" & ItemCode & " "
            Else
                sSql += " and PATDRUGSCHMAST.it_code='" & ItemCode & "' "
            End If
            sqlCommand.CommandText = sSql
            sqlCommand.ExecuteNonQuery()

            ' The prescription row is found by VSC_SLNO holding the admission number, plus
            ' patient, doctor, item order and medicine. PtNo, Docode and ItemSlno default to '',
            ' '' and 0, so callers must pass the real values for the row to match.
            sSql = "update " & sClinicalUser & "IPMEDICINEPRESC set imc_status='N',"
            sSql += "ADV_STATUS=1,IMD_DISCONTINUEDDATE=sysdate,IMC_DISCONTINUEDREASON='Finished From Nurse',IMC_DISCONTINUEDBY='N',IMC_DISCONTUSCODE='" & HttpContext.Current.Session("UserCode") & "' "
            sSql += " where PDC_SLNO = " & PdcCode & " And "
            sSql += " VSC_SLNO='" & IpNo & "' and PT_NO='" & PtNo & "' and "
            sSql += " DO_CODE='" & Docode & "'  and VSN_ORDER =" & ItemSlno & ""
            If ExtMedicine = "Y" Then
                sSql += " AND EMN_CODE=" & ItemCode & " "
            Else
                sSql += " and it_code='" & ItemCode & "' "
            End If

            sqlCommand.CommandText = sSql
            sqlCommand.ExecuteNonQuery()
            dbTrans.Commit()
            Return True
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If dbTrans IsNot Nothing Then dbTrans.Rollback()
            Return False
        Finally
            sqlCommand.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every consultation for the patient dated on or after the admission day that has
    ''' advice text, newest first, with the doctor's name. Only the date part of AdmitDate is used,
    ''' so the whole admission day is included.
    ''' </summary>
    Public Function GetAllOtherAdviceForPatient(ptNo As String, AdmitDate As DateTime) As DataTable
        Dim oAppSetting As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim oSqlCommand As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Try
            sClinicalUser = oAppSetting.GetClinicalUser()
            sqlConn.ConnectionString = oAppSetting.GetConnectionString
            sqlConn.Open()
            oSqlCommand.Connection = sqlConn
            sSql = " SELECT IPPATIENTCONSULT.OPN_KEY, "
            sSql += "       IPPATIENTCONSULT.PT_NO, "
            sSql += "       IPPATIENTCONSULT.DO_CODE, "
            sSql += "       DOCTOR.DOC_NAME as DocName, "
            sSql += "       to_char(IPPATIENTCONSULT.VSD_DATE,'dd/MM/yyyy') as VisDate , "
            sSql += "       IPPATIENTCONSULT.ADVICE as OtherAdvice"
            sSql += "  FROM " + sClinicalUser + "IPPATIENTCONSULT, DOCTOR "
            sSql += " WHERE (IPPATIENTCONSULT.DO_CODE = DOCTOR.DO_CODE) "
            sSql += " AND IPPATIENTCONSULT.PT_NO='" + ptNo + "' "
            sSql += " AND VSD_DATE>= to_date('" + AdmitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy')"
            sSql += " AND ADVICE IS NOT NULL "
            sSql += " ORDER BY VSD_DATE DESC "

            oSqlCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = oSqlCommand.ExecuteReader
                oDataTable.Load(reader)
            End Using


            Return oDataTable
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oSqlCommand.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Function to Check Drug Mark Hours 
    ''' </summary>
    ''' <param name="Oucode">It Keeps Outlet code</param>
    ''' <returns>Returns DateTime if function successfully executed othrewise return nothing</returns>
    ''' <remarks></remarks>
    Public Function CheckDrugmarkHrs(Oucode As String) As String
        ' Returns the outlet's drug-marking hours from NURSEPARAM as text, '0' when null and
        ' Nothing when the outlet has no row.
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim oSqlCmd As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Try
            sClinicalUser = oAppSettings.GetClinicalUser()
            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()
            oSqlCmd.Connection = sqlConn
            sSql = "SELECT nvl(NPN_DRUGMARKHRS,0) FROM NURSEPARAM WHERE OU_CODE='" + Oucode + "'"
            oSqlCmd.CommandText = sSql
            Dim iReturnVal As String = oSqlCmd.ExecuteScalar()
            Return iReturnVal
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oSqlCmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the QTY of one dosage entry as text, '0' when null. Concatenating with "" turns a
    ''' missing row into an empty string rather than Nothing.
    ''' </summary>
    Public Function GetfrequencyQty(DsCode As Integer) As String
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim oSqlCmd As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Try
            sClinicalUser = oAppSettings.GetClinicalUser()
            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()
            oSqlCmd.Connection = sqlConn
            sSql = "SELECT nvl(Qty,0) FROM " & sClinicalUser & "dosagemast WHERE DS_CODE=" & DsCode & ""
            oSqlCmd.CommandText = sSql
            Dim iReturnVal As String = oSqlCmd.ExecuteScalar() & ""
            Return iReturnVal
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oSqlCmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Function to Get Brought Drug Approval List
    ''' </summary>
    ''' <param name="DoCode">It Keeps tha value of Doctor code</param>
    ''' <returns>Returns DataTable if Function Execution Successful otherwise returns Nothing (Null)</returns>
    ''' <remarks></remarks>
    Public Function GetBroghtDrugApprovalList(DoCode As String, Optional Cmodule As String = "") As DataTable
        ' Lists patients whose brought medicines are marked for approval, with PDC_DRUGAPPROVAL
        ' and PDC_BROUGHTDRUG both 'Y'. There is one distinct row per admission, schedule day and
        ' doctor, ordered by day and then admission date.
        Dim oAppSetting As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim sqlCmd As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Try
            sClinicalUser = oAppSetting.GetClinicalUser()
            sqlConn.ConnectionString = oAppSetting.GetConnectionString()
            sqlConn.Open()
            sqlCmd.Connection = sqlConn

            sSql = " select distinct PatDrugSchMast.ip_no,patient.pt_no,to_char(PDD_DATE,'dd/MM/yyyy') ReqDate,trunc(PDD_DATE) PDD_DATE,initcap(doc_name) DoctorName,doctor.do_code,initcap(sac_alias) sal,initcap(sac_alias) || ' ' || initcap(Patient.ptc_ptname) Patname,initcap(nsc_desc) nurstation,"
            ' The age text joins the non-zero parts with their unit letters, then '/' and the sex.
            ' 45 years, 0 months, 0 days and 'M' give '45Y /M'; 0, 3 and 12 give '3M 12D /M'.
            sSql += " decode(nvl(Patient.PTN_YEARAGE,0),0,'',Patient.PTN_YEARAGE ||'Y ') || decode(nvl(Patient.PTN_MONTHAGE,0),0,'',Patient.PTN_MONTHAGE || 'M ') || "
            sSql += " decode(nvl(Patient.PTN_DAYAGE,0),0,'',Patient.PTN_DAYAGE ||'D ') ||'/'|| Patient.ptc_sex as PtAge,Patient.ptc_sex,ipadmiss.ipd_date"
            sSql += " from PatDrugSchMast,Doctor,Patient,salutation,ipadmiss,nurstation,bed where"
            sSql += " PatDrugSchMast.do_code=Doctor.do_code and ipadmiss.pt_no=Patient.pt_no"
            sSql += " AND PatDrugSchMast.ip_no=ipadmiss.ip_no and ipadmiss.bd_code=bed.bd_code"
            sSql += " and bed.ns_code=nurstation.ns_code and Patient.sa_code=salutation.sa_code"
            sSql += " and nvl(PDC_DRUGAPPROVAL,'N')='Y' and nvl(PDC_BROUGHTDRUG,'N')='Y' "
            ' DoCode filters on the admitting doctor in ipadmiss, not the scheduling doctor, and
            ' is placed inside IN ('...').
            If DoCode <> "" Then
                sSql += " and ipadmiss.do_code IN ('" & DoCode & "') "
            End If
            ' Module 'WE' shows entries already verified or rejected. Any other value shows those
            ' still pending both.
            If Cmodule = "WE" Then
                sSql += " and (nvl(PDC_Verify,'N')='Y' or  nvl(PDC_REJECT,'N')='Y') "
            Else
                sSql += " and nvl(PDC_Verify,'N')='N' and nvl(PDC_REJECT,'N')='N'"
            End If

            sSql += " order by PDD_DATE,ipadmiss.ipd_date"

            sqlCmd.CommandText = sSql

            Using oreader As OleDb.OleDbDataReader = sqlCmd.ExecuteReader
                oDataTable.Load(oreader)
            End Using

            Return oDataTable
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Function to Get Brought Drug  Medicine Details
    ''' </summary>
    ''' <param name="IP_no">It Keeps the Inpatient number</param>
    ''' <param name="Reqdate">It keeps the Request Date</param>
    ''' <param name="it_code">It Keeps the Medicine Code</param>
    ''' <returns>Returns DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetBroghtDrugMedicineDetails(IP_no As String, Optional Reqdate As Date = Nothing, Optional it_code As String = "") As DataTable

        ' Rebuilds a grid of the patient's approved brought drugs, optionally for one schedule
        ' day, as a table of string columns. The columns mirror the query's aliases plus Slno.
        ' Each row also gets its clock times from PatDrugSchDetl as a quoted list.
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim sqlCMD As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim oIpFreqTime As New DataTable
        Dim oDataTable1 As New DataTable
        Dim sSql As String = ""

        Try

            sClinicalUser = oAppSettings.GetClinicalUser()
            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()
            sqlCMD.Connection = sqlConn
            ' Several columns are constants: DbSerialNo 'NIL', ItemCancel 'I', Status 'Continue',
            ' Mark 'true', and External and OnceOnly 'false'. ItemSlno is rownum in fetch order.
            sSql = " select  PatDrugSchMast.Pdc_Slno PdcSlno,rownum ItemSlno,'NIL' DbSerialNo,'I' ItemCancel,'' ItemOrder,CMC_DESC GenericName,"
            sSql += " nvl(MEDGENCOMB.CM_CODE,EXTMEDICINE.EMC_GEN_CODE) CM_CODE,nvl(MEDGENCOMB.CM_CODE,EXTMEDICINE.EMC_GEN_CODE) GenericCode,nvl(MEDDESC.ITC_DESC,EXTMEDICINE.EMC_MED_DESC || DECODE (EXTMEDICINE.EMC_PACKINGSIZE, NULL, '', ' - ' || EXTMEDICINE.EMC_PACKINGSIZE))  MedName,"
            sSql += " nvl(PatDrugSchMast.it_code,EXTMEDICINE.EMN_CODE) MedCode,MEDDESC.ITC_CAT_TYPE MedCateg,PatDrugSchMast.PDC_STRENGTH MedStrength,"
            sSql += " PDN_DOSAGE Qty,PDC_UNCODE QtyUomCode,UOM.UNC_ALIAS QtyUom,DSC_ALIAS Dosage,PatDrugSchMast.FM_CODE DosageCode,PatDrugSchMast.ds_code DosageDSCode,"
            sSql += " '' DosageTime,dosagemast.QTY DosageQty,MR_DESC Route,PatDrugSchMast.MR_CODE RouteCode,to_char(PDD_DATE,'hh:mi AM') Time,rmc_desc Remarks,"
            sSql += " PDN_RMCODE RemarksCode,PDN_DAYS Day,PDC_PERIODTYPE PeriodType,PDN_QTY Total,'Continue' Status,'true' Mark,"
            ' Reject reads 'False' when PDC_REJECT is null and 'True' for any stored value. Verify
            ' defaults to 'N'.
            sSql += " 'false' External,'false' OnceOnly,PDC_BROUGHTDRUG BroughDrug,decode(nvl(PDC_REJECT,'False'),'False','False','True') Reject,PDC_REJECTREMARKS RejectRemarks,nvl(PDC_Verify,'N') Verify "
            sSql += " from PatDrugSchMast,meddesc,medgencomb,uom," & sClinicalUser & "remarks," & sClinicalUser & "dosagemast,medroute,EXTMEDICINE where"
            sSql += " PatDrugSchMast.it_code=meddesc.it_code(+) and PatDrugSchMast.EMN_CODE=EXTMEDICINE.EMN_CODE(+) and meddesc.cm_code=MEDGENCOMB.CM_CODE(+)"
            sSql += " AND PatDrugSchMast.PDC_UNCODE=uom.un_code(+) and PatDrugSchMast.ds_code=dosagemast.ds_Code(+)"
            sSql += " and PatDrugSchMast.MR_CODE=MEDROUTE.MR_CODE(+) and PatDrugSchMast.PDN_RMCODE=REMARKS.RM_CODE(+)"
            sSql += " and PatDrugSchMast.IP_No='" & IP_no & "' and nvl(PDC_BROUGHTDRUG,'N')='Y' and nvl(PDC_DRUGAPPROVAL,'N')='Y' "
            ' Reqdate's default Nothing is Date.MinValue, so the day filter applies only when a
            ' real date is passed. It then spans 00:00:00 to 23:59:59 of that day.
            If Reqdate <> Nothing Then
                sSql += " and PDD_DATE between to_date('" & Reqdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSql += " and to_date('" & Reqdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If


            sqlCMD.CommandText = sSql

            Using oreader As OleDb.OleDbDataReader = sqlCMD.ExecuteReader
                oDataTable.Load(oreader)
            End Using

            ' Columns are added without a type, so every value in the result is a string.
            oDataTable1.Columns.Add("Slno")
            oDataTable1.Columns.Add("ItemSlno")
            oDataTable1.Columns.Add("DbSerialNo")
            oDataTable1.Columns.Add("ItemCancel")
            oDataTable1.Columns.Add("ItemOrder")
            oDataTable1.Columns.Add("GenericName")
            oDataTable1.Columns.Add("GenericCode")
            oDataTable1.Columns.Add("MedName")
            oDataTable1.Columns.Add("MedCode")
            oDataTable1.Columns.Add("MedCateg")
            oDataTable1.Columns.Add("MedStrength")
            oDataTable1.Columns.Add("Qty")
            oDataTable1.Columns.Add("QtyUom")
            oDataTable1.Columns.Add("QtyUomCode")
            oDataTable1.Columns.Add("Dosage")
            oDataTable1.Columns.Add("DosageCode")
            oDataTable1.Columns.Add("DosageDSCode")
            oDataTable1.Columns.Add("DosageTime")
            oDataTable1.Columns.Add("DosageQty")
            oDataTable1.Columns.Add("Route")
            oDataTable1.Columns.Add("RouteCode")
            oDataTable1.Columns.Add("Time")
            oDataTable1.Columns.Add("Remarks")
            oDataTable1.Columns.Add("RemarksCode")
            oDataTable1.Columns.Add("Day")
            oDataTable1.Columns.Add("PeriodType")
            oDataTable1.Columns.Add("Total")
            oDataTable1.Columns.Add("Status")
            oDataTable1.Columns.Add("Mark")
            oDataTable1.Columns.Add("External")
            oDataTable1.Columns.Add("OnceOnly")
            oDataTable1.Columns.Add("BroughDrug")
            oDataTable1.Columns.Add("PdcSlno")
            oDataTable1.Columns.Add("Reject")
            oDataTable1.Columns.Add("RejectRemarks")
            oDataTable1.Columns.Add("Verify")
            ' Each query row is copied field by field, and Slno and ItemSlno both take the rownum
            ' value.
            For Each dr As DataRow In oDataTable.Rows
                Dim dr1 As DataRow
                Dim strfreq As String
                dr1 = oDataTable1.NewRow()
                dr1("Slno") = dr("ItemSlno")
                dr1("ItemSlno") = dr("ItemSlno")
                dr1("DbSerialNo") = dr("DbSerialNo")
                dr1("ItemCancel") = dr("ItemCancel")
                dr1("ItemOrder") = dr("ItemOrder")
                dr1("GenericName") = dr("GenericName")
                dr1("GenericCode") = dr("GenericCode")
                dr1("MedName") = dr("MedName")
                dr1("MedCode") = dr("MedCode")
                dr1("MedCateg") = dr("MedCateg")
                dr1("MedStrength") = dr("MedStrength")
                dr1("Qty") = dr("Qty")
                dr1("QtyUom") = dr("QtyUom")
                dr1("QtyUomCode") = dr("QtyUomCode")
                dr1("Dosage") = dr("Dosage")
                dr1("DosageCode") = dr("DosageCode")
                dr1("DosageDSCode") = dr("DosageDSCode")
                dr1("DosageQty") = dr("DosageQty")
                dr1("Route") = dr("Route")
                dr1("RouteCode") = dr("RouteCode")
                dr1("Time") = dr("Time")
                dr1("Remarks") = dr("Remarks")
                dr1("RemarksCode") = dr("RemarksCode")
                dr1("Day") = dr("Day")
                dr1("PeriodType") = dr("PeriodType")
                dr1("Total") = dr("Total")
                dr1("Status") = dr("Status")
                dr1("Mark") = dr("Mark")
                dr1("External") = dr("External")
                dr1("OnceOnly") = dr("OnceOnly")
                dr1("BroughDrug") = dr("BroughDrug")
                dr1("PdcSlno") = dr("PdcSlno")
                dr1("Reject") = dr("Reject")
                dr1("RejectRemarks") = dr("RejectRemarks")
                dr1("Verify") = dr("Verify")

                ' Clear and then Reset empty the scratch table of rows and columns, so each Load
                ' rebuilds it from the new reader.
                oIpFreqTime.Clear()
                oIpFreqTime.Reset()
                ' Times are matched by schedule serial and admission number and sorted by clock
                ' time.
                sSql = "select to_char(FMN_TIME,'hh:mi AM') FreqTime from PatDrugSchDetl where pdc_slno='" & dr("PdcSlno") & "' and ip_no='" & IP_no & "' order by FMN_TIME"

                sqlCMD.CommandText = sSql

                Using oreader As OleDb.OleDbDataReader = sqlCMD.ExecuteReader
                    oIpFreqTime.Load(oreader)
                End Using


                ' Times are joined as a quoted list, Chr(34) being the double quote, so 08:00 and
                ' 20:00 become ["08:00 AM","08:00 PM"]. With no times, DosageTime keeps the
                ' query's empty value.
                If oIpFreqTime.Rows.Count > 0 Then
                    strfreq = "["
                    For Each dr1_1 As DataRow In oIpFreqTime.Rows
                        If strfreq <> "[" Then
                            strfreq = strfreq & ","
                        End If
                        strfreq = strfreq & Chr(34) & dr1_1("FreqTime") & Chr(34)

                    Next
                    strfreq = strfreq & "]"
                    dr1("DosageTime") = strfreq
                Else
                    dr1("DosageTime") = dr("DosageTime")

                End If
                oDataTable1.Rows.Add(dr1)
            Next

            ' The reshaped table is returned, not the raw query result.
            Return oDataTable1
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCMD.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Function to Get Frequency Duration
    ''' </summary>
    ''' <param name="FrequencyCode">Ir Keeps the value of Dasage Mast Dscode</param>
    ''' <returns>Returns Datatable</returns>
    ''' <remarks></remarks>
    Public Function GetFrequencyDuration(FrequencyCode As Long) As DataTable
        ' Returns QTY, DURATION and DURTYPE for one dosage entry, with DURATION defaulting to 1
        ' and DURTYPE to 'D'. These are the same values InsertDrugScheduling reads inline to space
        ' doses. With no matching entry the table is empty.
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim oDataTable1 As New DataTable
        Dim sSql As String = ""

        Try

            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            sqlcmd.Connection = sqlConn
            sSql = " Select QTY,nvl(DURATION,1) DURATION,nvl(DURTYPE,'D') DURTYPE from " & sClinicalUser & "dosagemast where DS_CODE=" & FrequencyCode

            sqlcmd.CommandText = sSql

            Using oreader As OleDb.OleDbDataReader = sqlcmd.ExecuteReader
                oDataTable.Load(oreader)
            End Using

            sqlConn.Close()

            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Function to Get Refered Doctors
    ''' </summary>
    ''' <param name="ipno">It Keeps the Inpatient number</param>
    ''' <returns>Returns DataTable if Function Successfully Executed otherwise return Null</returns>
    ''' <remarks></remarks>
    Public Function GetReferredDoctors(ipno As String) As DataTable
        ' Returns the admitting doctor and each doctor with an open inpatient cross visit
        ' (CVC_IPOP 'I', not closed) for the admission. UNION ALL keeps duplicates, so a doctor
        ' who is both appears twice.
        Dim oAppSetting As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim oDataTable As New DataTable
        Dim sqlCommand As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Try
            sClinicalUser = oAppSetting.GetClinicalUser()
            sqlConn.ConnectionString = oAppSetting.GetConnectionString
            sqlConn.Open()
            sqlCommand.Connection = sqlConn
            sSql = " select ipadmiss.do_code,doc_name from ipadmiss,doctor where ipadmiss.do_code=doctor.do_code and ip_no='" + ipno + "'"
            sSql += " union all "
            sSql += " select patcrossvisit.do_code,doc_name from patcrossvisit,doctor where patcrossvisit.do_code=doctor.do_code and ip_no='" + ipno + "'"
            sSql += " and CVC_IPOP='I' and nvl(CVC_CLOSE,'N')='N'"
            sqlCommand.CommandText = sSql
            Using oreader As OleDb.OleDbDataReader = sqlCommand.ExecuteReader
                oDataTable.Load(oreader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

End Class
