' Reschedules an operating-theatre booking in one OleDb transaction. It copies the old THEATBOOK
' row and its resource rows under a newly generated serial, updates pending post-surgery requests,
' marks the old booking cancelled and rescheduled, and writes an APPLOG audit row. When the
' calendar day changes and assessments are enabled, it also clones the linked patient assessment
' and its surgery lines. All steps share one command and transaction, so any exception rolls
' everything back. A second method returns drug requests with DRC_ACCEPT 'N' for one OU code, and
' both methods log failures through AppSettings.SaveTextToFile.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core.Dao
Imports System.Data.OleDb
Partial Public Class TheaterDAL

    ''' <summary>
    ''' The function has no declared return type, so callers get a boxed Boolean: True after commit,
    ''' or False after rollback and logging. Theatre and Table become the new booking's TH_CODE and
    ''' OT_CODE, while Remarks and UsCode are stamped on the cancelled booking.
    ''' </summary>
    Public Function RescheduleAppointment(ByVal dFromDate As Date, ByVal dToDate As Date, ByVal Oldslno As String, Optional ByVal Theatre As String = "", Optional ByVal Table As String = "", Optional ByVal Remarks As String = "", Optional ByVal UsCode As String = "")
        Dim objAppSettings As New AppSettings
        Dim Connection As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim oletran As OleDb.OleDbTransaction
        Dim sSQL As String = ""
        Dim LASTID As Integer = 0
        Connection.ConnectionString = objAppSettings.GetConnectionString

        ' Open and BeginTransaction sit outside the Try, so a failure here reaches the caller as
        ' an exception instead of a False result.
        Connection.Open()
        cmd.Connection = Connection
        oletran = Connection.BeginTransaction()
        ' OleDb requires the command's Transaction to be the connection's pending transaction,
        ' otherwise every Execute call below throws.
        cmd.Transaction = oletran

        Try
            Dim No As Object


            ' The year comes from the server clock at call time, not from dFromDate, and the
            ' session HoCode is the function's second argument. The scalar result becomes the
            ' TB_SLNO of every copied row.
            sSQL = " SELECT GEN_THEATSLNO(" & System.DateTime.Now.Year & ",?) FROM DUAL"
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            ' The session value is trimmed late-bound, so a missing HoCode throws here and the
            ' Catch rolls back.
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").Trim)
            No = cmd.ExecuteScalar()


            ' INSERT ... SELECT copies the old booking field by field. The column list and the
            ' select list must stay in the same positional order when either is edited.
            sSQL = " INSERT INTO THEATBOOK (SR_CODE,"
            sSQL = sSQL & "                         SLNO,"
            sSQL = sSQL & "                         THN_HOURS,"
            sSQL = sSQL & "                         TB_SLNO,"


            sSQL = sSQL & "                         AN_CODE,"
            sSQL = sSQL & "                         IC_CODE,"
            sSQL = sSQL & "                         IP_NO,"
            sSQL = sSQL & "                         SR_SLNO,"
            sSQL = sSQL & "                         PT_NO,"

            sSQL = sSQL & "                         BKD_DATE,"
            sSQL = sSQL & "                         TH_CODE,"
            sSQL = sSQL & "                         TBC_MHCODE,"
            sSQL = sSQL & "                         TBD_DATE,"
            sSQL = sSQL & "                         TBD_ENDDATE,"
            sSQL = sSQL & "                         OT_CODE,DO_CODE,VSC_SLNOUNIQ,TH_REMARK,TBC_RESCH_TBSLNO,PAT_TYPE)"


            sSQL = sSQL & "   SELECT SR_CODE, "
            sSQL = sSQL & "          SLNO, "
            sSQL = sSQL & "          THN_HOURS, "
            sSQL = sSQL & "           ?, "

            sSQL = sSQL & "          AN_CODE,"
            sSQL = sSQL & "          IC_CODE, "
            sSQL = sSQL & "           IP_NO, "
            sSQL = sSQL & "           SR_SLNO, "
            sSQL = sSQL & "           PT_NO, "

            sSQL = sSQL & "           SYSDATE, "
            sSQL = sSQL & "           ?, "
            sSQL = sSQL & "           TBC_MHCODE, "
            ' The .NET pattern hh:mm:ss tt pairs with the Oracle mask HH12:MI:SS AM, so 14:30 is
            ' written as 02:30:00 PM and read back as 14:30.
            sSQL = sSQL & "           TO_DATE('" & (New ClassDbFunctions).GetDateString(dFromDate, "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy HH12:MI:SS AM'), "
            sSQL = sSQL & "           TO_DATE('" & (New ClassDbFunctions).GetDateString(dToDate, "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy HH12:MI:SS AM'), "
            sSQL = sSQL & "           ?, "
            sSQL = sSQL & "           DO_CODE, "
            sSQL = sSQL & "           VSC_SLNOUNIQ, "


            sSQL = sSQL & "           TH_REMARK,?,PAT_TYPE "
            sSQL = sSQL & "       FROM THEATBOOK "
            sSQL = sSQL & "    WHERE TB_SLNO=? "

            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            ' OleDb binds "?" by position only. The order must be new serial, theatre, table, old
            ' serial for TBC_RESCH_TBSLNO, then old serial for the WHERE. If() turns a Nothing
            ' theatre or table into an empty string.
            cmd.Parameters.AddWithValue("?", Convert.ToString(No))
            cmd.Parameters.AddWithValue("?", If(Theatre, ""))
            cmd.Parameters.AddWithValue("?", If(Table, ""))
            cmd.Parameters.AddWithValue("?", Oldslno)
            cmd.Parameters.AddWithValue("?", Oldslno)
            cmd.ExecuteNonQuery()


            ' Resource rows of the old booking are duplicated under the new serial, re-stamped
            ' with the session UserCode, SYSDATE and the session HoCode.
            sSQL = " INSERT INTO THEATBOOKRESOURCESDETL (TB_SLNO, "
            sSQL = sSQL & "                                    TBC_TYPE, "
            sSQL = sSQL & "                                    DO_CODE, "
            sSQL = sSQL & "                                    NR_SLNO, "
            sSQL = sSQL & "                                    EQ_CODE, "
            sSQL = sSQL & "                                    TBN_ORDER, "
            sSQL = sSQL & "                                    US_CODE, "
            sSQL = sSQL & "                                    TBN_CREATEDDATE, "
            sSQL = sSQL & "                                    MH_CODE, "
            sSQL = sSQL & "                                    TBC_RESOURCETYPE) "
            sSQL = sSQL & "   SELECT ?, "
            sSQL = sSQL & "          TBC_TYPE, "
            sSQL = sSQL & "          DO_CODE, "
            sSQL = sSQL & "          NR_SLNO, "
            sSQL = sSQL & "          EQ_CODE, "
            sSQL = sSQL & "          TBN_ORDER, "
            sSQL = sSQL & "          ?, "
            sSQL = sSQL & "          SYSDATE, "
            sSQL = sSQL & "          ?, "
            sSQL = sSQL & "          TBC_RESOURCETYPE "
            sSQL = sSQL & "     FROM THEATBOOKRESOURCESDETL "
            sSQL = sSQL & "    WHERE TB_SLNO = ? "
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", Convert.ToString(No))
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").Trim)
            cmd.Parameters.AddWithValue("?", Oldslno)
            cmd.ExecuteNonQuery()

            Dim dTempDate As Date

            ' Counts the old booking's request rows whose status is 'N' or null. NVL makes a null
            ' status count as 'N'.
            sSQL = " SELECT COUNT(*) FROM PATSURGPOSTREQ WHERE TB_SLNO=? AND NVL(PSC_REQSTATUS,'N')='N'"
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", Oldslno)
            Dim iCnt As Object = cmd.ExecuteScalar()

            ' This must run before the cancel update below, because the TB_CANCEL filter would
            ' find no row once the booking is marked 'Y'.
            sSQL = "SELECT TBD_DATE FROM THEATBOOK WHERE TB_SLNO=? AND  NVL(TB_CANCEL,'N')='N'"
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", Oldslno)
            Dim objDate As Object = cmd.ExecuteScalar()
            ' Both dates are round-tripped through minute-precision strings, so seconds are
            ' dropped before comparing. For example, 10:15:40 and 10:15:05 both become 10:15.
            Dim sOldDateString As String = (New ClassDbFunctions).GetDateString(objDate, "dd/MM/yyyy hh:mm tt")
            Dim sNewDateString As String = (New ClassDbFunctions).GetDateString(dFromDate, "dd/MM/yyyy hh:mm tt")


            Dim objFunc As New ClassDbFunctions()
            objFunc.ConvertToDate(sOldDateString, dTempDate, "dd/MM/yyyy hh:mm tt")
            Dim dTempNewDate As Date
            objFunc.ConvertToDate(sNewDateString, dTempNewDate, "dd/MM/yyyy hh:mm tt")
            Dim sFlag As String = ""

            ' A new time strictly later than the old one gives "S"; an earlier or equal time gives
            ' "R". The update touches every request row of the old booking, not only those counted
            ' as pending.
            If iCnt > 0 Then
                If dTempNewDate > dTempDate Then
                    sFlag = "S"
                Else
                    sFlag = "R"
                End If
                sSQL = "UPDATE PATSURGPOSTREQ SET PSC_REQSTATUS='" & sFlag & "' WHERE TB_SLNO=?"
                cmd.CommandText = sSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", Oldslno)
                cmd.ExecuteNonQuery()
            End If

            ' The old booking stays in the table but is flagged cancelled and rescheduled. Remarks
            ' goes in through an unnamed parameter, which still binds by position. An explicit
            ' Nothing for UsCode makes Trim throw and triggers a rollback.
            sSQL = "UPDATE THEATBOOK SET TB_CANCEL='Y',TBC_RESCHEDULE='Y',TBC_CANREMARKS=?,TBC_CANUSCODE=? WHERE TB_SLNO=?"
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            Dim param As New OleDbParameter
            param.Value = Remarks
            cmd.Parameters.Add(param)
            cmd.Parameters.AddWithValue("?", UsCode.Trim)
            cmd.Parameters.AddWithValue("?", Oldslno)
            cmd.ExecuteNonQuery()


            Dim dtthbk As New DataTable
            ' Re-reads the old booking without a cancel filter, so the row is found even though it
            ' was just cancelled. Rows(0) throws and rolls back if Oldslno matches nothing.
            sSQL = "SELECT TH_CODE,SR_CODE,OT_CODE,pat_type,ip_no,pt_no,sr_slno FROM THEATBOOK WHERE TB_SLNO=? "
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", Oldslno)
            Using dr3 As OleDb.OleDbDataReader = cmd.ExecuteReader ' Execute command
                dtthbk.Load(dr3)
            End Using

            ' The audit row dates the document with the old booking time dTempDate. It records the
            ' old theatre and OT code as the before text and the new theatre and table as the
            ' after text. For example, a before value reads " (TH-" + TH_CODE + "SR-" + OT_CODE +
            ' ")".
            sSQL = " INSERT INTO APPLOG (APC_MODULE, "
            sSQL = sSQL & "                    APD_DATE, "
            sSQL = sSQL & "                    APC_DOCNO, "
            sSQL = sSQL & "                    APD_DOCDATE, "
            sSQL = sSQL & "                    APC_TYPE, "
            sSQL = sSQL & "                    APC_BEFORE, "
            sSQL = sSQL & "                    APC_ACTION, "
            sSQL = sSQL & "                    APC_AFTER, "
            sSQL = sSQL & "                    PT_NO, "
            sSQL = sSQL & "                    US_CODE, "
            sSQL = sSQL & "                    APC_REASON, "
            sSQL = sSQL & "                    CREATED_US_CODE) "
            sSQL = sSQL & "     VALUES ('TH', "
            sSQL = sSQL & "             SYSDATE, "
            sSQL = sSQL & "             ?, "
            sSQL = sSQL & "           to_date('" & (New ClassDbFunctions).GetDateString(dTempDate, "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy hh12:mi:ss AM'), "
            sSQL = sSQL & "             'Reschedule booking', "
            sSQL = sSQL & "             ?, "
            sSQL = sSQL & "             'C', "
            sSQL = sSQL & "             ?, "
            sSQL = sSQL & "             ?, "
            sSQL = sSQL & "             ?, "
            sSQL = sSQL & "             'cancel for reschedule request', "
            sSQL = sSQL & "             ?) "


            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", Oldslno)
            ' Parameter order follows the placeholders: document number, before text, after text,
            ' patient number, session user, and then the UsCode argument as CREATED_US_CODE.
            cmd.Parameters.AddWithValue("?", " (TH-" & dtthbk.Rows(0)("TH_CODE") & "SR-" & dtthbk.Rows(0)("OT_CODE") & ")")
            cmd.Parameters.AddWithValue("?", " (TH-" & Theatre & "TB-" & Table & ")")
            cmd.Parameters.AddWithValue("?", Convert.ToString(dtthbk.Rows(0)("pt_no")))
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
            cmd.Parameters.AddWithValue("?", UsCode)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()


            Dim sdiff As Long
            ' Only calendar days are compared, and only against zero, so the sign does not matter.
            ' Moving a booking to another hour on the same day skips the assessment copy.
            sdiff = DateDiff(DateInterval.Day, dTempNewDate.Date, dTempDate.Date)


            If sdiff <> 0 Then
                If GetAssessmentEnabled() = "Y" Then


                    Dim PAN_CODE As Integer = 0

                    Dim sc_code As String = ""
                    Dim ins_slno As String = ""
                    Dim RC_CODE As String = ""
                    Dim RS_CODE As String = ""

                    sSQL = ""

                    ' The table lock is held until commit or rollback, so concurrent reschedules
                    ' read the maximum one at a time.
                    sSQL = " LOCK TABLE PATIENTASSESSMENT IN EXCLUSIVE MODE "
                    cmd.CommandText = sSQL
                    cmd.ExecuteNonQuery()

                    ' With an empty table NVL yields 0, so the first PAN_CODE is 1. The Oracle
                    ' number is converted implicitly to Integer on assignment.
                    sSQL = " SELECT NVL(MAX(PAN_CODE) ,0)+1 AS LASTID FROM PATIENTASSESSMENT "
                    cmd.CommandText = sSQL
                    PAN_CODE = cmd.ExecuteScalar()



                    Dim ip_no As Object = dtthbk.Rows(0)("ip_no")

                    ' When pat_type is "I", the scheme codes come from IPADMISS by ip_no.
                    ' Otherwise they come from a VISITKEY visit on the new booking's day. A null
                    ' pat_type takes the VISITKEY branch.
                    If Not IsDBNull(dtthbk.Rows(0)("pat_type")) AndAlso dtthbk.Rows(0)("pat_type") = "I" Then
                        Dim dtip As New DataTable
                        sSQL = "SELECT IPADMISS.RC_CODE,IPADMISS.RS_CODE,IPADMISS.SC_CODE,IPADMISS.INS_SLNO FROM IPADMISS WHERE IP_NO=?"
                        cmd.CommandText = sSQL
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", Convert.ToString(dtthbk.Rows(0)("ip_no")))
                        Using dr4 As OleDb.OleDbDataReader = cmd.ExecuteReader ' Execute command
                            dtip.Load(dr4)
                        End Using
                        ' With no admission row, all four codes keep their empty-string defaults,
                        ' and DBNull columns are also mapped to empty strings.
                        If dtip.Rows.Count > 0 And Not dtip Is Nothing Then


                            If IsDBNull(dtip.Rows(0)("SC_CODE")) Then
                                sc_code = ""
                            Else
                                sc_code = dtip.Rows(0)("SC_CODE")
                            End If
                            If IsDBNull(dtip.Rows(0)("INS_SLNO")) Then
                                ins_slno = ""
                            Else
                                ins_slno = dtip.Rows(0)("INS_SLNO")
                            End If
                            If IsDBNull(dtip.Rows(0)("RC_CODE")) Then
                                RC_CODE = ""

                            Else
                                RC_CODE = dtip.Rows(0)("RC_CODE")

                            End If
                            If IsDBNull(dtip.Rows(0)("RS_CODE")) Then
                                RS_CODE = ""

                            Else
                                RS_CODE = dtip.Rows(0)("RS_CODE")

                            End If

                        End If
                    Else

                        Dim dtvs As New DataTable
                        sSQL = "  SELECT VISITKEY.VSC_SLNO,VISITKEY.INS_SLNO,VISITKEY.SC_CODE FROM VISITKEY WHERE VISITKEY.PT_NO=? AND   "
                        ' The window runs from 00:00:00 to 23:59:59 of dFromDate using a 24-hour
                        ' mask, restricted to the session HoCode. Only the first matching visit
                        ' row is used.
                        sSQL = sSQL & " VISITKEY.VSD_DATE BETWEEN to_date('" & (New ClassDbFunctions).GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00 ','dd/MM/yyyy hh24:mi:ss') "
                        sSQL = sSQL & " and to_date('" & (New ClassDbFunctions).GetDateString(dFromDate, "dd/MM/yyyy") & " 23:59:59 ','dd/MM/yyyy hh24:mi:ss') "
                        sSQL = sSQL & " and visitkey.VSC_MHCODE = ?"
                        cmd.CommandText = sSQL
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", Convert.ToString(dtthbk.Rows(0)("pt_no")))
                        cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                        Using dr4 As OleDb.OleDbDataReader = cmd.ExecuteReader ' Execute command
                            dtvs.Load(dr4)
                        End Using
                        If dtvs.Rows.Count > 0 And Not dtvs Is Nothing Then

                            If IsDBNull(dtvs.Rows(0)("SC_CODE")) Then
                                sc_code = ""
                            Else
                                sc_code = dtvs.Rows(0)("SC_CODE")
                            End If
                            If IsDBNull(dtvs.Rows(0)("INS_SLNO")) Then
                                ins_slno = ""
                            Else
                                ins_slno = dtvs.Rows(0)("INS_SLNO")
                            End If

                        End If

                    End If


                    Dim existPAN As Object
                    ' The surgery request master is looked up by the old booking's sr_slno to find
                    ' the assessment to clone.
                    sSQL = "select pan_code from patsurreqmast where sr_slno=?"
                    cmd.CommandText = sSQL
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", Convert.ToString(dtthbk.Rows(0)("sr_slno")))
                    existPAN = cmd.ExecuteScalar()


                    ' Cloning runs only when that pan_code is not a database null.
                    If Not IsDBNull(existPAN) Then


                        ' The clone keeps the source assessment's clinical columns and INS_SLNO
                        ' but gets the new PAN_CODE, a pending flag of 'Y', the session HoCode as
                        ' mh_code, and the sc_code found above.
                        sSQL = "INSERT "
                        sSQL = sSQL & "INTO PATIENTASSESSMENT "
                        sSQL = sSQL & "  ( "
                        sSQL = sSQL & "    PT_NO, "
                        sSQL = sSQL & "    IP_NO, "
                        sSQL = sSQL & "    PAN_CODE, "
                        sSQL = sSQL & "    PAD_ADDDATE, "
                        sSQL = sSQL & "    PAC_DOCODE, "
                        sSQL = sSQL & "    PAC_ASSREASONCODE, "
                        sSQL = sSQL & "    PAC_ADMREASONCODE, "
                        sSQL = sSQL & "    PAC_ASSESSMENTPENDING, "
                        sSQL = sSQL & "    PAC_ROOMCATCODE, "
                        sSQL = sSQL & "    mh_code, "
                        sSQL = sSQL & "    SC_CODE, "
                        sSQL = sSQL & "    PAD_ASMTDATE, "
                        sSQL = sSQL & "    INS_SLNO "
                        sSQL = sSQL & "  ) "
                        sSQL = sSQL & "SELECT PT_NO, "
                        sSQL = sSQL & "  IP_NO, "
                        sSQL = sSQL & "  " & PAN_CODE & ", "
                        sSQL = sSQL & "  PAD_ADDDATE, "
                        sSQL = sSQL & "  PAC_DOCODE, "
                        sSQL = sSQL & "  PAC_ASSREASONCODE, "
                        sSQL = sSQL & "  PAC_ADMREASONCODE, "
                        sSQL = sSQL & "  'Y', "
                        sSQL = sSQL & "  PAC_ROOMCATCODE, "

                        sSQL = sSQL & "   ?, "
                        sSQL = sSQL & "  ?, "

                        ' InvariantCulture keeps "/" as a literal separator whatever the thread
                        ' culture, so the string always matches the dd/MM/yyyy mask. The
                        ' assessment date is the new booking day at midnight.
                        sSQL = sSQL & "   to_date('" + dTempNewDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'), "
                        sSQL = sSQL & "  INS_SLNO "
                        sSQL = sSQL & "FROM PATIENTASSESSMENT "
                        sSQL = sSQL & "WHERE PAN_CODE=?"

                        cmd.CommandText = sSQL
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                        cmd.Parameters.AddWithValue("?", sc_code.Trim)
                        cmd.Parameters.AddWithValue("?", Convert.ToString(existPAN))
                        cmd.ExecuteNonQuery()

                        Dim dtass As New DataTable
                        ' The old assessment's surgery lines are loaded fully into a DataTable
                        ' first, because the reader must be closed before the same command can run
                        ' the inserts.
                        sSQL = "select * from ASS_SURGERY where PAN_CODE=?"

                        cmd.CommandText = sSQL
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", Convert.ToString(existPAN))
                        Using dr2 As OleDb.OleDbDataReader = cmd.ExecuteReader ' Execute command
                            dtass.Load(dr2)
                        End Using

                        Dim AS_SLNO As Object
                        ' The next AS_SLNO is read once and then incremented in memory per row.
                        ' For example, with a current maximum of 40, three copied lines get 41, 42
                        ' and 43.
                        sSQL = " SELECT NVL(MAX(AS_SLNO) ,0)+1 AS LASTID FROM ASS_SURGERY "
                        cmd.CommandText = sSQL
                        cmd.Parameters.Clear()
                        AS_SLNO = cmd.ExecuteScalar()
                        For Each drass In dtass.Rows
                            sSQL = " INSERT INTO ASS_SURGERY (AS_SLNO, "
                            sSQL = sSQL & " PAN_CODE, "
                            sSQL = sSQL & " AS_EXPTDATE, "
                            sSQL = sSQL & " SR_CODE, "
                            sSQL = sSQL & " ANATHESIATYPE, "
                            sSQL = sSQL & " RC_CODE,DO_CODE) "
                            sSQL = sSQL & " VALUES  (" & AS_SLNO & " "
                            sSQL = sSQL & " ," & PAN_CODE & " "
                            ' Each copied line gets the new booking day as its expected date. Its
                            ' other values come from the old line, with DBNull becoming an empty
                            ' string through Convert.ToString.
                            sSQL = sSQL & " , to_date('" + dTempNewDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy') "
                            sSQL = sSQL & " , ? "
                            sSQL = sSQL & " , ?"
                            sSQL = sSQL & " ,?,?) "

                            cmd.CommandText = sSQL
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("?", Convert.ToString(drass("SR_CODE")))
                            cmd.Parameters.AddWithValue("?", Convert.ToString(drass("ANATHESIATYPE")))
                            cmd.Parameters.AddWithValue("?", Convert.ToString(drass("RC_CODE")))
                            cmd.Parameters.AddWithValue("?", Convert.ToString(drass("DO_CODE")))
                            cmd.ExecuteNonQuery()
                            AS_SLNO = AS_SLNO + 1
                        Next

                        ' The request master is re-pointed to the cloned assessment and its
                        ' SRC_ASSESSTATUS is set to 'P'.
                        sSQL = " UPDATE " &
                          " PATSURREQMAST SET PATSURREQMAST.PAN_CODE=" & PAN_CODE &
                          ",SRC_ASSESSTATUS='P' " &
                          " WHERE SR_SLNO=? "
                        cmd.CommandText = sSQL
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", Convert.ToString(dtthbk.Rows(0)("sr_slno")))
                        cmd.ExecuteNonQuery()

                    End If
                End If
            End If

            ' Nothing written above is permanent until this commit. Returning from inside the Try
            ' still runs the Finally block.
            oletran.Commit()
            Return True

        Catch Ex As Exception
            ' Every step above is undone together. The log text includes the current request's
            ' RawUrl, so this assumes an active HttpContext.
            oletran.Rollback()
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + Ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return False

        Finally
            ' The Finally block closes and disposes the connection and command on both the success
            ' and the failure path.
            Connection.Close()
            cmd.Dispose()
            Connection.Dispose()

        End Try
    End Function


    ''' <summary>
    ''' Returns pharmacy bills whose drug request has DRC_ACCEPT 'N' and whose bill is not
    ''' cancelled, for the given OU code. On any exception it logs the error and returns Nothing
    ''' instead of an empty table.
    ''' </summary>
    Public Function GetMedicineAcceptanceMaster(ByVal ouCode As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""

        Try
            con.ConnectionString = objAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con

            sSql = " SELECT PBILLMAST.BMC_SLNO, "
            sSql = sSql & "        PATDRGREQMST.DRD_DATE,  "
            sSql = sSql & "        PATDRGREQMST.PH_CODE,  "
            ' The correlated subquery yields the pharmacy name only when that pharmacy's
            ' PHC_STATUS is 'Y', and null otherwise. Callers read it under the column alias
            ' Pharmecy exactly as spelled.
            sSql = sSql & " (SELECT    PHC_NAME                 FROM PHARMACY             WHERE PHC_STATUS = 'Y' and PHARMACY.PH_CODE= PATDRGREQMST.PH_CODE) Pharmecy,"


            sSql = sSql & "        PATDRGREQMST.DRC_ACCEPT,  "
            sSql = sSql & "        PATDRGREQMST.DRC_ACCUSCODE, "
            sSql = sSql & "        PATDRGREQMST.DRD_ACCEPTDATE, "
            sSql = sSql & "        PATDRGREQMST.DR_SLNO, "
            sSql = sSql & "        PBILLMAST.BM_NO,    "
            sSql = sSql & "      PBILLMAST.BMD_DATE,    "
            sSql = sSql & "      PBILLMAST.PT_NO, "

            ' Dots are stripped from the salutation alias before ". " is appended, so an alias of
            ' "Mr." or "Mr" both give "Mr. " followed by the bill's patient name.
            sSql = sSql & "      (REPLACE(SALUTATION.SAC_ALIAS,'.','') || '. '|| PBILLMAST.HOC_PTNAME)HOC_PTNAME "


            ' The comma joins are inner joins, so a bill whose SA_CODE has no SALUTATION row, or
            ' that has no drug request, is left out.
            sSql = sSql & "    FROM PBILLMAST,PATDRGREQMST,SALUTATION "
            sSql = sSql & "WHERE PATDRGREQMST.BMC_SLNO = PBILLMAST.BMC_SLNO AND SALUTATION.SA_CODE=PBILLMAST.SA_CODE AND  "
            sSql = sSql & "        PATDRGREQMST.DRC_ACCEPT = 'N' AND "
            sSql = sSql & "        PATDRGREQMST.OU_CODE = ? and  "
            sSql = sSql & "        PBILLMAST.BMC_cancel = 'N' "
            cmd.CommandText = sSql
            ' A Nothing ouCode makes Trim throw, which the Catch turns into a Nothing result.
            cmd.Parameters.AddWithValue("?", ouCode.Trim)

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader ' Execute command
                dt.Load(dr)
            End Using
            ' The connection is closed here and again in Finally; calling Close on an already
            ' closed OleDbConnection does nothing.
            con.Close()

            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            con.Close()
            cmd.Dispose()
            con.Dispose()
            objAppSettings = Nothing
        End Try
    End Function


End Class
