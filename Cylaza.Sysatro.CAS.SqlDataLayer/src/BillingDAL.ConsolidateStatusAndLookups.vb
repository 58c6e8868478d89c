' Each method checks or looks up outpatient billing data in an Oracle database through OleDb.
' Every method opens its own connection from the AppSettings connection string and builds SQL with
' positional ? placeholders. It binds values with AddWithValue in the same order as the
' placeholders, because OleDb matches parameters by position and ignores their names. Results come
' back as a DataTable, a scalar or a message string. Every method logs exceptions with
' SaveTextToFile, together with the current request URL, and disposes the command and connection
' in Finally. CheckConsolidateStatus and CheckCancelPrCheck return an empty string when the action
' may go ahead and a user-facing message when it may not. The other methods are lookups with no
' shared state.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.ClassDbFunctions
Imports System.Data.OleDb
Imports System.Math
Imports Cylaza.Sysatro.CAS.Core.Misc
Imports System.Web

Partial Public Class BillingDAL
    ''' <summary>
    ''' Runs a fixed sequence of checks against one consolidated OP bill. Each failing check
    ''' overwrites sMsg, so when several checks fail the message from the latest one is returned,
    ''' and the claim check at the end takes precedence over all the others. The result is an empty
    ''' string when no bill row is found or when every check passes. It is Nothing when an exception
    ''' occurs. The back-days age check runs only when sFrom is "C".
    ''' </summary>
    Public Function CheckConsolidateStatus(ByVal opcslno As String, ByVal sFrom As String) As String
        Dim dt As DateTime
        Dim oAppSett As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim ocon As New OleDbConnection
        Dim sQry As String = ""
        Dim sMsg As String = ""
        Dim nBackDays As Integer
        Dim sBackDaysFlag As String
        Dim nCount As Integer
        Dim sUserCode As String
        Dim dtClaim As New DataTable
        Dim nClCnt As Integer
        Dim sClm As String
        Try
            ocon.ConnectionString = oAppSett.GetConnectionString
            ocon.Open()
            ocmd.Connection = ocon

            Dim cDbFun As New ClassDbFunctions
            Dim dtStat As New DataTable

            dtClaim = New DataTable
            dtStat = New DataTable

            ' Loads the bill header joined to the OP parameters of its hospital. Opd_Date is the
            ' truncated day, used for the date comparisons, and Billdate keeps the full timestamp,
            ' used for the back-days check. A missing edit mode defaults to 'D' and missing back
            ' days to 365.
            sQry = "Select Trunc(Opd_Date) Opd_Date,Opd_Date Billdate,Us_Code,Cn_Code,Opbillmast.Mh_Code,Opc_Claim, "
            sQry += " NVL(OPC_BACKDAYSEDITMODE,'D') OPC_BACKDAYSEDITMODE,NVL(OPN_BACKDAYS,365)OPN_BACKDAYS "
            sQry = sQry + " From Opbillmast,VW_OPPARAM Where Opc_Slno = ? and Opbillmast.mh_code=VW_OPPARAM.MH_CODE"
            ocmd.CommandText = sQry
            ocmd.Parameters.Clear()
            ocmd.Parameters.AddWithValue("OPC_SLNO", If(opcslno, ""))
            Using drOpBills = ocmd.ExecuteReader
                dtStat.Load(drOpBills)
            End Using

            If dtStat.Rows.Count > 0 Then
                sClm = IIf(IsDBNull(dtStat.Rows(0)("Opd_Date")), "", dtStat.Rows(0)("Opd_Date"))
                If sClm <> "" Then cDbFun.ConvertToDate(sClm, dt, "dd/MM/yyyy")

                ' Counts user-wise cash-close detail rows that cover this bill. The row must
                ' belong to the bill's user, have a close date on or after the bill day, have the
                ' 'Consolidate OP Billing' type, and have a serial range from CDC_FROM_SL to
                ' CDC_TO_SL that contains the bill number. The parameters are bound in the order
                ' user, date, bill number.
                sQry = "SELECT COUNT(CMC_SLNO) "
                sQry += "FROM CASHCLOSEMAST, "
                sQry += "  CASHCLOSEDETL "
                sQry += "WHERE CASHCLOSEMAST.CMC_SLNO    = CASHCLOSEDETL.CMC_SLNO "
                sQry = sQry + "AND CASHCLOSEMAST.US_CODE       = ? "
                sQry = sQry + "AND CASHCLOSEMAST.CMD_DATE     >= to_date( ?,'dd/mm/yyyy hh12:mi:ss AM') "
                sQry += "AND CASHCLOSEDETL.CDC_TRANSTYPE = 'Consolidate OP Billing' "
                sQry = sQry + "AND (? BETWEEN CASHCLOSEDETL.CDC_FROM_SL AND CASHCLOSEDETL.CDC_TO_SL)"
                ocmd.CommandText = sQry
                ocmd.Parameters.Clear()
                ocmd.Parameters.AddWithValue("US_CODE", dtStat.Rows(0).Item("US_CODE").ToString)
                ocmd.Parameters.AddWithValue("OPD_DATE", cDbFun.GetDateString(dtStat.Rows(0).Item("OPD_DATE"), "dd/MM/yyyy"))
                ocmd.Parameters.AddWithValue("OPC_SLNO", If(opcslno, ""))
                nCount = ocmd.ExecuteScalar
                ' The counter-wise day close is looked up only when no user cash close was found.
                ' Both cases lead to the same message, so either one alone blocks editing.
                If nCount = 0 Then
                    sQry = "SELECT COUNT(CN_CODE) "
                    sQry += "FROM OPDAYCLOSE "
                    sQry = sQry + "WHERE OPDAYCLOSE.CN_CODE = ? "
                    sQry = sQry + "AND (? BETWEEN OPDAYCLOSE.DAC_OPBILLFROM AND OPDAYCLOSE.DAC_OPBILLTO)"
                    ocmd.CommandText = sQry
                    ocmd.Parameters.Clear()
                    ocmd.Parameters.AddWithValue("CN_CODE", dtStat.Rows(0).Item("CN_CODE").ToString)
                    ocmd.Parameters.AddWithValue("OPC_SLNO", If(opcslno, ""))
                    nCount = ocmd.ExecuteScalar
                End If
                If nCount > 0 Then sMsg = "Cannot edit this bill.User wise cash close/Day close had done "

                ' A single bound value inside IN (?) acts as an equality test. Any refund row for
                ' the bill that is not cancelled blocks editing.
                sQry = "SELECT COUNT (opc_slno) "
                sQry += "FROM opbillrefundmast "
                sQry = sQry + "WHERE opbillrefundmast.opc_slno IN (?) "
                sQry = sQry & "AND NVL(opbillrefundmast.roc_cancel,'N')='N' "
                ocmd.CommandText = sQry
                ocmd.Parameters.Clear()
                ocmd.Parameters.AddWithValue("OPC_SLNO", If(opcslno, ""))
                nCount = ocmd.ExecuteScalar
                If nCount > 0 Then sMsg = "Cannot edit this bill. Consolidated refund had made "

                ' Sums the collected amounts recorded against this bill under module 'OPC',
                ' skipping cancelled detail rows. DECODE counts a row's amount only when
                ' RCC_PARTIALPAY is 'N', so partial-pay rows add 0. The outer NVL returns 0 when
                ' nothing matches, so npay is never null.
                sQry = "SELECT NVL(SUM( DECODE(NVL(RCC_PARTIALPAY,'N'),'N',NVL(RECPCOLLECTIONDETL.RCN_AMOUNT,0),0)),0) amount "
                sQry += "FROM RECPCOLLECTIONMAST, "
                sQry += "  RECPCOLLECTIONDETL "
                sQry += "WHERE RECPCOLLECTIONMAST.RCC_SLNO          = RECPCOLLECTIONDETL.RCC_SLNO "
                sQry += "AND MODULES                                = 'OPC' "
                sQry = sQry & "AND MODULESLNO   IN (?) "
                sQry += "AND NVL(RECPCOLLECTIONDETL.RCC_CANCEL,'N') = 'N'"
                ocmd.CommandText = sQry
                ocmd.Parameters.Clear()
                ocmd.Parameters.AddWithValue("MODULESLNO", If(opcslno, ""))
                Dim npay As Double = ocmd.ExecuteScalar()
                If npay > 0 Then sMsg = "Cannot edit this bill. Credit bill collection had done "

                ' The counter check applies only when the session holds a non-empty OpCounter; a
                ' missing value has length 0 and skips it. The bill's CN_CODE must then equal the
                ' session counter.
                If Len(HttpContext.Current.Session("OpCounter")) > 0 Then
                    If HttpContext.Current.Session("OpCounter") <> dtStat.Rows(0).Item("CN_CODE").ToString Then sMsg = "Cannot edit this bill. Counter is different "
                End If

                ' Mode 'D' measures the bill's age in days and any other value measures it in
                ' hours. The comparison uses the full Billdate timestamp. For example, with 2 in
                ' day mode and the time now 12:00, a bill saved two days earlier at 09:00 is at or
                ' before the cutoff and is blocked. A bill saved one day earlier passes. A value
                ' of 1 selects the singular "day" or "hour" wording.
                If sFrom = "C" Then
                    sBackDaysFlag = IIf(IsDBNull(dtStat.Rows(0)("OPC_BACKDAYSEDITMODE")), "D", dtStat.Rows(0)("OPC_BACKDAYSEDITMODE"))
                    nBackDays = IIf(IsDBNull(dtStat.Rows(0)("OPN_BACKDAYS")), 365, dtStat.Rows(0)("OPN_BACKDAYS"))
                    If sBackDaysFlag = "D" Then
                        If Date.Now.AddDays(-nBackDays) >= dtStat.Rows(0)("Billdate") Then
                            If nBackDays = 1 Then
                                sMsg = "Cannot edit bills saved before " & nBackDays & " day "
                            Else
                                sMsg = "Cannot edit bills saved before " & nBackDays & " days "
                            End If
                        End If
                    Else
                        If Date.Now.AddHours(-nBackDays) >= dtStat.Rows(0)("Billdate") Then
                            If nBackDays = 1 Then
                                sMsg = "Cannot edit bills saved before " & nBackDays & " hour "
                            Else
                                sMsg = "Cannot edit bills saved before " & nBackDays & " hours "
                            End If
                        End If
                    End If
                End If

                ' A transblcklog row for module 'OP', screen 'CRGN' and this bill number means the
                ' bill is held for refund elsewhere. The first such row supplies the machine, OS
                ' user and user code, and the user code is turned into a user name for the
                ' message.
                sQry = "SELECT COUNT(trc_module) "
                sQry += "FROM transblcklog "
                sQry += "WHERE trc_module ='OP' "
                sQry += "AND trc_screen   ='CRGN' "
                sQry = sQry & "AND trc_pkslno   IN (?) "
                ocmd.CommandText = sQry
                ocmd.Parameters.Clear()
                ocmd.Parameters.AddWithValue("TRC_PKSLNO", If(opcslno, ""))
                Dim nExist As Integer = ocmd.ExecuteScalar
                If nExist > 0 Then
                    sQry = "SELECT trc_MACHINE, "
                    sQry += "  trc_OSUSER, "
                    sQry += "  trc_EDUSCODE "
                    sQry += "FROM transblcklog "
                    sQry += "WHERE trc_module ='OP' "
                    sQry += "AND trc_screen   ='CRGN' "
                    sQry = sQry & "AND trc_pkslno  IN (?)"
                    ocmd.CommandText = sQry
                    ocmd.Parameters.Clear()
                    ocmd.Parameters.AddWithValue("TRC_PKSLNO", If(opcslno, ""))
                    Using drOpBills = ocmd.ExecuteReader
                        dtClaim.Load(drOpBills)
                    End Using
                    sQry = "select usc_name from users where us_code=? "
                    ocmd.CommandText = sQry
                    ocmd.Parameters.Clear()
                    ocmd.Parameters.AddWithValue("US_CODE", dtClaim.Rows(0)("trc_EDUSCODE").ToString)
                    sUserCode = ocmd.ExecuteScalar
                    sMsg = "Consolidate Bill is taken for refund by " & sUserCode & " Machine : " & dtClaim.Rows(0)("trc_MACHINE").ToString & " OS User : " & dtClaim.Rows(0)("trc_OSUSER").ToString
                End If

                ' Reads the FA posting date for the bill's hospital. If no row exists,
                ' ExecuteScalar returns Nothing, which converts to the default Date, so this check
                ' does not trigger. A posting date on or after the bill day means the bill is
                ' already posted.
                sQry = "SELECT POD_DATE "
                sQry += "FROM post "
                sQry += "WHERE POC_FLAG = 'OPP' "
                sQry = sQry + "AND MH_CODE=? "
                ocmd.CommandText = sQry
                ocmd.Parameters.Clear()
                ocmd.Parameters.AddWithValue("MH_CODE", dtStat.Rows(0).Item("MH_CODE").ToString)
                Dim opdate As Date = ocmd.ExecuteScalar
                If opdate >= dtStat.Rows(0).Item("OPD_DATE") Then sMsg = "Cannot edit this bill. FA posting had done "

                ' The check only looks at whether any loaded row has a non-empty Opc_Claim.
                nClCnt = 0
                For i = 0 To dtStat.Rows.Count - 1
                    If dtStat.Rows(i)("Opc_Claim").ToString <> "" Then nClCnt = 1
                Next
                If nClCnt = 1 Then sMsg = "Cannot edit this bill. Claim submission had started "
            End If
            Return sMsg
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Confirms that a procedure request line is still open and unchanged before the caller acts on
    ''' it. The method returns an empty string when the line is open and matches, and a "Refreshing
    ''' needed" message when it does not. The first query checks that the line exists. Its master
    ''' must not be cancelled ('C'), and its requested quantity must be above zero. The second query
    ''' computes the pending quantity and the requested rate for comparison with the caller's qty
    ''' and rate. When an exception occurs, the method logs it and returns the same empty string as
    ''' a passing check.
    ''' </summary>
    Function CheckCancelPrCheck(ByVal prslno As String, ByVal pdCode As String, ByVal qty As Decimal, ByVal rate As Decimal) As String
        Dim oAppSett As New AppSettings
        Dim scmd As New OleDb.OleDbCommand
        Dim oCon As New OleDb.OleDbConnection
        Dim sQry As String
        Dim dtProc As DataTable
        Dim nCnt As Integer
        Dim prnqty As Decimal
        Dim rqrate As Decimal
        Dim sMsg As String = ""
        sQry = ""
        dtProc = New DataTable
        sMsg = ""
        Try
            oCon.ConnectionString = oAppSett.GetConnectionString
            oCon.Open()
            scmd.Connection = oCon

            sQry = "Select Count(*) Cnt From Patprocdreqdet,Patprocdreqmst" & _
                            " Where Patprocdreqdet.Pr_Slno = Patprocdreqmst.Pr_Slno" & _
                            " And Patprocdreqmst.Pr_Slno = ? And Pd_Code=? And Nvl(Patprocdreqmst.Prc_Cancel,'N') <> 'C' And Nvl(Prn_Qty,0) > 0 "
            scmd.CommandText = sQry
            scmd.Parameters.Clear()
            scmd.Parameters.AddWithValue("PR_SLNO", If(prslno, ""))
            scmd.Parameters.AddWithValue("PD_CODE", If(pdCode, ""))
            nCnt = scmd.ExecuteScalar()
            ' No matching line means the request master was cancelled or the line has no requested
            ' quantity.
            If nCnt = 0 Then
                sMsg = "Some procedures are cancelled,Refreshing needed.?"
            Else
                ' The pending quantity is the requested quantity minus the billed and cancelled
                ' quantities. For example, 5 requested, 2 billed and 1 cancelled leaves 2 pending.
                ' A caller passing 2 passes this check, while a caller passing 3 gets the quantity
                ' message. Only the first row returned is used.
                sQry = "Select Nvl(Prn_Qty,0) -(Nvl(Prn_Billqty,0) + Nvl(Prn_Cancelqty,0)) Prn_Qty,Nvl(Prn_Docreqrate,0) Rate From Patprocdreqdet,Patprocdreqmst" & _
                                        " Where Patprocdreqdet.Pr_Slno = Patprocdreqmst.Pr_Slno" & _
                                        " And Patprocdreqmst.Pr_Slno = ? And Pd_Code=? And Nvl(Patprocdreqmst.Prc_Cancel,'N') <> 'C' And Nvl(Prn_Qty,0) > 0 "
                scmd.CommandText = sQry
                scmd.Parameters.Clear()
                scmd.Parameters.AddWithValue("PR_SLNO", If(prslno, ""))
                scmd.Parameters.AddWithValue("PD_CODE", If(pdCode, ""))
                Using dr = scmd.ExecuteReader
                    dtProc.Load(dr)
                End Using
                If dtProc.Rows.Count > 0 Then
                    prnqty = IIf(IsDBNull(dtProc.Rows(0)("Prn_Qty")), 0, dtProc.Rows(0)("Prn_Qty"))
                    rqrate = IIf(IsDBNull(dtProc.Rows(0)("Rate")), 0, dtProc.Rows(0)("Rate"))
                End If
                If prnqty <> qty Then
                    sMsg = "Some procedures request quantity change found,Refreshing needed.?"
                Else
                    ' The rate is compared only when the stored request rate is above zero. A zero
                    ' rate means no doctor-requested rate was set, so any caller rate is accepted.
                    If rqrate > 0 And rqrate <> rate Then sMsg = "Some procedures request rate change found,Refreshing needed.?"
                End If
            End If

            Return sMsg
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            scmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the procedure rate, scheme status, outlet code and display description for one
    ''' procedure in one hospital. An inpatient scheme view is used when ip is non-empty, and the
    ''' outpatient scheme view otherwise. The (+) outer joins keep the procedure row even when the
    ''' scheme has no entry for it. In that case Sc_Status defaults to 'N' and Scheme_Desc falls
    ''' back to the procedure's own description. The table is empty if the procedure is unknown, and
    ''' the result is Nothing when an exception occurs.
    ''' </summary>
    Function GetProcedureDetails(ByVal pdCode As String, ByVal mhCode As String, ByVal scCode As String, ByVal ip As String, ByVal rcCode As String) As DataTable
        Dim oAppSett As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oCon As New OleDb.OleDbConnection
        Dim dtProcrate As DataTable
        Dim sQry = ""
        dtProcrate = New DataTable
        Try
            oCon.ConnectionString = oAppSett.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon

            oCmd.Parameters.Clear()
            ' A Nothing ip compares equal to "" in Visual Basic, so it selects the outpatient
            ' branch.
            If ip <> "" Then
                sQry = " Select Vw_Prodescription.Pdn_Rate,Nvl(Vw_Schemeip.Sc_Status,'N') Sc_Status,Ou_Code, " + _
              " Nvl((Select Scheme_Desc From Schemedetl Where Sc_Code = Vw_Schemeip.Sc_Code And Pd_Code = Vw_Schemeip.Pd_Code),Vw_Prodescription.Pdc_Desc) Scheme_Desc " + _
              " From Vw_Prodescription,Vw_Schemeip " + _
              " Where Vw_Prodescription.Pd_Code = Vw_Schemeip.Pd_Code(+) " + _
              " And Vw_Prodescription.Pd_Code = ? And Mh_Code = ? " + _
              " And Vw_Schemeip.Sc_Code(+) = ? And Vw_Schemeip.Scc_Mhcode(+) = ? " & _
              " And Rc_Code(+) = ?"
                ' mhCode is bound twice, once for the procedure view and once for the scheme
                ' hospital, because each ? takes its own positional value. The IP branch adds a
                ' fifth value for Rc_Code.
                oCmd.Parameters.AddWithValue("PD_CODE", If(pdCode, ""))
                oCmd.Parameters.AddWithValue("MH_CODE", If(mhCode, ""))
                oCmd.Parameters.AddWithValue("SC_CODE", If(scCode, ""))
                oCmd.Parameters.AddWithValue("SCC_MHCODE", If(mhCode, ""))
                oCmd.Parameters.AddWithValue("RC_CODE", If(rcCode, ""))
            Else
                sQry = " Select Vw_Prodescription.Pdn_Rate,Nvl(Vw_Schemeop.Sc_Status,'N') Sc_Status,Ou_Code, " + _
                  " Nvl((Select Scheme_Desc From Schemedetl Where Sc_Code = Vw_Schemeop.Sc_Code And Pd_Code = Vw_Schemeop.Pd_Code),Vw_Prodescription.Pdc_Desc) Scheme_Desc " + _
                  " From Vw_Prodescription,Vw_Schemeop " + _
                  " Where Vw_Prodescription.Pd_Code = Vw_Schemeop.Pd_Code(+) " + _
                  " And Vw_Prodescription.Pd_Code = ? And Mh_Code = ? " + _
                  " And Vw_Schemeop.Sc_Code(+) = ? And Vw_Schemeop.Scc_Mhcode(+) = ?"
                oCmd.Parameters.AddWithValue("PD_CODE", If(pdCode, ""))
                oCmd.Parameters.AddWithValue("MH_CODE", If(mhCode, ""))
                oCmd.Parameters.AddWithValue("SC_CODE", If(scCode, ""))
                oCmd.Parameters.AddWithValue("SCC_MHCODE", If(mhCode, ""))
            End If

            ' Parameters may be added before CommandText is set, because both are in place before
            ' ExecuteReader runs.
            oCmd.CommandText = sQry
            Using dr = oCmd.ExecuteReader
                dtProcrate.Load(dr)
            End Using

            Return dtProcrate

        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCon.Dispose()
            oCmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the referral doctor and referral hospital codes, with their names, for the visit
    ''' detail rows of visits matching the unique visit serial, hospital and patient. The names are
    ''' null when a code has no master row. When doCode is given, the rows are narrowed to that
    ''' doctor and to rows with at least one referral code. Unlike the sibling methods, a failure is
    ''' rethrown as a wrapped exception after logging.
    ''' </summary>
    Public Function GetRefhospitaldoctor(ByVal vscslno As String, Optional ByVal mhCode As String = "", Optional ByVal ptno As String = "", Optional ByVal doCode As String = "") As DataTable
        Dim oAppSett As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oCon As New OleDb.OleDbConnection
        Dim dtPat = New DataTable
        Dim sQry As String = ""
        Try
            oCon.ConnectionString = oAppSett.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon


            sQry = sQry & "Select Vsc_Refreqdocode,Vsc_Refreqhocode,Refhosp.Rhc_Desc,Refdoctor.Doc_Name "
            sQry = sQry & "From Visitdetl,Refhosp,Refdoctor "
            sQry = sQry & "Where Refhosp.Rh_Code(+) = Visitdetl.Vsc_Refreqhocode "
            sQry = sQry & "And Refdoctor.Do_Code(+) = Visitdetl.Vsc_Refreqdocode "
            sQry = sQry & "And Visitdetl.Vsc_Slno In (Select Vsc_Slno From Visitmast Where "
            sQry = sQry & "Vsc_Slnouniq = ? And Mh_Code = ? "
            sQry = sQry & "And Pt_No = ?) "
            ' The doctor filter and its parameter are added under the same condition so that the
            ' number of ? placeholders always matches the bound values. A Nothing doCode equals ""
            ' and adds neither.
            If doCode <> "" Then sQry = sQry & "And Visitdetl.Do_Code = ? And (Nvl(Vsc_Refreqdocode,'N') <> 'N' Or Nvl(Vsc_Refreqhocode,'N') <> 'N' )"

            oCmd.CommandText = sQry
            oCmd.Parameters.Clear()
            oCmd.Parameters.AddWithValue("VSC_SLNOUNIQ", If(vscslno, ""))
            oCmd.Parameters.AddWithValue("MH_CODE", If(mhCode, ""))
            oCmd.Parameters.AddWithValue("PT_NO", If(ptno, ""))
            If doCode <> "" Then oCmd.Parameters.AddWithValue("DO_CODE", doCode)
            dtPat.Clear()
            Using dr = oCmd.ExecuteReader
                dtPat.Load(dr)
            End Using
            oCon.Close()
            Return dtPat
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the active bill counters of one outlet with their OPD code, OPD description,
    ''' OUTLETWISE_ITEMS setting and BLC_BILLNO. BCC_OPDCODE shows as 'N' when null. The outer join
    ''' uses the raw code, so the description is null for counters without an OPD. The result is
    ''' Nothing when an exception occurs.
    ''' </summary>
    Public Function GetOPD(oucode As String) As DataTable
        Dim sqlQry As String = ""
        Dim dtConsult As New DataTable
        Dim oAppsett As New AppSettings
        Dim oConsult As New OleDb.OleDbConnection
        Dim oCmsConsult As New OleDb.OleDbCommand
        Dim oFun As New ClassDbFunctions

        Try
            oConsult.ConnectionString = oAppsett.GetConnectionString
            oConsult.Open()
            oCmsConsult.Connection = oConsult
            sqlQry = " select nvl(BCC_OPDCODE,'N') BCC_OPDCODE,OPDMASTER.OPDC_DESC OPDC_DESC,Billcounter.OUTLETWISE_ITEMS ,BILLCOUNTER.BLC_BILLNO   "
            sqlQry = sqlQry & " from Billcounter, opdmaster "
            sqlQry = sqlQry & " where OPDMASTER.OPDC_CODE(+)=BILLCOUNTER.BCC_OPDCODE and "
            sqlQry = sqlQry & " BCC_STATUS='Y'  AND OU_CODE=? "
            oCmsConsult.CommandText = sqlQry
            oCmsConsult.Parameters.Clear()
            oCmsConsult.Parameters.AddWithValue("OU_CODE", If(oucode, ""))
            Using drConsult = oCmsConsult.ExecuteReader
                dtConsult.Load(drConsult)
            End Using
            Return dtConsult
        Catch ex As Exception
            oAppsett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmsConsult.Dispose()
            oConsult.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the active bill counters of one hospital as description and outlet code pairs, sorted
    ''' by description. The result is Nothing when an exception occurs.
    ''' </summary>
    Public Function GetOutlets(MHoCode As String, Optional ByVal Type As String = "O") As DataTable
        Dim sqlQry As String = ""
        Dim dtConsult As New DataTable
        Dim oAppsett As New AppSettings
        Dim oConsult As New OleDb.OleDbConnection
        Dim oCmsConsult As New OleDb.OleDbCommand
        Dim oFun As New ClassDbFunctions

        Try
            oConsult.ConnectionString = oAppsett.GetConnectionString
            oConsult.Open()
            oCmsConsult.Connection = oConsult
            sqlQry = " select BCC_DESC,OU_CODE  from Billcounter "
            sqlQry = sqlQry & " where BCC_STATUS='Y' AND MH_CODE=? "
            sqlQry = sqlQry & " order by  BCC_DESC"
            oCmsConsult.CommandText = sqlQry
            oCmsConsult.Parameters.Clear()
            oCmsConsult.Parameters.AddWithValue("MH_CODE", If(MHoCode, ""))
            Using drConsult = oCmsConsult.ExecuteReader
                dtConsult.Load(drConsult)
            End Using
            Return dtConsult
        Catch ex As Exception
            oAppsett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmsConsult.Dispose()
            oConsult.Dispose()
        End Try
    End Function
End Class
