' Records doctor view, inform and denial remarks on lab and radiology results, and reads
' investigation lists, tabular lab results and nurse procedures, over an OleDb connection string
' taken from AppSettings. Each method opens its own connection and builds SQL with positional "?"
' placeholders, so parameters must be added in the same order as their placeholders appear in the
' final text. The two Save methods do all their updates in one transaction, commit, and only then
' may send an SMS; on error they roll back, log through SaveTextToFile and rethrow a wrapped
' exception. The read methods log and return Nothing on failure instead of throwing.
Imports System.Data.Odbc
Imports Cylaza.Sysatro.CAS.CoreObjects.Repositories
Imports System.Configuration
Partial Public Class InvestigationDAL


    ''' <summary>
    ''' Works in one of two modes chosen by bDenial: denial mode updates patprocdreqdet by prSlno
    ''' and PdCode and then sets the request master's cancel flag, while the other mode writes view
    ''' and inform remarks on one testResult row. Returns True when the transaction commits; every
    ''' failure is rethrown, so the function never returns False through its own code.
    ''' </summary>
    Public Function SaveLabRemarks(ByVal BillSerial As String, ByVal BmcCount As String,
                              ByVal PdCode As String, ByVal PdCodeSub As String,
                               Optional ByVal bView As Boolean = False,
                               Optional ByVal ViewRemarks As String = "",
                               Optional ByVal bInform As Boolean = False,
                               Optional ByVal InformRemarks As String = "",
                               Optional ByVal ViewedDoCode As String = "",
                               Optional ByVal bDenial As Boolean = False,
                               Optional ByVal bDenialChk As Boolean = False,
                               Optional ByVal DenialRemarks As String = "",
                               Optional ByVal prSlno As String = "",
                               Optional ByVal BSendSms As Boolean = False) As Boolean
        ' Function to save doctor remarks...
        'creating object of the COnfigurationSettings class
        Dim oConfig As New AppSettings
        Dim oconnection As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim otran As OleDb.OleDbTransaction
        Dim sQuery As String
        Dim iAns As Integer
        Dim cFunc As New ClassDbFunctions
        Dim sViewed As String
        sQuery = ""
        iAns = 0
        sViewed = ""
        Dim bRet, bViewSms As Boolean
        bViewSms = False
        Try
            sClinicalUser = oConfig.GetClinicalUser
            oconnection.ConnectionString = oConfig.GetConnectionString

            oconnection.Open()
            cmd.Connection = oconnection
            otran = oconnection.BeginTransaction
            cmd.Transaction = otran
            ' In denial mode only prSlno, PdCode, DenialRemarks and bDenialChk are used. A checked
            ' denial marks the row PAC_MARK='Y', PAC_DENAIL='Y'; an unchecked one resets the mark,
            ' but only on rows that currently have PAC_DENAIL='Y'.
            If bDenial Then
                sQuery = " Update patprocdreqdet set "
                If bDenialChk Then
                    sQuery = sQuery & " PAC_DENAILREM=?,PAC_MARK='Y',PAC_DENAIL='Y' WHERE "
                Else
                    sQuery = sQuery & " PAC_DENAILREM=?,PAC_MARK='N',PAC_DENAIL='' WHERE PAC_DENAIL='Y' AND "
                End If
                ' DenialRemarks is added before the key parameters because its placeholder comes
                ' first in the text and OleDb binds "?" by position.
                cmd.Parameters.AddWithValue("?", DenialRemarks)
                sQuery = sQuery & " Pr_Slno=? "
                cmd.Parameters.AddWithValue("?", If(prSlno, ""))
                sQuery = sQuery & " AND pd_code=? "
                cmd.Parameters.AddWithValue("?", If(PdCode, ""))
                cmd.CommandText = sQuery
                iAns = cmd.ExecuteNonQuery()

                cmd.Parameters.Clear()
                ' Counts the request's detail rows still unmarked, with Nvl treating a null mark
                ' as 'N'. For example, with three detail rows all now marked 'Y' the count is 0
                ' and the master gets PRC_CANCEL='C'; if one is still 'N', PRC_CANCEL is cleared
                ' to ''.
                sQuery = "Select Count(Pr_Slno) qty from patprocdreqdet where Pr_Slno=? and Nvl(pac_mark,'N')='N'"
                cmd.Parameters.AddWithValue("?", If(prSlno, ""))
                cmd.CommandText = sQuery
                ' Runs on the same transaction, so the count already reflects the update just made
                ' above.
                Dim iCount As Long = cmd.ExecuteScalar
                cmd.Parameters.Clear()
                If iCount = 0 Then
                    sQuery = "Update patprocdreqmst set PRC_CANCEL='C' where Pr_Slno=?"
                Else
                    sQuery = "Update patprocdreqmst set PRC_CANCEL='' where Pr_Slno=?"
                End If
                cmd.Parameters.AddWithValue("?", If(prSlno, ""))
                cmd.CommandText = sQuery
                iAns = cmd.ExecuteNonQuery()
            Else


                ' Reads the existing doctor-view timestamp as text. An empty value means the
                ' result was never viewed, and only in that case does the update below stamp a new
                ' view date, so an earlier view keeps its original date and remarks.
                sQuery = "Select to_char(TSD_DOCTORVIEWDATE,'dd/MM/yyyy hh:mm:ss AM') TSD_DOCTORVIEWDATE From Testresult "
                sQuery = sQuery & " where bmc_slno=? "
                cmd.Parameters.AddWithValue("?", If(BillSerial, ""))
                ' The optional BmcCount and PdCodeSub filters are added only when they are
                ' non-empty, and each parameter is added alongside its placeholder. Len of Nothing
                ' is 0 in VB, so Nothing also skips the filter.
                If Len(BmcCount) > 0 Then
                    sQuery = sQuery & " AND BMC_CNT=? "
                    cmd.Parameters.AddWithValue("?", BmcCount)
                End If
                sQuery = sQuery & " AND pd_code=? "
                cmd.Parameters.AddWithValue("?", If(PdCode, ""))
                If Len(PdCodeSub) > 0 Then
                    sQuery = sQuery & " AND tsc_pdcodesub=? "
                    cmd.Parameters.AddWithValue("?", PdCodeSub)
                End If
                cmd.CommandText = sQuery
                ' A DBNull view date is turned into an empty string, which the SET logic below
                ' treats as not yet viewed.
                sViewed = IIf(IsDBNull(cmd.ExecuteScalar), "", cmd.ExecuteScalar)

                ' Parameters are cleared because the update re-adds its SET values first and then
                ' repeats the same WHERE keys, in placeholder order.
                cmd.Parameters.Clear()
                sQuery = " Update testResult set "

                ' With bView, the remarks, the 'Y' flag and sysdate are written only on the first
                ' view. Without bView, the flag is reset to 'N' and the remarks are overwritten on
                ' every call.
                If bView Then
                    If sViewed = String.Empty Then
                        sQuery = sQuery & " TDC_DOCTORVIEWREM=?,TDC_DOCTORVIEW='Y',TSD_DOCTORVIEWDATE = sysdate "
                        cmd.Parameters.AddWithValue("?", ViewRemarks)
                    End If
                Else
                    sQuery = sQuery & " TDC_DOCTORVIEWREM=?,TDC_DOCTORVIEW='N' "
                    cmd.Parameters.AddWithValue("?", ViewRemarks)
                End If

                ' The comma depends on whether a view fragment was written. If bView is set and
                ' the result was already viewed, nothing precedes this fragment, so no comma is
                ' added. If bView is false, the 'N' fragment is always present. For example,
                ' bView=False and bInform=True gives "set TDC_DOCTORVIEWREM=?,TDC_DOCTORVIEW='N' ,
                ' TSC_RSLTINFORMEDPATIENTREM=?,..." bound to ViewRemarks and then InformRemarks.
                If bInform Then
                    ' The informed flag becomes 'Y' with a date only together with bView. bInform
                    ' without bView stores the remarks with flag 'N' and no date.
                    If bView Then
                        If sViewed = String.Empty Then
                            sQuery &= ","
                        End If
                        sQuery = sQuery & " TSC_RSLTINFORMEDPATIENTREM=?,TSC_RSLTINFORMEDPATIENT='Y',TSD_RSLTINFORMEDPATIENTDATE = sysdate "
                        cmd.Parameters.AddWithValue("?", InformRemarks)
                    Else
                        sQuery &= ","
                        sQuery = sQuery & " TSC_RSLTINFORMEDPATIENTREM=?,TSC_RSLTINFORMEDPATIENT='N' "
                        cmd.Parameters.AddWithValue("?", InformRemarks)
                    End If
                End If

                ' The viewing doctor code is written when a view or inform is requested and a code
                ' is given. A text ending in "set " means no column has been appended yet, which
                ' happens when bView hits an already-viewed row and bInform is false, so no
                ' leading comma may be used.
                If (bView Or bInform) AndAlso Not String.IsNullOrEmpty(ViewedDoCode) Then
                    If Microsoft.VisualBasic.Right(sQuery, 4) = "set " Then
                        sQuery = sQuery & " tsc_Vieweddocode=? "
                    Else
                        sQuery = sQuery & ",tsc_Vieweddocode=? "
                    End If
                    cmd.Parameters.AddWithValue("?", ViewedDoCode)
                End If

                ' The WHERE keys repeat the filters of the select above, so the update touches the
                ' same row that was checked for a prior view.
                sQuery = sQuery & " where bmc_slno=? "
                cmd.Parameters.AddWithValue("?", If(BillSerial, ""))
                If Len(BmcCount) > 0 Then
                    sQuery = sQuery & " AND BMC_CNT=? "
                    cmd.Parameters.AddWithValue("?", BmcCount)
                End If
                sQuery = sQuery & " AND pd_code=? "
                cmd.Parameters.AddWithValue("?", If(PdCode, ""))
                If Len(PdCodeSub) > 0 Then
                    sQuery = sQuery & " AND tsc_pdcodesub=? "
                    cmd.Parameters.AddWithValue("?", PdCodeSub)
                End If
                cmd.CommandText = sQuery
                iAns = cmd.ExecuteNonQuery()
            End If

            ' The commit comes before the SMS, so a message is sent only for stored remarks. The
            ' SMS result goes into bViewSms and does not change the return value.
            otran.Commit()
            oconnection.Close()
            If bView And BSendSms Then
                bViewSms = SendSMSWhenDoctorMarkedtheLabresultsAsViewed(BillSerial, "", BmcCount, PdCode, PdCodeSub)
            End If
            bRet = True
        Catch ex As Exception
            ' otran is Nothing if the failure happened before BeginTransaction, for example when
            ' Open fails; otherwise the rollback undoes any partial updates.
            If otran IsNot Nothing Then otran.Rollback()
            ' The log text includes the current HTTP request's RawUrl, so this method expects to
            ' run inside a web request.
            oConfig.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            'handle exception here

            If ex.Message.Contains("PR_TESTRESULT") Then
                ' An error whose message names PR_TESTRESULT is reported as a primary-key
                ' violation; any other error gets the generic message. In both cases the original
                ' exception is kept as InnerException.
                Throw New Exception("Primary Key Violation Found.", ex)
            Else
                Throw New Exception("Failed to Save DoctorRemarks ", ex)
            End If

        Finally
            cmd.Dispose()
            oconnection.Dispose()
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Uses the same denial path as SaveLabRemarks, apart from the count query. Otherwise it
    ''' updates one scanresult row by ScanNo and does not check for an earlier view, so every call
    ''' with bView rewrites the view remarks and flag. When bView is false, the view columns are
    ''' left unchanged.
    ''' </summary>
    Public Function SaveRadiologyRemarks(ByVal ScanNo As Integer, Optional ByVal bView As Boolean = False,
                               Optional ByVal ViewRemarks As String = "",
                               Optional ByVal bInform As Boolean = False,
                               Optional ByVal InformRemarks As String = "",
                               Optional ByVal ViewedDoCode As String = "",
                               Optional ByVal bDenial As Boolean = False,
                               Optional ByVal bDenialchk As Boolean = False,
                               Optional ByVal DenialRemarks As String = "",
                               Optional ByVal prSlno As String = "",
                               Optional ByVal PdCode As String = "",
                               Optional ByVal BillSerial As String = "",
                               Optional ByVal BSendSms As Boolean = False) As Boolean
        ' Function to save doctor remarks of Radiology...
        'creating object of the COnfigurationSettings class
        Dim oConfig As New AppSettings
        Dim oconnection As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim otran As OleDb.OleDbTransaction
        Dim sQuery As String
        Dim iAns As Integer
        Dim cFunc As New ClassDbFunctions
        sQuery = ""
        iAns = 0
        Dim bRet, bViewSms As Boolean
        bViewSms = False
        Try
            sClinicalUser = oConfig.GetClinicalUser()
            oconnection.ConnectionString = oConfig.GetConnectionString
            oconnection.Open()
            cmd.Connection = oconnection
            otran = oconnection.BeginTransaction
            cmd.Transaction = otran
            If bDenial Then
                sQuery = " Update patprocdreqdet set   "
                If bDenialchk Then
                    sQuery &= " PAC_DENAILREM=?,PAC_MARK='Y',PAC_DENAIL='Y' WHERE "
                Else
                    sQuery = sQuery & " PAC_DENAILREM=?,PAC_MARK='N',PAC_DENAIL='' WHERE PAC_DENAIL='Y' AND "
                End If
                cmd.Parameters.AddWithValue("?", DenialRemarks)
                sQuery = sQuery & " Pr_Slno=? "
                cmd.Parameters.AddWithValue("?", If(prSlno, ""))
                sQuery = sQuery & " AND pd_code=? "
                cmd.Parameters.AddWithValue("?", If(PdCode, ""))
                cmd.CommandText = sQuery
                iAns = cmd.ExecuteNonQuery()

                cmd.Parameters.Clear()
                ' Counts detail rows that are still unmarked or have a null BMC_SLNO, both mapped
                ' to 'N' by Nvl. A count of zero, meaning every row is marked and linked, sets
                ' PRC_CANCEL='C'; any other count clears it.
                sQuery = "Select Count(*) qty from patprocdreqdet where Pr_Slno=? and (Nvl(pac_mark,'N')='N' or Nvl(BMC_SLNO,'N')='N')"
                cmd.Parameters.AddWithValue("?", If(prSlno, ""))
                cmd.CommandText = sQuery
                ' The count is held in a String, and the comparison with 0 below relies on VB's
                ' implicit numeric conversion.
                Dim iCount As String = cmd.ExecuteScalar
                cmd.Parameters.Clear()
                If iCount = 0 Then
                    sQuery = "Update patprocdreqmst set PRC_CANCEL='C' where Pr_Slno=?"
                Else
                    sQuery = "Update patprocdreqmst set PRC_CANCEL='' where Pr_Slno=?"
                End If
                cmd.Parameters.AddWithValue("?", If(prSlno, ""))
                cmd.CommandText = sQuery
                iAns = cmd.ExecuteNonQuery()
            Else
                ' SET fragments are added only for the flags that are set, with a comma only when
                ' both view and inform are present.
                sQuery = " Update scanresult set   "
                If bView Then
                    sQuery = sQuery & " SCAN_DOCTORVIEWREM =?,SCAN_DOCTORVIEW='Y' "
                    cmd.Parameters.AddWithValue("?", ViewRemarks)
                End If
                If bInform Then
                    If bView Then
                        sQuery &= ","
                    End If
                    sQuery = sQuery & " SCAN_RSLTINFORMEDPATIENTREM=?,SCAN_RSLTINFORMEDPATIENT='Y' "
                    cmd.Parameters.AddWithValue("?", InformRemarks)
                End If
                If (bView Or bInform) AndAlso Not String.IsNullOrEmpty(ViewedDoCode) Then
                    ' This runs only when bView or bInform added a fragment, so the leading comma
                    ' always follows an existing column.
                    sQuery = sQuery & ",SRC_VIEWEDDOCODE=?"
                    cmd.Parameters.AddWithValue("?", ViewedDoCode)
                End If

                ' ScanNo is an Integer written into the SQL text, so it adds no parameter after
                ' the bound SET values.
                sQuery = sQuery & " where SCAN_NO=" & ScanNo & " "
                cmd.CommandText = sQuery
                iAns = cmd.ExecuteNonQuery()
            End If
            otran.Commit()
            oconnection.Close()
            If bView And BSendSms Then
                ' For radiology, ScanNo is passed in the second argument and the lab keys are
                ' passed as empty strings.
                bViewSms = SendSMSWhenDoctorMarkedtheLabresultsAsViewed(BillSerial, ScanNo, "", "", "")
            End If
            bRet = True
        Catch ex As Exception
            If otran IsNot Nothing Then otran.Rollback()
            oConfig.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            'handle exception here
            If ex.Message.Contains("CK_SCANRESULT_OUCODE") Then
                ' An error whose message names CK_SCANRESULT_OUCODE is given the primary-key
                ' message; every other error is wrapped generically.
                Throw New Exception("Primary Key Violation Found.", ex)
            Else
                Throw New Exception("Failed to Save Investigation.", ex)
            End If

        Finally
            cmd.Dispose()
            oconnection.Dispose()
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Returns up to 100 active procedures for the session's HoCode whose description contains the
    ''' filter text, each with a RATE for the given room. On error it returns Nothing.
    ''' </summary>
    Public Function GetInvestigation(Optional ByVal sFilterConditions As String = "", Optional ByVal sRoomCode As String = "") As DataTable

        Dim oConfig As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oConn As New OleDb.OleDbConnection
        Dim dtTemp As New DataTable
        Dim sSql As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            sSql = "   SELECT PRODESCRIPTION.PD_CODE, "
            sSql &= "         PRODESCRIPTION.PDC_DESC, "
            sSql &= "         PRODESCRIPTION.PDC_ALIAS, "
            ' DECODE returns the base PDN_RATE when the room's PDN_AMOUNT is 0, and 0 otherwise,
            ' including when the amount is null. For example, a room amount of 0 with base rate
            ' 200 gives RATE 200, while a room amount of 50 gives RATE 0.
            sSql &= "         DECODE ( "
            sSql &= "            (SELECT PDN_AMOUNT "
            sSql &= "               FROM PRDESCDETL "
            sSql &= "              WHERE PD_CODE = PRODESCRIPTION.PD_CODE "
            sSql &= "                    AND PRDESCDETL.RC_CODE = ?), "
            oCmd.Parameters.AddWithValue("?", If(sRoomCode, ""))
            sSql &= "            0, PRODESCRIPTION.PDN_RATE, "
            sSql &= "            0) "
            sSql &= "            RATE "
            sSql &= "    FROM VW_PRODESCRIPTION PRODESCRIPTION, PRDESCDETL "
            ' The (+) outer join is followed by an RC_CODE filter on PRDESCDETL, so only
            ' procedures that have a PRDESCDETL row for the given room are returned.
            sSql &= "   WHERE     PRODESCRIPTION.PD_CODE = PRDESCDETL.PD_CODE(+) "
            sSql &= "         AND PRODESCRIPTION.PDC_STATUS = 'Y' "
            sSql &= "         AND PRDESCDETL.RC_CODE = ? "
            oCmd.Parameters.AddWithValue("?", If(sRoomCode, ""))
            sSql &= "         AND PRODESCRIPTION.MH_CODE = ? "
            ' HoCode comes from the ASP.NET session; a missing session value is bound as an empty
            ' string.
            oCmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), ""))
            sSql &= "         AND UPPER (PRODESCRIPTION.PDC_DESC) LIKE '%' || ? || '%' "
            ' The filter is uppercased to match UPPER(PDC_DESC), which makes the search
            ' case-insensitive. An empty filter produces '%%' and matches every description.
            oCmd.Parameters.AddWithValue("?", sFilterConditions.ToUpper())
            sSql &= "ORDER BY PDC_DESC "
            ' The query is wrapped so that ROWNUM is applied after ORDER BY, giving the first 100
            ' rows by description rather than 100 arbitrary ones.
            sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM < 101"
            oCmd.CommandText = sSql
            Using oReader As OleDb.OleDbDataReader = oCmd.ExecuteReader()
                dtTemp.Load(oReader)
            End Using
            oConn.Close()
            Return dtTemp
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a patient's entered and checked lab results, newest collection first. Each row
    ''' carries the sub-test and parent-test names, normal range, panic limits and the name of the
    ''' viewing doctor. ToDate is only read here.
    ''' </summary>
    Public Function LoadTabularLabResult(ByVal _Ptno As String, ByVal FromDate As Date, ByRef ToDate As Date, Optional ByVal StrPdcode As String = "", Optional ByVal DrWise As String = "N", Optional ByVal docode As String = "") As DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oConn As New OleDb.OleDbConnection
        Dim ClsFun As New ClassDbFunctions
        Dim dttemp As New DataTable
        Dim sSql As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            ' PRODESCRIPTION is joined twice: once on tsc_pdcodesub for the sub-test (ALIAS_NAME),
            ' and once as c on PD_CODE for the parent test, so pdc_desc reads "sub - [parent ]".
            ' The order columns map a null or zero order to 9999, which puts unordered tests last.
            sSql = "select * from (select  tsc_pdcodesub,bmd_coll,PRODESCRIPTION.PDC_DESC ALIAS_NAME, TO_CHAR (PRODESCRIPTION.PDC_DESC  || ' - [' || c.pdc_desc || ' ]') pdc_desc,TESTRESULT.PD_CODE, TESTRESULT.TSC_UNITS ,NVL(TESTRESULT.TSC_RESULT,TSN_RESULT)  Result,PRODESCRIPTION.PDC_REPTYPE,TESTRESULT.TSC_RESULT,TSN_RESULT, TSN_FROM_NORM,TSN_TO_NORM,TSC_NORMAL, TRUNC (TESTRESULT.BMD_COLL) BMD_ResultDateOnly, TESTRESULT.BMD_COLL BMD_ResultDate,to_char(tsn_from_norm||' - '||tsn_to_norm) Normal, to_char(bmd_coll,'yyyy') Bmd_Year,TESTRESULT.panic_from,TESTRESULT.panic_to,PRODESCRIPTION.PDC_DESC || ' - [' ||  TO_CHAR (TESTRESULT.bmd_coll,'dd/mm/yyyy hh:mi:ss am') || ' ]'  pdc_descTime, decode(nvl(c.pdn_order,0),0,9999,c.pdn_order) as ProOrder ,decode(nvl(PRODESCRIPTION.PDN_DRORDER ,0),0,9999,PRODESCRIPTION.PDN_DRORDER ) as ProDrOrder, TESTRESULT.BMC_SLNO,TESTRESULT.BMC_CNT,  testresult.tdc_doctorview,testresult.tsc_Vieweddocode,initcap(doctor.doc_name) doc_name  From  TESTRESULT,PRODESCRIPTION,PRODESCRIPTION C,doctor  "
            ' When DrWise is "Y", results are limited to the sub-tests listed in drlabresult for
            ' docode. Its parameter is added before the patient number because its placeholder
            ' comes first in the text.
            If DrWise = "Y" Then
                sSql &= ",drlabresult "
            End If

            sSql &= " Where tsc_entered = 'Y' AND tsc_checked = 'Y' and TESTRESULT.tsc_pdcodesub = PRODESCRIPTION.PD_CODE AND TESTRESULT.PD_CODE = c.PD_CODE "

            If DrWise = "Y" Then
                sSql = sSql & "AND PRODESCRIPTION.PD_CODE =drlabresult.PD_CODE And drlabresult.do_code=?"
                oCmd.Parameters.AddWithValue("?", If(docode, ""))
            End If

            ' A FromDate of Nothing (DateTime.MinValue) skips the date filter. Otherwise both
            ' dates are written in as invariant dd/MM/yyyy text and the range runs from 00:00:00
            ' on FromDate to 23:59:59 on ToDate, so whole days are included.
            If FromDate <> Nothing Then
                sSql = sSql & " and  TESTRESULT.bmd_coll between  to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            End If
            ' The doctor table is outer-joined, so results with no viewing doctor are still
            ' returned, with a null doc_name.
            sSql = sSql & " and TESTRESULT.pT_NO=? and testresult.TSC_PDCODESUB=TSC_PDCODESUB and  testresult.tsc_Vieweddocode=doctor.do_code(+)"
            oCmd.Parameters.AddWithValue("?", If(_Ptno, ""))

            ' StrPdcode is a comma-separated list of sub-test codes with one placeholder per item.
            ' For example, "A,B,C" becomes "in (?,?,?)" with three parameters. Items are not
            ' trimmed, so "A, B" binds " B".
            If StrPdcode <> "" Then
                Dim sCodes() As String = StrPdcode.Split(","c)
                sSql = sSql & " and Testresult.tsc_pdcodesub in (" & String.Join(",", Enumerable.Repeat("?", sCodes.Length)) & ")"
                For Each sCode As String In sCodes
                    oCmd.Parameters.AddWithValue("?", sCode)
                Next
            End If
            ' The outer filter drops rows where both the text and the numeric result are null,
            ' since Result is NVL of the two.
            sSql = sSql & ") a   where a.result is not null order by bmd_coll Desc,alias_name "

            oCmd.CommandText = sSql

            Using oReader = oCmd.ExecuteReader
                dttemp.Load(oReader)

            End Using

            oConn.Close()
            Return dttemp

        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists procedures flagged as nurse procedures for the session's HoCode, optionally limited to
    ''' OuCode and to a case-sensitive substring of the description or alias, sorted by description.
    ''' </summary>
    Public Function GetAllNurseProcedures(Optional ByVal Searchval As String = "", Optional ByVal OuCode As String = "") As DataTable

        Dim oConfig As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oConn As New OleDb.OleDbConnection
        Dim dtTemp As New DataTable
        Dim sSQL As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString
            oConn.Open()
            sClinicalUser = oConfig.GetClinicalUser
            oCmd.Connection = oConn
            sSQL = "   SELECT PRODESCRIPTION.PD_CODE, "
            sSQL &= "         PRODESCRIPTION.PDC_DESC, PRODESCRIPTION.PDC_ALIAS  "
            sSQL &= " FROM VW_PRODESCRIPTION PRODESCRIPTION "
            sSQL &= " WHERE PDC_NURSPROCEDURE='Y' "
            sSQL &= " and PRODESCRIPTION.MH_CODE=?"
            oCmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), ""))
            If OuCode <> "" Then
                sSQL &= " and PRODESCRIPTION.OU_CODE=?"
                oCmd.Parameters.AddWithValue("?", OuCode)
            End If
            If Not String.IsNullOrEmpty(Searchval) Then
                ' Searchval is bound twice because each "?" needs its own positional parameter,
                ' one for the description and one for the alias.
                sSQL &= "         AND( (PRODESCRIPTION.PDC_DESC LIKE '%' || ? || '%') "
                oCmd.Parameters.AddWithValue("?", Searchval)
                sSQL &= "         OR (PRODESCRIPTION.PDC_ALIAS LIKE '%' || ? || '%')) "
                oCmd.Parameters.AddWithValue("?", Searchval)
            End If
            sSQL &= "ORDER BY PRODESCRIPTION.PDC_DESC ASC "
            oCmd.CommandText = sSQL
            Using oReader As OleDb.OleDbDataReader = oCmd.ExecuteReader()
                dtTemp.Load(oReader)
            End Using
            oConn.Close()
            Return dtTemp
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the NURSE_INVGST rows for one NA_SLNO, with procedure description, user name and
    ''' entry date, ordered by INVGST_SLNO.
    ''' </summary>
    Public Function GetAllNurseInvgstBySlno(ByVal NASLNO As Integer) As DataTable

        Dim oConfig As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oConn As New OleDb.OleDbConnection
        Dim dtTemp As New DataTable
        Dim sSQL As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString
            oConn.Open()
            sClinicalUser = oConfig.GetClinicalUser
            oCmd.Connection = oConn

            ' sClinicalUser, read from configuration just above, is written directly before
            ' NURSE_INVGST, and NASLNO is written in as a number. The users table is outer-joined,
            ' so rows without a user are still returned.
            sSQL = "   SELECT N.PD_CODE,N.INVGST_SLNO as slno,P.PDC_DESC,U.USC_NAME,N.INVGST_EDDATE from " & sClinicalUser & " NURSE_INVGST N,Prodescription P,users U where N.NA_SLNO=" & NASLNO & " and P.PD_CODE=N.PD_CODE "
            sSQL &= " and N.US_CODE=U.US_CODE(+) order by N.INVGST_SLNO"

            oCmd.CommandText = sSQL
            Using oReader = oCmd.ExecuteReader()
                dtTemp.Load(oReader)
            End Using
            oConn.Close()
            Return dtTemp
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
End Class
